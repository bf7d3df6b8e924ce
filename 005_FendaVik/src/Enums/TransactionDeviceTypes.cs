/*
 * Sparse byte codes for transaction device types, from Unknown at zero to IOCB at fifteen.
 */
namespace FendaVik.Enums
{
    public enum TransactionDeviceTypes : byte
    {
        Unknown = 0,
        Reader =1,
        Door = 2,
        Input = 3,
        Panel = 6,
        Schedule=7,
        Output=10,
        IOCB=15
    }
}
