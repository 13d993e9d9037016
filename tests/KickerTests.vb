Imports System.IO
Imports Xunit

''' <summary>
''' Starts the kicker as a user does, under mono, from a folder that holds it with its stand-ins.
''' </summary>
Public Class KickerTests
    ' The build copies the kicker and its stand-ins beside this test.
    Private ReadOnly kickerFolder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)

    Private Shared Function Start(ByVal fileName As String, ByVal arguments As String, ByVal folder As String) As Process
        Dim info As New ProcessStartInfo(fileName, arguments)
        info.WorkingDirectory = folder
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.StandardOutputEncoding = Text.Encoding.UTF8
        Return Process.Start(info)
    End Function

    <Fact>
    Public Sub StartsTheToolFromItsOwnFolder()
        Using kicker = Start("mono", "ChangeSQLServerKicker.exe", kickerFolder)
            ' The tool inherits the kicker's output, so this reads until both have ended; where the
            ' kicker shows its box instead, it waits for OK and is ended here.
            Dim output = kicker.StandardOutput.ReadToEndAsync()
            Dim ended = output.Wait(60000)
            If Not ended Then kicker.Kill()
            Assert.True(ended, "the kicker did not end")
            Assert.Contains("ChangeSQLServer.exe stand-in started as " & kickerFolder & "\ChangeSQLServer.exe", output.Result)
        End Using
    End Sub

    <Fact>
    Public Sub ShowsTheErrorBoxWhenTheToolIsMissing()
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        For Each name In {"ChangeSQLServerKicker.exe", "System.Management.dll", "libkernel32.so", "libuser32.so"}
            File.Copy(Path.Combine(kickerFolder, name), Path.Combine(folder, name))
        Next
        Using kicker = Start("mono", "ChangeSQLServerKicker.exe", folder)
            Try
                Dim shown = False
                Dim deadline = DateTime.Now.AddSeconds(60)
                While Not shown AndAlso Not kicker.HasExited AndAlso DateTime.Now < deadline
                    Threading.Thread.Sleep(500)
                    Using windows = Start("xwininfo", "-root -tree", folder)
                        shown = windows.StandardOutput.ReadToEnd().Contains("移行ツール起動エラー")
                    End Using
                End While
                Assert.True(shown, "no box 移行ツール起動エラー")
            Finally
                If Not kicker.HasExited Then kicker.Kill()
                Directory.Delete(folder, True)
            End Try
        End Using
    End Sub
End Class
