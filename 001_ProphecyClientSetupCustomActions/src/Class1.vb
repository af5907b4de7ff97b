' Runs an installer custom action that, during install, shows the UHMIControls client settings
' dialog as a modal child of the running setup window. Install first runs the base installer. It
' then builds a WindowHandleWrapper from the ProductName context parameter. The wrapper finds the
' owner window by scanning processes for an msiexec main window with that title, and ShowDialog
' gets the handle through IWin32Window.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Environment
Imports System.IO.Path
Imports System.Diagnostics
Imports System.Configuration.Install
Imports System.ComponentModel
Imports System.Windows.Forms
Imports UHMIControls
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal

<System.ComponentModel.RunInstaller(True)> Public Class CustomActions
    Inherits Installer

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As IDictionary)
        MyBase.Uninstall(savedState)
    End Sub

    Public Overrides Sub Install(ByVal stateSaver As IDictionary)
        Dim bPrint As Boolean = False

        MyBase.Install(stateSaver)

        Dim bSuccess As Boolean = True

        ' Any exception from creating or showing the dialog is caught and discarded, so Install
        ' returns normally either way.
        Try
            Dim myStar As New UHMIControls.frmClientSettings
            Dim sDataDirectory As String
            myStar.Installing()
            ' The owner lookup uses the installer's ProductName parameter as the window title to
            ' match.
            myStar.ShowDialog(New WindowHandleWrapper(Context.Parameters("ProductName")))
            myStar.Dispose()
            Dim bFileExists As Boolean
            Dim FileSystemSecurity As FileSystemAccessRule
            Dim ds As DirectorySecurity
            Dim su As SecurityIdentifier

        Catch Exp As Exception
        End Try
    End Sub

End Class

Public Class WindowHandleWrapper
    Implements IWin32Window

    Private m_hHandle As IntPtr

    Public Sub New(ByVal hHandleParm As IntPtr)
        m_hHandle = hHandleParm
    End Sub

    Public Sub New(ByVal sWindowTitle As String)
        m_hHandle = GetWindowHandle(sWindowTitle)
    End Sub
    ' GetWindowHandle by WindowTitle
    Public Shared Function GetWindowHandle(ByVal sWindowTitle As String) As IntPtr
        ' The result stays Nothing (a zero handle) when no msiexec window title matches. If
        ' several match, the last one enumerated wins because the loop never exits early. An
        ' exception partway through keeps whatever was found before it.
        GetWindowHandle = Nothing
        Try
            Dim lProcesses As System.Diagnostics.Process()
            lProcesses = System.Diagnostics.Process.GetProcesses()
            For Each Proc As System.Diagnostics.Process In lProcesses
                If Proc.ProcessName.Equals("msiexec", StringComparison.OrdinalIgnoreCase) AndAlso Proc.MainWindowTitle.Equals(sWindowTitle, StringComparison.OrdinalIgnoreCase) Then
                    GetWindowHandle = Proc.MainWindowHandle
                End If
            Next
        Catch
        End Try
    End Function

#Region " IWin32Window Members "

    Public ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
        Get
            Return m_hHandle
        End Get
    End Property

#End Region
End Class
