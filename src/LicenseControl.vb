
''' <summary>
''' The License Dialog's edit control in the designer's property pane: shows the licence status.
''' </summary>
Public Class LicenseControl
    Inherits UserControl

    Public Sub New()
        Using license = ActivityLicense.CreateLicense()
            Controls.Add(New Label With {.Dock = DockStyle.Fill, .Text = "License status: " & license.Status.ToString()})
        End Using
    End Sub
End Class
