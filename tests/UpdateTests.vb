Imports System.IO
Imports System.IO.Compression
Imports ProphecyUpdate
Imports Xunit

Public Class UpdateTests

    <Fact>
    Public Sub UpdateReplacesFilesWithBackupAndRestarts()
        ' Each run works in its own temp folder named with a fresh GUID, so runs cannot collide,
        ' and the Finally block removes it.
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "pu_" & Guid.NewGuid().ToString("N"))
        Dim sPackage As String = Path.Combine(sRoot, "pkg")
        Dim sDestination As String = Path.Combine(sRoot, "dest")
        ' Today's backup folder is created in advance as one that already exists. The asserts
        ' below expect it to stay empty and the backup to land in the same name with "_1"
        ' appended.
        Dim sToday As String = Path.Combine(sDestination, "Backups", DateTime.Now.ToString("yyyyMMdd"))
        Directory.CreateDirectory(sPackage)
        Directory.CreateDirectory(sToday)
        File.WriteAllText(Path.Combine(sDestination, "a.txt"), "old a")
        ' Left in the package folder by an earlier unpack: the new entry replaces it.
        File.WriteAllText(Path.Combine(sPackage, "a.txt"), "stale a")
        Using zip As ZipArchive = ZipFile.Open(Path.Combine(sPackage, "update.zip"), ZipArchiveMode.Create)
            ' The entries are two top-level files, one in a subfolder and one whose name climbs
            ' out of the package folder. The asserts expect c.txt to be unpacked into the package
            ' but not copied to the destination, and nothing to be written to sRoot for
            ' "../evil.txt".
            For Each sName As String In {"a.txt", "b.txt", "sub/c.txt", "../evil.txt"}
                Using w As New StreamWriter(zip.CreateEntry(sName).Open())
                    w.Write("new " & sName)
                End Using
            Next
        End Using
        ' The process to end is a copy of sleep under a name that no other process has.
        Dim sVictim As String = Path.Combine(sRoot, "pu" & Guid.NewGuid().ToString("N").Substring(0, 8))
        File.Copy("/bin/sleep", sVictim)
        Dim sRestart As String = Path.Combine(sRoot, "restart.sh")
        File.WriteAllText(sRestart, "#!/bin/sh" & vbLf & "touch ""$0.ran""" & vbLf)
        Process.Start("chmod", "+x """ & sVictim & """ """ & sRestart & """").WaitForExit()
        ' The copy sleeps for 300 seconds, so it is still running when the updater looks for it
        ' and should exit only because the updater ends it.
        Dim victim As Process = Process.Start(sVictim, "300")
        Try
            ' All settings go in one ampersand-separated key=value string, which StartUpdate
            ' passes as a single quoted argument.
            Dim sArgs As String = "Source=" & sPackage & "/update.zip&DestinationFolder=" & sDestination & "/&ProcessToEnd=" & Path.GetFileName(sVictim) & "&ProcessToRestart=" & sRestart
            Using update As Process = StartUpdate(sArgs)
                Assert.True(update.WaitForExit(90000), "ProphecyUpdate did not close itself")
            End Using

            Assert.True(victim.WaitForExit(5000))
            ' The restart script touches its own path ($0) plus ".ran", so this file exists only
            ' if ProcessToRestart was run.
            Assert.True(File.Exists(sRestart & ".ran"))
            Assert.Equal("new a.txt", File.ReadAllText(Path.Combine(sDestination, "a.txt")))
            Assert.Equal("new b.txt", File.ReadAllText(Path.Combine(sDestination, "b.txt")))
            Assert.True(File.Exists(Path.Combine(sPackage, "sub", "c.txt")))
            Assert.False(Directory.Exists(Path.Combine(sDestination, "sub")))
            Assert.False(File.Exists(Path.Combine(sRoot, "evil.txt")))
            ' Only a.txt existed in the destination beforehand, so it is the single backup and
            ' still holds its old text.
            Assert.Empty(Directory.GetFileSystemEntries(sToday))
            Dim backups As String() = Directory.GetFiles(sToday & "_1")
            Assert.Equal("a.txt", Path.GetFileName(Assert.Single(backups)))
            Assert.Equal("old a", File.ReadAllText(backups(0)))
        Finally
            If Not victim.HasExited Then victim.Kill()
            Directory.Delete(sRoot, True)
        End Try
    End Sub

    <Fact>
    Public Sub UpdateStopsOnCorruptPackage()
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "pu_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sRoot)
        File.WriteAllText(Path.Combine(sRoot, "update.zip"), "not a zip")
        ' ProcessToEnd and ProcessToRestart are left empty, so only the unpack step is exercised.
        Using update As Process = StartUpdate("Source=" & sRoot & "/update.zip&DestinationFolder=" & sRoot & "/dest/&ProcessToEnd=&ProcessToRestart=")
            Try
                ' The error is shown and the window stays open: nothing is backed up or copied.
                Assert.False(update.WaitForExit(8000))
                Assert.False(Directory.Exists(Path.Combine(sRoot, "dest")))
            Finally
                If Not update.HasExited Then update.Kill()
                Directory.Delete(sRoot, True)
            End Try
        End Using
    End Sub

    Private Function StartUpdate(sArgs As String) As Process
        ' Runs the built ProphecyUpdate.exe from the test output folder under mono.
        ' UseShellExecute must be False for the environment variable to apply, and MONO_IOMAP=all
        ' lets mono resolve Windows-style paths.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ProphecyUpdate.exe") & """ """ & sArgs & """")
        info.UseShellExecute = False
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    <Fact>
    Public Sub GetValueMatchesKeysWithoutCase()
        Using f As New Form1
            ' The first key matching without regard to case wins, giving "x". For "A=b=c" the
            ' value stops at the next "=", giving "b". A key with no "=", a missing key and empty
            ' input all give "".
            Assert.Equal("x", f.GetValue("Source=x&source=y", "SOURCE"))
            Assert.Equal("b", f.GetValue("A=b=c", "a"))
            Assert.Equal("", f.GetValue("Flag&Other=1", "Flag"))
            Assert.Equal("", f.GetValue("Other=1", "Source"))
            Assert.Equal("", f.GetValue("", "Source"))
        End Using
    End Sub
End Class
