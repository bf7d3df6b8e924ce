''' <summary>
''' The product's registration: which features are licensed and for how many seats, as stored in
''' the SoftwareRegistration table (LicenseType, Seats, ExpirationDate).
''' </summary>
Public Class SoftwareRegistration
    ''' <summary>
    ''' True when a registration for the feature is stored and has not expired.
    ''' </summary>
    ''' <param name="forceRefresh">Accepted for the callers that ask for fresh data; the table is
    ''' read on every call.</param>
    Public Shared Function IsLicensedFor(license As Enums.LicenseType, Optional forceRefresh As Boolean = False) As Boolean
        Dim registrations As Object = DAL.ExecuteScalar("SELECT COUNT(*) FROM SoftwareRegistration WHERE LicenseType = @LicenseType AND (ExpirationDate IS NULL OR ExpirationDate > @Now)",
                                                        "@LicenseType", CInt(license), "@Now", Date.UtcNow)
        Return registrations IsNot Nothing AndAlso CInt(registrations) > 0
    End Function

    ''' <summary>
    ''' Number of seats registered for the feature (0 when none or expired).
    ''' </summary>
    Public Shared Function LicensedSeats(license As Enums.LicenseType) As Integer
        Dim seats As Object = DAL.ExecuteScalar("SELECT SUM(Seats) FROM SoftwareRegistration WHERE LicenseType = @LicenseType AND (ExpirationDate IS NULL OR ExpirationDate > @Now)",
                                                "@LicenseType", CInt(license), "@Now", Date.UtcNow)
        If seats Is Nothing Then Return 0
        Return CInt(seats)
    End Function
End Class
