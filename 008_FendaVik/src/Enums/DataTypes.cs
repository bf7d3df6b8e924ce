namespace FendaVik.Enums
{
    /// <summary>
    /// Sent by PC - 0x01
    /// Sent by device - 0x02
    /// </summary>
    public enum DataTypes : byte
    {
        Request = 0x01,
        Response = 0x02,
        NotSupported = 0x03,
    }
}
