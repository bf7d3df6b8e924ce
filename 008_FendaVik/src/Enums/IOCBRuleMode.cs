/*
 * Byte codes for IOCB rules, running 0 to 12 with no member for 8, so casting 8 gives an unnamed
 * value.
 */
namespace FendaVik.Enums
{
    public enum IOCBRuleMode : byte
    {
        NotUsed = 0,
        DelayedOutput = 1,
        TimedOutput = 2,
        PulsedOutput = 3,
        RTEMode = 4,
        DelayedInputAndOutput = 5,
        DelayedInputTimedOutput = 6,
        DelayedInputPulsedOutput = 7,
        OptionalIODelayedOutput = 9,
        OptionalIOTimedOutput = 10,
        OptionalIOPulsedOutput = 11,
        ManualPulseControl = 12,
    }
}
