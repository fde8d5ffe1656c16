''' <summary>
''' Starts the program according to its first argument. That argument is trimmed and lowercased, and
''' its first two characters form the flag. The value follows the third character, as in "/p:1234",
''' or else comes from the second argument. For "/p", the thread's DPI awareness is matched to the
''' host window's, and a missing entry point is ignored. Every other mode makes the process DPI
''' aware. "/s" blanks the non-primary monitors and runs the screensaver, "/p" embeds a preview in
''' the parsed handle, "/d" runs the demo, and anything else opens the settings dialog with a
''' callback that does nothing.
''' </summary>
Module Program

    <STAThread>
    Friend Sub Main(args As String())
        Dim arg As String = If(args.Length > 0, args(0).Trim().ToLowerInvariant(), "")
        Dim flag As String = If(arg.Length >= 2, arg.Substring(0, 2), "")
        Dim value As String = If(arg.Length > 3, arg.Substring(3), If(args.Length > 1, args(1), ""))
        Dim handle As Long
        If flag = "/p" Then
            If Long.TryParse(value, handle) Then
                Try
                    Call SetThreadDpiAwarenessContext(GetWindowDpiAwarenessContext(New IntPtr(handle)))
                Catch ex As EntryPointNotFoundException
                End Try
            End If
        Else
            Call SetProcessDPIAware()
        End If

        Call Application.EnableVisualStyles()
        Call Application.SetCompatibleTextRenderingDefault(False)

        Select Case flag
            Case "/s"
                For Each monitor As Screen In Screen.AllScreens
                    If Not monitor.Primary Then
                        Dim blank As New BlankScreenForm(monitor)
                        blank.Show()
                    End If
                Next
                Application.Run(New Form1(SaverMode.Screensaver))
            Case "/p"
                If Long.TryParse(value, handle) Then
                    Application.Run(New Form1(SaverMode.Preview, New IntPtr(handle)))
                End If
            Case "/d"
                Application.Run(New Form1(SaverMode.Demo))
            Case Else
                Dim configForm As New SettingsForm(CubeSettings.Load(),
                                                   Sub()
                                                       ' Nothing to apply while the program is not running.
                                                   End Sub, Nothing)
                configForm.StartPosition = FormStartPosition.CenterScreen
                configForm.ShowInTaskbar = True
                configForm.ShowDialog()
                configForm.Dispose()
        End Select
    End Sub

End Module
