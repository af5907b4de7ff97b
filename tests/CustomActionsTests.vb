Imports System.Collections
Imports System.Configuration.Install
Imports System.Windows.Forms
Imports ProphecyClientSetupCustomActions
Imports UHMIControls
Imports Xunit

Public Class CustomActionsTests

    <Fact>
    Public Sub InstallShowsClientSettingsUntilClosed()
        Dim actions As New CustomActions()
        actions.Context = New InstallContext(Nothing, {"ProductName=Prophecy Client"})
        Dim shown As frmClientSettings = Nothing
        Dim bModal As Boolean = False
        ' Install is expected to open the settings dialog modally and block until it closes. A
        ' WinForms timer ticks on this thread through the dialog's message loop, so it can find
        ' the open frmClientSettings, record whether it is modal and click its OK button to close
        ' it. The timer is stopped first so later ticks do nothing.
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms
                        If TypeOf f Is frmClientSettings Then
                            timer.Stop()
                            shown = f
                            bModal = f.Modal
                            CType(f.AcceptButton, Button).PerformClick()
                        End If
                    Next
                End Sub
            timer.Start()
            actions.Install(New Hashtable())
        End Using
        Assert.NotNull(shown)
        Assert.True(bModal)
        Assert.EndsWith("(installing)", shown.Text)
    End Sub

    <Fact>
    Public Sub UninstallReturns()
        Dim actions As New CustomActions()
        ' An empty context is enough here: the test passes as long as Uninstall returns without
        ' throwing.
        actions.Context = New InstallContext(Nothing, {})
        actions.Uninstall(New Hashtable())
    End Sub
End Class
