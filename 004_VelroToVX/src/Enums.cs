/*
 * Enums describing a unit's hybrid, GPIO and general states, the direction of a channel and the
 * kinds of address-book entry, each with explicit integer values. GPIO indications have one more
 * member, delay_dump = 8, which actions lack.
 */
namespace VelroTo.VX
{
    public enum VxHybridState
    {
        DISABLED = 0,
        LIVE_STEREO = 1,
    }
    public enum VxGPIOIndication
    {
        none = 0,
        next = 1,
        ringing = 2,
        hold = 3,
        drop = 4,
        busy_all = 5,
        auto_answer = 6,
        mute = 7,
        delay_dump = 8,
    }
    public enum VxGPIOAction
    {
        none = 0,
        next = 1,
        ringing = 2,
        hold = 3,
        drop = 4,
        busy_all = 5,
        auto_answer = 6,
        mute = 7,
    }
    public enum VxGeneralState
    {
        ENABLED = 0,
        DISABLED = 1
    }

    public enum VxChannelDirection
    {
        FromSource = 0,
        ToSource = 1
    }

    public enum AddressBookEntryType
    {
        External = 0,
        ISDN = 1,
        IP = 2
    }
}
