/*
 * Byte error codes 0x01 to 0x0b, such as checksum, data length, command or sequence ID errors;
 * with no access modifier the enum is internal, and zero is unnamed.
 */
namespace FendaVik.Enums
{
    enum NACKCodes : byte
    {
        Err_SOPEOP=0x01,
        ErrChkSum= 0x02,
        ErrDATALENGTH= 0x03,
        ErrDEVICETYPE= 0x04,
        ErrDEVICEADRESS= 0x05,
        ErrMacAddress= 0x06,
        ErrCmd = 0x07,
        ErrCmdType= 0x08,
        ErrCmdVersion= 0x09,
        ErrCmdSubVersion= 0x0a,
        ErrSeqID = 0x0b
    }
}
