Imports System.IO
Imports Xunit

''' <summary>
''' Runs the built delfile.exe as a user would: a copy of the build output in a temp folder, a
''' delfile.ini written beside it, mono started with HOME in that folder, the dialog buttons clicked
''' by their window names with xdotool. Make exports DELFILE_BIN, LD_LIBRARY_PATH and MONO_IOMAP.
''' </summary>
Public Class DelfileTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own temp root with fresh
    ''' app, home and target folders, and Dispose removes them.
    ''' </summary>
    Private ReadOnly Root As String = Directory.CreateTempSubdirectory("delfile").FullName
    Private ReadOnly App As String = Path.Combine(Root, "app")
    Private ReadOnly Home As String = Path.Combine(Root, "home")
    ''' <summary>
    ''' Target sits one level below a "target" folder, so DeletesAbsolutePath can check that the
    ''' parent survives the deletion.
    ''' </summary>
    Private ReadOnly Target As String = Path.Combine(Root, "target", "App")
    ''' <summary>
    ''' Click appends the window names xdotool prints on every successful click, so tests can look
    ''' for text that was on screen.
    ''' </summary>
    Private Shown As String = ""

    Public Sub New()
        Directory.CreateDirectory(App)
        Directory.CreateDirectory(Home)
        ' DELFILE_BIN must name the build output folder; the whole folder is copied so the program
        ' runs beside its own ini.
        For Each file In Directory.GetFiles(Environment.GetEnvironmentVariable("DELFILE_BIN"))
            IO.File.Copy(file, Path.Combine(App, Path.GetFileName(file)))
        Next
        ' Any delfile.ini copied from the build output is removed, so each test starts with no ini
        ' until WriteIni writes one; MissingIniShowsErrorAndExits2 relies on this.
        IO.File.Delete(Path.Combine(App, "delfile.ini"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    Private Sub WriteIni(csidl As String, folder As String, Optional befmes As String = "before")
        ' Each call overwrites the whole ini, so a test's last WriteIni decides every setting the
        ' program reads.
        IO.File.WriteAllLines(Path.Combine(App, "delfile.ini"), {"[SETTING]", "PathCsidl=" & csidl,
            "path=" & folder, "title=title", "before_message=" & befmes, "after_message1=done",
            "after_message2=missing", "after_message3=failed", "cancel_message=cancelled"})
    End Sub

    Private Shared Sub MakeFolder(folder As String)
        ' A nested folder with files means only a recursive delete can remove the target.
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        IO.File.WriteAllText(Path.Combine(folder, "sub", "file.txt"), "x")
        IO.File.WriteAllText(Path.Combine(folder, "file.txt"), "x")
    End Sub

    ''' <summary>Starts the program, clicks each button named in turn once it shows, and returns
    ''' the exit code; a run still going after 30 seconds is killed.</summary>
    Private Function Run(ParamArray buttons() As String) As Integer
        Dim start As New ProcessStartInfo("mono", Path.Combine(App, "delfile.exe"))
        ' HOME points into the temp root, so DeletesPathBelowSpecialFolder finds the program's
        ' target under Home/.local/share.
        start.Environment("HOME") = Home
        Using program = Process.Start(start)
            Try
                For Each name In buttons
                    Click(name)
                Next
                ' Waiting must succeed before ExitCode is read, since ExitCode throws while the
                ' process is still running.
                Assert.True(program.WaitForExit(30000), "delfile did not exit")
                Return program.ExitCode
            Finally
                ' This also stops the program when Click times out because an expected button
                ' never appeared.
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Function

    ''' <summary>Waits for a visible window of that name and clicks it, adding the names of the
    ''' windows then on screen to Shown.</summary>
    Private Sub Click(name As String)
        Dim deadline = Date.Now.AddSeconds(30)
        ' The first search matches one visible window by exact name and moves the pointer to 5,5
        ' inside it via %1; the second search lists every visible named window, prints their
        ' names, and clicks at the pointer.
        Dim xdotool As New ProcessStartInfo("xdotool", {"search", "--onlyvisible", "--name", "^" & name & "$",
            "mousemove", "--window", "%1", "5", "5", "search", "--onlyvisible", "--name", ".",
            "getwindowname", "%@", "click", "1"}) With {.RedirectStandardOutput = True}
        Do
            Using search = Process.Start(xdotool)
                ' Output is read before waiting, so a full pipe cannot block xdotool from exiting.
                Dim names = search.StandardOutput.ReadToEnd()
                search.WaitForExit()
                ' A nonzero exit means no matching window yet, so the loop retries every 200 ms
                ' until the 30-second deadline.
                If search.ExitCode = 0 Then
                    Shown &= names
                    Return
                End If
            End Using
            Threading.Thread.Sleep(200)
        Loop While Date.Now < deadline
        Throw New TimeoutException("no window named " & name)
    End Sub

    <Fact>
    Public Sub MissingIniShowsErrorAndExits2()
        Assert.Equal(2, Run("OK"))
        Assert.Contains("エラー", Shown)
    End Sub

    <Fact>
    Public Sub DeletesAbsolutePath()
        MakeFolder(Target)
        WriteIni("", Target)
        ' Clicking Yes and then OK gives exit code 0, with only the target removed.
        Assert.Equal(0, Run("Yes", "OK"))
        Assert.False(Directory.Exists(Target))
        Assert.True(Directory.Exists(Path.GetDirectoryName(Target)))
    End Sub

    <Fact>
    Public Sub DeletesPathBelowSpecialFolder()
        Dim vendor = Path.Combine(Home, ".local", "share", "Vendor")
        MakeFolder(Path.Combine(vendor, "App"))
        ' The folder is relative and backslash-separated; the asserts expect it resolved under
        ' Home/.local/share.
        WriteIni("28", "Vendor\App")
        Assert.Equal(0, Run("Yes", "OK"))
        Assert.False(Directory.Exists(Path.Combine(vendor, "App")))
        Assert.True(Directory.Exists(vendor))
    End Sub

    <Fact>
    Public Sub NoKeepsFolder()
        MakeFolder(Target)
        WriteIni("", Target)
        ' Answering No still exits 0 and leaves every file in place.
        Assert.Equal(0, Run("No", "OK"))
        Assert.True(IO.File.Exists(Path.Combine(Target, "sub", "file.txt")))
    End Sub

    <Theory>
    <InlineData("2x", "Vendor", "before", 6)>
    <InlineData("", "/opt/Vendor/App", "", 6)>
    <InlineData("", "/opt/../App", "before", 255)>
    <InlineData("28", "\", "before", 255)>
    <InlineData("", "C:\", "before", 255)>
    <InlineData("", "", "before", 255)>
    Public Sub RefusesSettingsBeforeAsking(csidl As String, folder As String, befmes As String, code As Integer)
        WriteIni(csidl, folder, befmes)
        ' Only OK is clicked, so if a Yes/No prompt appeared instead, Click would time out; each
        ' row must be refused before any confirmation.
        Assert.Equal(code, Run("OK"))
    End Sub

    <Theory>
    <InlineData("", "/nonexistent/Vendor/App")>
    <InlineData("99", "Vendor\App")>
    <InlineData("26", "Vendor\App")>
    Public Sub FailsAfterYesWhenTargetIsMissing(csidl As String, folder As String)
        WriteIni(csidl, folder)
        ' Each row passes the confirmation, then ends with exit code 255 after an OK dialog.
        Assert.Equal(255, Run("Yes", "OK"))
    End Sub
End Class
