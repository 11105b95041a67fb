/*
 * Declares the view model's modes, schedule states and call-detail kinds as plain enumerations
 * with default integer values.
 */
using VelroTo.VX;

namespace Interface.ViewModel {
    public enum Mode {
        Screener, Producer, Talent, Unknown
    }

    public enum ScheduleState {
        None,
        Next,
        Countdown,
        Imminent,
        Now,
        Past
    }
    public enum CallDetailsType {
        Nothing,
        ActiveCall,
        CallLog
    }
}
