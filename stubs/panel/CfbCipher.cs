// Panel stand-in: AES in CFB-128 mode, the same cipher as the cbx_enc_2_0 stand-in (stubs/cbx_enc),
// one instance per direction, seeded from the 16-byte vector the service sends first on a connection.
using System.Security.Cryptography;

namespace PanelStandIn;

sealed class CfbCipher
{
    readonly Aes aes = Aes.Create();
    readonly byte[] register;
    readonly byte[] keyStream = new byte[16];
    int used = 16;

    public CfbCipher(byte[] key, byte[] initVector)
    {
        aes.Key = key;
        register = (byte[])initVector.Clone();
    }

    /// <summary>Encrypts (or decrypts) count bytes of data in place, carrying the state to the next call.</summary>
    public void Transform(byte[] data, int count, bool decrypt)
    {
        for (int i = 0; i < count; i++)
        {
            if (used == 16)
            {
                aes.EncryptEcb(register, keyStream, PaddingMode.None);
                used = 0;
            }
            byte output = (byte)(data[i] ^ keyStream[used]);
            register[used++] = decrypt ? data[i] : output;
            data[i] = output;
        }
    }
}
