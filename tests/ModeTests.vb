''' <summary>
''' Starts the built program as users start it, with mono and its arguments, on $DISPLAY, and
''' presses keys and moves the pointer with xdotool. tests/run puts stubs/ on PATH and
''' LD_LIBRARY_PATH.
''' </summary>
Public Class ModeTests

    Private Shared ReadOnly Program As String = """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CubesAndSphere.exe") & """"

    Private Shared Function Run(file As String, arguments As String) As Process
        Return Process.Start(New ProcessStartInfo(file, arguments) With {.UseShellExecute = False})
    End Function

    Private Shared Sub Xdotool(arguments As String)
        Run("xdotool", arguments).WaitForExit()
    End Sub

    ''' <summary>
    ''' Waits until a window whose title matches the pattern is shown, then a second more.
    ''' </summary>
    Private Shared Sub WaitForWindow(pattern As String)
        Using search As Process = Process.Start(New ProcessStartInfo("xdotool", "search --sync --onlyvisible --name """ & pattern & """") With {
                .UseShellExecute = False, .RedirectStandardOutput = True})
            Dim shown As Boolean = search.WaitForExit(30000)
            If Not shown Then search.Kill()
            Assert.True(shown, "no window " & pattern)
        End Using
        Threading.Thread.Sleep(1000)
    End Sub

    ''' <summary>
    ''' Runs a test against the program started with these arguments, and ends it if it is still
    ''' running afterwards.
    ''' </summary>
    Private Shared Sub WithSaver(arguments As String, window As String, test As Action(Of Process))
        Using saver As Process = Run("mono", Program & " " & arguments)
            Try
                WaitForWindow(window)
                test(saver)
            Finally
                If Not saver.HasExited Then saver.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ScreensaverEndsOnAKeyPress()
        WithSaver("/s", "^Cube$", Sub(saver)
                                      Xdotool("key a")
                                      Assert.True(saver.WaitForExit(5000))
                                  End Sub)
    End Sub

    <Fact>
    Public Sub ScreensaverEndsOnAMovePastTenPixelsOnly()
        WithSaver("/s", "^Cube$", Sub(saver)
                                      Xdotool("mousemove_relative 3 4")
                                      Assert.False(saver.WaitForExit(1500))
                                      Xdotool("mousemove_relative 20 0")
                                      Assert.True(saver.WaitForExit(5000))
                                  End Sub)
    End Sub

    <Fact>
    Public Sub DemoRunsUntilEscAndOpensTheSettingsOnF1()
        WithSaver("/d", "^Cube$", Sub(saver)
                                      Xdotool("key a")
                                      Assert.False(saver.WaitForExit(1500))
                                      Xdotool("key F1")
                                      WaitForWindow("Settings")
                                      ' Esc in the dialog cancels it and leaves the demo running.
                                      Xdotool("key Escape")
                                      Assert.False(saver.WaitForExit(1500))
                                      ' No window manager runs under Xvfb to give the demo the focus back.
                                      Xdotool("search --onlyvisible --name ^Cube$ windowfocus")
                                      Xdotool("key Escape")
                                      Assert.True(saver.WaitForExit(5000))
                                  End Sub)
    End Sub

    <Theory>
    <InlineData("/c")>
    <InlineData("")>
    Public Sub SettingsDialogOpensAndEndsTheProgramWhenClosed(arguments As String)
        WithSaver(arguments, "Settings", Sub(saver)
                                             Xdotool("key Escape")
                                             Assert.True(saver.WaitForExit(5000))
                                         End Sub)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("-colon ")>
    Public Sub PreviewEndsByItselfWhenThePaneCloses(hostOption As String)
        Using host As Process = Run("previewhost", hostOption & "mono " & Program)
            Assert.True(host.WaitForExit(30000))
            Assert.Equal(0, host.ExitCode)
        End Using
    End Sub

End Class
