Public Class TrayExitTests
    ' 結束 on the tray icon's menu ends the program, with its window shown and with it hidden in the
    ' tray, run after run. The program runs as a process beside a system tray (trayer, top left of the
    ' screen) and is clicked with xdotool, as its user would.
    <Fact>
    Public Sub ExitFromTheTrayMenuEndsTheProgram()
        Dim work = FormHarness.CopyProgram(FormHarness.Ini("http://127.0.0.1:" & FormHarness.FreePort(), "tester", "secret", "0"))
        Using tray = Diagnostics.Process.Start("trayer", "--edge top --align left --widthtype request --height 24")
            Try
                Dim panel = Search("^panel$")
                For Each hidden In {False, True, False, True}
                    Using program = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", work & "/FlowingIM.exe") With {.UseShellExecute = False, .WorkingDirectory = work})
                        Dim window = Search("^Flowing IM$")
                        FormHarness.Pump(Function() Geometry(panel)("WIDTH") >= 20, 10000)
                        If hidden Then
                            FormHarness.Run("xdotool", "windowminimize " & window)
                            FormHarness.Pump(Function() Not FormHarness.OnScreen(window))
                        End If
                        Dim g = Geometry(panel)
                        Dim x = g("X") + g("WIDTH") \ 2, y = g("Y") + g("HEIGHT") \ 2
                        FormHarness.Run("xdotool", String.Format("mousemove {0} {1} click 3", x, y))
                        FormHarness.Pump(Function() FormHarness.Run("xwininfo", "-root -children").Contains(String.Format("+{0}+{1}  +{0}+{1}", x, y)))
                        FormHarness.Run("xdotool", String.Format("mousemove {0} {1} click 1", x + 40, y + 14))
                        FormHarness.Pump(Function() program.HasExited, 10000)
                        If Not program.HasExited Then program.Kill()
                        Assert.True(program.HasExited AndAlso program.ExitCode = 0, If(hidden, "hidden", "shown") & ": still running after 結束")
                        Assert.True(Geometry(panel)("WIDTH") < 20, "the tray icon stays")
                    End Using
                Next
            Finally
                tray.Kill()
                Directory.Delete(work, True)
            End Try
        End Using
    End Sub

    ''' <summary>The window of that name, once it is on the screen.</summary>
    Private Shared Function Search(name As String) As String
        Dim window = ""
        FormHarness.Pump(Function()
                             window = FormHarness.Run("xdotool", "search --onlyvisible --name """ & name & """").Trim()
                             Return window <> ""
                         End Function, 20000)
        Return window
    End Function

    Private Shared Function Geometry(window As String) As Dictionary(Of String, Integer)
        Return FormHarness.Run("xdotool", "getwindowgeometry --shell " & window).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(l) l.Split("="c)).ToDictionary(Function(p) p(0), Function(p) CInt(p(1)))
    End Function
End Class
