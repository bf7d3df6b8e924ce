namespace FendaVik.Enums
{
    public enum FormatTransactionOptions : byte
    {
        FormatDBAndResetSequence = 0x01,
        ResetPointers = 0x02
    }
}
