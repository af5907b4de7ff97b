' Stand-in for Windows Installer, which is not on these machines. It does the installer's part
' and no more: it creates the custom actions, hands them the CustomActionData as the install
' context (/ProductName=... becomes ProductName=...), then calls Install with a new state, or
' Uninstall when given /u.
Imports System.Collections
Imports System.Configuration.Install
Imports ProphecyClientSetupCustomActions

Module Program

    Sub Main(ByVal args As String())
        Dim actions As New CustomActions()
        actions.Context = New InstallContext(Nothing, args.Select(Function(a) a.TrimStart("/"c)).ToArray())
        If args.Contains("/u") Then
            actions.Uninstall(New Hashtable())
        Else
            actions.Install(New Hashtable())
        End If
    End Sub
End Module
