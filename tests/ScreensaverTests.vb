''' <summary>
''' Runs Spin2.exe through Saver under Mono and Xvfb and checks four things: the preview switch, the
''' full-screen run, input ending that run, and the settings dialog. Each test starts the program,
''' waits for its window to be drawn, sends xdotool input, then waits for it to exit. xUnit builds a
''' new instance for every test, so each test gets its own empty HOME. Mono keeps the registry under
''' HOME, so no test sees settings stored by another, and Stored can read the settings file
''' directly.
''' </summary>
Public Class ScreensaverTests
    Implements IDisposable

    Private ReadOnly home As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(home)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the .mono registry tree that the program wrote.
        Directory.Delete(home, True)
    End Sub

    <Fact>
    Public Sub PreviewExitsAtOnce()
        Using saver As New Saver(home, "/p")
            Assert.True(saver.Program.WaitForExit(10000))
            Assert.Equal(0, saver.Program.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub RunCoversTheScreenAndDraws()
        Using saver As New Saver(home, "/s")
            Dim id = saver.Window("SpinCycles")
            Dim geometry = saver.Tool("xdotool", "getwindowgeometry " & id)
            Assert.Contains("Position: 0,0", geometry)
            Assert.Contains("Geometry: 1600x1200", geometry)
            Assert.False(saver.Program.HasExited)
        End Using
    End Sub

    <Fact>
    Public Sub InputEndsTheRun()
        Assert.Equal(0, EndedBy("key a"))
        Assert.Equal(0, EndedBy("click 1"))
        Using saver As New Saver(home, "/s")
            saver.Window("SpinCycles")
            saver.Tool("xdotool", "mousemove_relative 40 40")
            ' The 40,40 move must leave the program running for 2 s, and the further 41 px
            ' sideways move must end it; together they fix where the threshold lies.
            Assert.False(saver.Program.WaitForExit(2000), "a move of 40 px ended it")
            saver.Tool("xdotool", "mousemove_relative 41 0")
            Assert.True(saver.Program.WaitForExit(10000), "a move of 41 px did not end it")
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreStoredAndShownAgain()
        ' Two steps up in the thread count, the 40 fps box cleared, then OK.
        Assert.Equal(0, Configure("/c", "Up Up Tab space Return"))
        ' With an empty registry the dialog shows ProcessorCount, so two Up presses give, for
        ' example, 8 + 2 = "10".
        Dim threads = (Environment.ProcessorCount + 2).ToString()
        Assert.Equal(threads, Stored("thread"))
        Assert.Equal("False", Stored("fp40"))
        ' With no argument the dialog opens again; OK stores what it shows.
        Assert.Equal(0, Configure("", "Return"))
        Assert.Equal(threads, Stored("thread"))
        Assert.Equal("False", Stored("fp40"))
    End Sub

    Private Function EndedBy(action As String) As Integer
        Using saver As New Saver(home, "/s")
            saver.Window("SpinCycles")
            saver.Tool("xdotool", action)
            ' On a timeout, WaitForExit returns False and the assert fails before ExitCode is read
            ' from a running process.
            Assert.True(saver.Program.WaitForExit(10000), action & " did not end it")
            Return saver.Program.ExitCode
        End Using
    End Function

    Private Function Configure(arg As String, keys As String) As Integer
        Using saver As New Saver(home, arg)
            ' A click in the thread count gives the dialog the keyboard.
            saver.Tool("xdotool", "mousemove --window " & saver.Window("SpinCycles settings") & " 110 22 click 1")
            saver.Tool("xdotool", "key " & keys)
            Assert.True(saver.Program.WaitForExit(10000), "the dialog did not close")
            Return saver.Program.ExitCode
        End Using
    End Function

    Private Function Stored(name As String) As String
        Dim values = XDocument.Load(Path.Combine(home, ".mono/registry/CurrentUser/software/spin2/values.xml"))
        ' Single throws if the value is missing or appears twice.
        Return values.Root.Elements("value").Single(Function(value) value.@name = name).Value
    End Function

End Class
