/*
 * Byte codes zero to nine for rule modes that mix delayed, timed or pulsed output with input
 * delay; zero is NotUsed.
 */
namespace FendaVik.Enums
{
    public enum IOCBRuleMode : byte
    {
        NotUsed=0,
        DelayedOutput=1,
        TimedOutput=2,
        PulsedOutput=3,
        RTEMode=4,
        DelayedInputAndOutput=5,
        DelayedInputTimedOutput=6,
        DelayedInputPulsedOutput=7,
        ManualPulseControl=8,
        Manual=9
    }
}
