Imports System.Threading

Public Class StartTests

    ''' <summary>
    ''' Counts the windows whose whole title matches pTitle, using the xdotool output of one window
    ''' id per line.
    ''' </summary>
    Private Shared Function Windows(pTitle As String) As Integer
        Dim tSearch As New ProcessStartInfo("xdotool", "search --name ""^" & pTitle & "$""") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using tXdotool As Process = Process.Start(tSearch)
            Return tXdotool.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Length
        End Using
    End Function

    <Theory>
    <InlineData("", "Clinical Navigator by Mellafen")>
    <InlineData("/launcher", "Mellafen Launcher")>
    Public Sub OpensTheMainWindowOrWithLauncherTheClassicOne(pArguments As String, pTitle As String)
        Dim tExe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ZalreLix.exe")
        ' Windows already open with that title are counted first, so only a new one counts.
        Dim tBefore As Integer = Windows(pTitle)

        Using tProgram As Process = Process.Start(New ProcessStartInfo("mono", """" & tExe & """ " & pArguments) With {.UseShellExecute = False})
            Try
                Dim tEnd As Date = Now.AddSeconds(30)
                ' Polls every 300 ms for up to 30 s, then expects exactly one more window.
                Do Until Windows(pTitle) > tBefore OrElse Now > tEnd
                    Thread.Sleep(300)
                Loop
                Assert.Equal(tBefore + 1, Windows(pTitle))
            Finally
                ' Runs even when the assert fails, so the program never outlives the test case.
                tProgram.Kill()
                tProgram.WaitForExit()
            End Try
        End Using
    End Sub

End Class
