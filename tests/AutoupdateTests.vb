Imports System.IO
Imports Xunit

' The program acts on every process named App or Getdata and on any window titled CALVETRO: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test runs the built Autoupdate.exe as its users do (MONO_IOMAP=all mono Autoupdate.exe, with the DISPLAY
' of xvfb-run) in a fresh client folder, against a share folder \\localhost\<Name>\ that maps to /localhost/<Name>.
Public Class AutoupdateTests
    Implements IDisposable

    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    Private ReadOnly Name As String = "autoupdate-test-" & Guid.NewGuid().ToString("N")
    Private ReadOnly Client As String = Path.Combine(Path.GetTempPath(), Name)
    Private ReadOnly Share As String = Path.Combine("/localhost", Name)
    Private ReadOnly Url As String = "\\localhost\" & Name & "\"
    Private ReadOnly Older As DateTime = DateTime.Now.AddDays(-10)
    Private ReadOnly Newer As DateTime = DateTime.Now.AddDays(-1)
    Private ReadOnly Started As New List(Of Process)

    Public Sub New()
        Directory.CreateDirectory(Share)
        Directory.CreateDirectory(Client)
        ' The build output's own files, without what an earlier start copied into it from a share.
        Dim output As String = Path.Combine(Root, "src", "bin", "Debug", "net48")
        For Each f As String In Directory.GetFiles(output, "*.dll").Concat(Directory.GetFiles(output, "Autoupdate.exe*"))
            File.Copy(f, Path.Combine(Client, Path.GetFileName(f)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In Started
            If Not p.HasExited Then p.Kill()
        Next
        If Directory.Exists(Share) Then Directory.Delete(Share, True)
        Directory.Delete(Client, True)
    End Sub

    <Fact>
    Public Sub UpdateCopiesNewerFilesOnlyAndStartsTheApp()
        WriteUpdateXml(Url)
        PutApp(Client, Older)
        Put(Client, "Data.dat", "old", Older)
        Put(Client, "Same.dat", "client", Older)
        PutApp(Share, Newer, "# newer" & vbLf)
        Put(Share, "Data.dat", "new", Newer)
        Put(Share, "New.dat", "new", Newer)
        Put(Share, "Notes.txt", "share", Newer)
        Put(Share, "Base.mdb", "share", Newer)
        Put(Share, "Same.dat", "share", Older)
        Put(Share, "Autoupdate.exe", "share", Newer)
        Put(Path.Combine(Share, "Sub"), "Inner.dat", "share", Newer)

        Assert.Equal(1, Run())

        Assert.EndsWith("# newer" & vbLf, ReadClient("App.exe"))
        Assert.Equal("new", ReadClient("Data.dat"))
        Assert.Equal("new", ReadClient("New.dat"))
        Assert.Equal("client", ReadClient("Same.dat"))
        Assert.NotEqual("share", ReadClient("Autoupdate.exe"))
        Assert.False(File.Exists(Path.Combine(Client, "Notes.txt")))
        Assert.False(File.Exists(Path.Combine(Client, "Base.mdb")))
        Assert.False(Directory.Exists(Path.Combine(Client, "Sub")))
        Assert.Equal("App.exe|" & Client & "|manifest.xml|user01", StartedLog())
    End Sub

    <Fact>
    Public Sub FirstInstallCopiesTheWholeShare()
        WriteUpdateXml(Url)
        PutApp(Share, Newer)
        Put(Share, "Notes.txt", "share", Newer)
        ' Older than the client's own Update.xml: kept, and no reason to skip the files listed after it.
        Put(Share, "Update.xml", "share", Older)
        Put(Path.Combine(Share, "Sub"), "Inner.dat", "share", Newer)

        Run()

        Assert.Equal("share", ReadClient("Notes.txt"))
        Assert.Equal("share", ReadClient(Path.Combine("Sub", "Inner.dat")))
        Assert.NotEqual("share", ReadClient("Update.xml"))
        Assert.Equal("App.exe|" & Client & "|manifest.xml|user01", StartedLog())
    End Sub

    <Fact>
    Public Sub RunningOldCopiesAreClosed()
        WriteUpdateXml(Url)
        ' Getdata first: Kill_Getdata lists the processes in id order right after App is ended, and Mono cannot
        ' name a process that ended before this test host has reaped it.
        Dim getdata As Process = StartNative("Getdata.exe")
        Dim app As Process = StartNative("App.exe")
        PutApp(Share, Newer)
        Put(Share, "Getdata.exe", "new", Newer)

        Run()

        Assert.True(app.WaitForExit(5000), "App.exe was left running")
        Assert.True(getdata.WaitForExit(5000), "Getdata.exe was left running")
        Assert.Equal("new", ReadClient("Getdata.exe"))
    End Sub

    <Theory>
    <InlineData("Return", True)>
    <InlineData("Escape", False)>
    Public Sub MissingShareAsksWhetherToStartTheLocalApp(key As String, starts As Boolean)
        WriteUpdateXml("\\localhost\" & Name & "-missing\")
        PutApp(Client, Older)

        Run(key)

        Assert.Equal(starts, StartedLog() IsNot Nothing)
    End Sub

    <Fact>
    Public Sub CancelWhenTheShareIsGoneAtUpdateTimeEndsTheProgram()
        WriteUpdateXml(Url)
        PutApp(Client, Older)
        PutApp(Share, Newer)

        Assert.Equal(1, Run("Escape", Sub() Directory.Delete(Share, True)))

        Assert.Null(StartedLog())
    End Sub

    <Fact>
    Public Sub MissingUpdateXmlAsksAndStartsNothing()
        PutApp(Client, Older)

        Run("Return")

        Assert.Null(StartedLog())
    End Sub

    <Fact>
    Public Sub EmptyUrlExitsWithCodeOneAndCopiesNothing()
        WriteUpdateXml("")
        Dim before As String() = Directory.GetFileSystemEntries(Client)

        Assert.Equal(1, Run())

        Assert.Equal(before, Directory.GetFileSystemEntries(Client))
    End Sub

    ' Runs the program to its end; key answers the CALVETRO message box as a user would, and shown runs once the
    ' update window is up, before its timer starts the update.
    Private Function Run(Optional key As String = Nothing, Optional shown As Action = Nothing) As Integer
        Dim info As New ProcessStartInfo("mono", "Autoupdate.exe") With {.WorkingDirectory = Client}
        info.Environment("MONO_IOMAP") = "all"
        Dim program As Process = Process.Start(info)
        Started.Add(program)
        If shown IsNot Nothing Then
            Dim search As Process = Process.Start("xdotool", "search --sync --name ""Auto update""")
            Started.Add(search)
            Assert.True(search.WaitForExit(60000), "the update window did not show")
            shown()
        End If
        If key IsNot Nothing Then
            ' The trailing sleep keeps xdotool alive while the program lists the running processes.
            Started.Add(Process.Start("xdotool", "search --sync --name CALVETRO key --window %1 " & key & " sleep 3"))
        End If
        Assert.True(program.WaitForExit(60000), "Autoupdate did not end")
        Return program.ExitCode
    End Function

    Private Sub WriteUpdateXml(remote As String)
        File.WriteAllText(Path.Combine(Client, "Update.xml"),
            "<Config><Update><Appfile>App.exe</Appfile><User>user01</User><ServerManifest>manifest.xml</ServerManifest>" &
            "<Getdata>Getdata.exe</Getdata><Url>" & remote & "</Url></Update></Config>")
    End Sub

    Private Sub Put(folder As String, fileName As String, text As String, time As DateTime)
        Dim target As String = Path.Combine(folder, fileName)
        Directory.CreateDirectory(folder)
        File.WriteAllText(target, text)
        File.SetLastWriteTime(target, time)
    End Sub

    ' The application stand-in, which logs its command line to started.log beside it.
    Private Sub PutApp(folder As String, time As DateTime, Optional extra As String = "")
        Dim app As String = Path.Combine(folder, "App.exe")
        File.Copy(Path.Combine(Root, "stubs", "share", "App.exe"), app)
        File.AppendAllText(app, extra)
        File.SetLastWriteTime(app, time)
    End Sub

    ' An older copy of a native program, running in the client folder under the given name.
    Private Function StartNative(fileName As String) As Process
        Dim copy As String = Path.Combine(Client, fileName)
        File.Copy("/bin/sleep", copy)
        File.SetLastWriteTime(copy, Older)
        Dim p As Process = Process.Start(copy, "120")
        Started.Add(p)
        Return p
    End Function

    Private Function ReadClient(fileName As String) As String
        Return File.ReadAllText(Path.Combine(Client, fileName))
    End Function

    ' The command line the started application logged, or Nothing when none started within five seconds.
    Private Function StartedLog() As String
        Dim log As String = Path.Combine(Client, "started.log")
        For i As Integer = 1 To 20
            Dim text As String = If(File.Exists(log), File.ReadAllText(log), "")
            If text <> "" Then Return text.Trim()
            Threading.Thread.Sleep(250)
        Next
        Return Nothing
    End Function
End Class
