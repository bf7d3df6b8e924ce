/*
 * Byte codes for reset choices, from leaving credentials and transactions untouched to erasing or
 * reloading them; zero is unnamed, and 0xff restores a backup.
 */
namespace FendaVik.Enums
{
    public enum FactoryResetOptions : byte
    {
        CredentialsAndTransactionAreUntouched = 0x01,
        CredentialsAndTransactionAreErased = 0x02,
        PreviousDeleteCardAndTransactions = 0x03,
        DeleteCredentialDatabase = 0x04,
        ReloadCardsIntoRam = 0x05,
        RestorePreviousBackup = 0xff
    }
}
