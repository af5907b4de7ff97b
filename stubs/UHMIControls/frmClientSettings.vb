' Stand-in for the client settings dialog of the product's control library UHMIControls, which
' cannot be had here. It holds only what the custom actions call: a plain form whose OK button
' closes it, and Installing(), which marks it as opened by the setup.
Imports System.Windows.Forms

Public Class frmClientSettings
    Inherits Form

    Public Sub New()
        Dim btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        Text = "Client Settings"
        Controls.Add(btnOK)
        AcceptButton = btnOK
    End Sub

    Public Sub Installing()
        Text &= " (installing)"
    End Sub
End Class
