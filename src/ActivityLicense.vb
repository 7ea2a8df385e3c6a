
''' <summary>
''' Creates the licence that the activity checks before it runs and that the License Dialog shows.
''' </summary>
Public Class ActivityLicense
    Public Shared Function CreateLicense() As CryptoLicense
        Return New CryptoLicense()
    End Function
End Class
