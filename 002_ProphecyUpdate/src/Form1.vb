' Applies an update package named on the command line and can then relaunch a program. On load,
' the form parses one ampersand-separated argument into fields shared by the class. A background
' worker then stops the named process and extracts the package if its path contains ".zip". It
' next backs up and overwrites the destination files and starts the restart target. Progress lines
' reach the text box through SetText, and the form closes itself ten seconds after finishing.
Imports System.IO
Imports System.ComponentModel
Imports System.Threading
Imports Ionic.Zip

Public Class Form1
    ''' <summary>
    ''' Set by the worker to the directory of sSource plus a trailing backslash, so MoveFiles can
    ''' append file names directly.
    ''' </summary>
    Private sDownloadFolder As String = ""
    Private sProcessToEnd As String = ""
    Private sSource As String = ""
    Private sDestinationFolder As String = ""
    Private sProcessToRestart As String = ""

    ''' <summary>
    ''' Called from both the UI thread and the worker. Off the UI thread it re-invokes itself
    ''' through the control, so the append runs on the thread that owns the text box.
    ''' </summary>
    Public Sub SetText(ByVal txtBox As TextBox, ByVal sValue As String)
        If txtBox.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf SetText)
            txtBox.Invoke(d, New Object() {txtBox, sValue})
        Else
            txtBox.AppendText(sValue & vbCrLf)
            txtBox.Refresh()
            Invalidate()
        End If
    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' If parsing fails, the worker is never started and the form stays open with no update
        ' done.
        If (UnpackCommandline() = False) Then
            MsgBox("Missing Command Line Parameters.  Aborting...")
            Exit Sub
        End If
        Dim BackgroundWorker1 As BackgroundWorker
        BackgroundWorker1 = New BackgroundWorker
        AddHandler BackgroundWorker1.DoWork, AddressOf Me.BackgroundWorkerDoWork
        BackgroundWorker1.WorkerSupportsCancellation = True
        BackgroundWorker1.RunWorkerAsync()

    End Sub
    Private Sub BackgroundWorkerDoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            SetText(txtResults, "Stopping " & sProcessToEnd)
            Thread.Sleep(1000)
            Try
                Dim currentProcesses() As Process = Process.GetProcesses()
                For Each pCurrentProcess As Process In currentProcesses
                    Try
                        ' ProcessName has no extension and this comparison is case-sensitive, so
                        ' ProcessToEnd must be "App" rather than "App.exe". An error killing one
                        ' process is swallowed, so the loop goes on to the rest.
                        If pCurrentProcess.ProcessName = sProcessToEnd Then
                            pCurrentProcess.Kill()
                            pCurrentProcess.WaitForExit()
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception

            End Try
            sDownloadFolder = Path.GetDirectoryName(sSource) & "\"
            ' Matches ".zip" anywhere in the lowercased path, not only at the end. Extraction goes
            ' into the package's own folder, which MoveFiles then reads.
            If InStr(LCase(sSource), ".zip") > 0 Then
                SetText(txtResults, "Unzipping package to " & sDownloadFolder & " ...")
                Thread.Sleep(1000)
                unZip(sSource, sDownloadFolder)
            End If
            SetText(txtResults, "Moving files with Backup...")
            Thread.Sleep(1000)
            MoveFiles()

            If sProcessToRestart <> "" Then
                PostDownload()
            End If
            SetText(txtResults, "Update Complete.")
            Thread.Sleep(10000)
            Me.Invoke(New MethodInvoker(AddressOf Me.Close))
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    Private Delegate Sub SetTextCallback(ByVal txtBox As TextBox, ByVal sValue As String)

    ''' <summary>
    ''' Parses query-string style input. GetValue("Source=C:\p.zip&amp;ProcessToEnd=App",
    ''' "processtoend") returns "App", because names compare case-insensitively. The first matching
    ''' pair wins, a name with no "=" yields "", and a value containing "=" is cut at its second
    ''' "=".
    ''' </summary>
    Public Function GetValue(ByVal sInput As String, ByVal sFieldName As String) As String
        Dim intI As Integer
        Dim arrValueList

        If sInput <> "" Then
            arrValueList = Split(sInput, "&") 'split return array
            For intI = LBound(arrValueList) To UBound(arrValueList)
                If arrValueList(intI) <> "" Then
                    Dim arrHalfList As Object = Split(arrValueList(intI), "=")
                    If UCase(arrHalfList(0)) = UCase(sFieldName) Then
                        If UBound(arrHalfList) < 1 Then
                            Return ""
                        Else
                            Return arrHalfList(1)
                        End If
                    End If
                End If
            Next
        End If
        Return ""
    End Function

    Private Function UnpackCommandline() As Boolean
        ' Index 0 is the executable path, so exactly one real argument is required. Spaces inside
        ' it are written as "#20" and restored below, and absent fields come back as "".
        If Environment.GetCommandLineArgs.Count <> 2 Then
            Return False
        End If

        Dim sCommandLineArgs = Environment.GetCommandLineArgs(1) 'first parameter
        sCommandLineArgs = Replace(sCommandLineArgs, "#20", " ")
        sSource = GetValue(sCommandLineArgs, "Source")
        sDestinationFolder = GetValue(sCommandLineArgs, "DestinationFolder")
        sProcessToEnd = GetValue(sCommandLineArgs, "ProcessToEnd")
        sProcessToRestart = GetValue(sCommandLineArgs, "ProcessToRestart")

        SetText(txtResults, "Source=" & sSource)
        SetText(txtResults, "DestinationFolder=" & sDestinationFolder)
        SetText(txtResults, "ProcessToEnd=" & sProcessToEnd)
        SetText(txtResults, "ProcessToRestart=" & sProcessToRestart)

        Return True
    End Function
    Private Sub unZip(file As String, unZipTo As String)
        Try
            Using zip1 As ZipFile = ZipFile.Read(file)
                Dim sBase As String = Path.GetFullPath(unZipTo)
                If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                    sBase &= Path.DirectorySeparatorChar
                End If
                For Each entry As ZipEntry In zip1
                    ' Each entry is resolved against the base folder, which has a trailing
                    ' separator. Entries whose full path lands outside that folder, such as names
                    ' containing "..", are skipped.
                    Dim sEntryPath As String = Path.GetFullPath(Path.Combine(sBase, entry.FileName))
                    If Not sEntryPath.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                    entry.Extract(unZipTo, ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub
    Private Sub PostDownload()
        Dim startInfo As New ProcessStartInfo
        startInfo.FileName = sProcessToRestart
        Process.Start(startInfo)
    End Sub

    Private Sub MoveFiles()
        Dim sDirectory As New DirectoryInfo(sDownloadFolder)
        Dim fiArray As FileInfo() = sDirectory.GetFiles()
        ' Built by plain concatenation, so DestinationFolder must end with a backslash for the
        ' backups and copied files to land inside it.
        Dim sTarget As String = sDestinationFolder & "Backups"
        If Not Directory.Exists(sTarget) Then
            SetText(txtResults, "Creating backup root directory " & sTarget)
            Directory.CreateDirectory(sTarget)
        End If
        Dim sTimeStamp As String = sTarget & "\" & DateTime.Now.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        Dim iCnt As Integer = 0
        Dim sTarget2 As String = sTimeStamp & "\"
        ' Picks a fresh folder for each run: the day-stamped folder first, then suffixes _1, _2
        ' and so on until a name is free.
        While (Directory.Exists(sTarget2))
            iCnt += 1
            sTarget2 = sTimeStamp & "_" & iCnt & "\"
        End While
        SetText(txtResults, "Creating backup directory " & sTarget2)
        Directory.CreateDirectory(sTarget2)
        ' Only top-level files of the download folder are handled, and zip files are skipped so
        ' the package itself is not copied. An existing destination file is backed up before being
        ' overwritten, and the source files stay in place.
        For Each fi As FileInfo In fiArray
            If LCase(fi.Extension) <> ".zip" Then
                If File.Exists(sDestinationFolder & fi.Name) Then
                    'backup
                    SetText(txtResults, "Backing up '" & sDestinationFolder & fi.Name & "' to '" & sTarget2 & fi.Name & "' ...")
                    Thread.Sleep(1000)
                    File.Copy(sDestinationFolder & fi.Name, sTarget2 & fi.Name, True)
                End If
                'move
                SetText(txtResults, "Moving '" & sDownloadFolder & fi.Name & "' to '" & sDestinationFolder & fi.Name & "' ...")
                Thread.Sleep(1000)
                File.Copy(sDownloadFolder & fi.Name, sDestinationFolder & fi.Name, True)
            End If
        Next
    End Sub

End Class
