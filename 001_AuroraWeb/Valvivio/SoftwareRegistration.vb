''' <summary>
''' The product's registration: which features are licensed and for how many seats. A registration
''' is issued and checked by the maker's registration service, which these machines cannot reach and
''' nothing here replaces; without it no feature is licensed and no seat is registered.
''' </summary>
Public Class SoftwareRegistration
    ''' <summary>
    ''' True when a registration for the feature is held. None is held here, so it answers False.
    ''' </summary>
    ''' <param name="forceRefresh">Accepted for the callers that ask for fresh data.</param>
    Public Shared Function IsLicensedFor(license As Enums.LicenseType, Optional forceRefresh As Boolean = False) As Boolean
        Return LicensedSeats(license) > 0
    End Function

    ''' <summary>
    ''' Number of seats registered for the feature: 0, as no registration is held.
    ''' </summary>
    Public Shared Function LicensedSeats(license As Enums.LicenseType) As Integer
        Return 0
    End Function
End Class
