namespace Interface.ViewModel
{
    /// <summary>
    /// The scheduler's clock face. The time it shows is SchedulerVM.ClockTime, set on each tick.
    /// </summary>
    public class DigitalClockVM : ViewModelBase
    {
        public DigitalClockVM()
        {
        }
    }
}
