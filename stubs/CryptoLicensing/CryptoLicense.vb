' Stand-in for the LogicNP.CryptoLicensing licensing library, built as its own assembly so the
' plug-in can embed it. It holds no key and no validation: every licence it makes is refused.

Public Enum LicenseStatus
    Licensed
    NotValidated
End Enum

Public Class CryptoLicense
    Implements IDisposable

    Public ReadOnly Property Status As LicenseStatus = LicenseStatus.NotValidated

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
