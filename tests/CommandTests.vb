Imports System.IO
Imports Xunit
Imports ZwSoft.ZwCAD.ApplicationServices

Public Class CommandTests

    ''' <summary>Runs the host, zwcad.exe, as a user does: one command a line on its input.</summary>
    Friend Shared Function RunHost(ParamArray lines As String()) As String
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(folder, "zwcad.exe") & """") With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False}
        Using host = Process.Start(info)
            Dim output = host.StandardOutput.ReadToEndAsync()
            Dim errors = host.StandardError.ReadToEndAsync()
            host.StandardInput.WriteLine("NETLOAD " & Path.Combine(folder, "JWWImport.dll"))
            For Each line In lines
                host.StandardInput.WriteLine(line)
            Next
            host.StandardInput.Close()
            Assert.True(host.WaitForExit(60000), "the host did not end")
            Return output.Result & errors.Result
        End Using
    End Function

    <Fact>
    Public Sub JWWToolVerNoPrintsTheVersion()
        Assert.Contains("JWWImport VerNo.: 3.05", RunHost("JWWToolVerNo"))
    End Sub

    <Fact>
    Public Sub NewDrawingOpensANewActiveDrawing()
        Dim before = Application.DocumentManager.MdiActiveDocument
        Call New Global.JWWImport.JWWImport().NewDrawing()
        Dim opened = Application.DocumentManager.MdiActiveDocument
        Assert.NotSame(before, opened)
        Assert.NotSame(before.Database, opened.Database)
    End Sub

End Class
