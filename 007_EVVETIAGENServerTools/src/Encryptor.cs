using System;

namespace EVVETIA.GEN.Tools
{
    /// <summary>
    /// Decoder of the SQL credentials an installation may keep encoded in its config file.
    /// The cipher and key it used are not part of this code, so nothing is decoded here: callers
    /// fall back on the plain-text credentials they already hold.
    /// </summary>
    public class Encryptor
    {
        public string decryptToString(string encodedText)
        {
            throw new NotSupportedException("Encoded credentials cannot be read: give sqlUserName and sqlUserPassword as plain text.");
        }
    }
}
