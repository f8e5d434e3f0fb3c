' Spin2.exe as a user runs it: under Mono, on an Xvfb screen of its own, with the given HOME, where
' Mono keeps the registry.
Public NotInheritable Class Saver
    Implements IDisposable

    Public ReadOnly Program As Process
    Private ReadOnly screen As Process
    Private ReadOnly display As String

    Public Sub New(home As String, arg As String)
        ' The pointer starts at the centre of this screen, outside Form1's window at normal size.
        screen = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -nolisten tcp -noreset -screen 0 1600x1200x24") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        display = ":" & screen.StandardOutput.ReadLine()
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Spin2.exe") & """ " & arg) With {.UseShellExecute = False}
        info.EnvironmentVariables("DISPLAY") = display
        info.EnvironmentVariables("HOME") = home
        Program = Process.Start(info)
    End Sub

    ' Runs a tool, such as xdotool, on this screen and returns what it prints.
    Public Function Tool(name As String, args As String) As String
        Dim info As New ProcessStartInfo(name, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        info.EnvironmentVariables("DISPLAY") = display
        Using run = Process.Start(info)
            Dim text = run.StandardOutput.ReadToEnd()
            run.WaitForExit()
            Return text.Trim()
        End Using
    End Function

    ' The id of the window with this title, once something is drawn in it; events that come before
    ' that may be lost.
    Public Function Window(title As String) As String
        Dim clock = Stopwatch.StartNew()
        Do
            Dim id = Tool("xdotool", "search --name ""^" & title & "$""")
            If id <> "" AndAlso Val(Tool("import", "-window " & id & " -format %[max] info:")) > 0 Then Return id
            Assert.True(clock.Elapsed.TotalSeconds < 60, title & " was not drawn")
            Threading.Thread.Sleep(200)
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Program.HasExited Then Program.Kill()
        Program.WaitForExit()
        screen.Kill()
        screen.WaitForExit()
    End Sub

End Class
