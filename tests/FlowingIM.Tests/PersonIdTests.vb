Public Class PersonIdTests
    ' With getPersonID=1 the program asks the portal for the Windows user's id number at start-up
    ' and writes it to C:\BRIVATOR (a file of that name in the working folder under Mono). It runs as
    ' the Linux account OA\tester, whose name has the Windows form DOMAIN\user, from a copy it can read.
    <Fact>
    Public Sub StartUpWritesTheWindowsUsersIdNumber()
        Using h As New FormHarness("user|tester|secret|A123456789" & vbLf, getPersonID:="1")
            Dim work = FormHarness.CopyProgram(File.ReadAllText(FormHarness.IniPath))
            File.Copy(Environment.GetEnvironmentVariable("XAUTHORITY"), Path.Combine(work, "Xauthority"))
            FormHarness.Run("chmod", "a+r " & Path.Combine(work, "Xauthority"))
            Dim start As New Diagnostics.ProcessStartInfo("runuser", String.Format(
                "-u OA\\tester -- env HOME={0} XAUTHORITY={0}/Xauthority DISPLAY={1} mono {0}/FlowingIM.exe", work, Environment.GetEnvironmentVariable("DISPLAY"))) With {
                .UseShellExecute = False, .WorkingDirectory = work, .RedirectStandardError = True}
            Using program = Diagnostics.Process.Start(start)
                Dim saved = Path.Combine(work, "C:\BRIVATOR")
                Dim stopAt = Date.Now.AddSeconds(30)
                While Not File.Exists(saved) AndAlso Date.Now < stopAt AndAlso Not program.HasExited
                    Threading.Thread.Sleep(200)
                End While
                Threading.Thread.Sleep(300)
                saved = If(File.Exists(saved), File.ReadAllText(saved), "")
                FormHarness.Run("pkill", "-KILL -u OA\\tester")
                Directory.Delete(work, True)
                Assert.True("A123456789" = saved, program.StandardError.ReadToEnd())
                Assert.Contains("GET /Portal_service_user.php?session_id=", File.ReadAllText(Path.Combine(h.Portal.DataDir, "requests.log")))
            End Using
        End Using
    End Sub
End Class
