' Stand-in for the maker's own licence provider, a separate component that no registry serves.
' The real licence check cannot be had here, so this provider grants no licence, ever:
' GetLicense returns Nothing and LicenseManager.Validate throws LicenseException.
Public Class LicenseProvider
    Inherits System.ComponentModel.LicenseProvider

    Public Overrides Function GetLicense(ByVal context As System.ComponentModel.LicenseContext, ByVal type As System.Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As System.ComponentModel.License
        Return Nothing
    End Function
End Class
