Imports System.IO
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Runs the host, zwcad.exe, as a user does, on the display that xvfb-run gives.</summary>
Friend Module TestHost

    Friend Class Run
        Public Output As String
        Public ReadOnly Messages As New List(Of String)

        ''' <summary>The drawing as the host lists it after the last command.</summary>
        Public ReadOnly Property Drawing As String
            Get
                Return Output.Substring(Output.LastIndexOf("Drawing "))
            End Get
        End Property
    End Class

    Friend ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' NETLOADs JWWImport.dll and types the lines, one a command or an answer. When the file dialog
    ''' opens, pick is typed into it (Nothing cancels it). Each message box is read with Ctrl+C and
    ''' dismissed with Enter.
    ''' </summary>
    Friend Function RunHost(pick As String, ParamArray lines As String()) As Run
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(Folder, "zwcad.exe") & """") With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False}
        Dim result As New Run
        Using host = Process.Start(info)
            Try
                Dim output = host.StandardOutput.ReadToEndAsync()
                Dim errors = host.StandardError.ReadToEndAsync()
                host.StandardInput.WriteLine("NETLOAD " & Path.Combine(Folder, "JWWImport.dll"))
                For Each line In lines
                    host.StandardInput.WriteLine(line)
                Next
                host.StandardInput.Close()
                Dim dialogDone = Not lines.Contains("JWWImport")
                Dim limit = DateTime.Now.AddSeconds(90)
                Do Until output.Wait(300) AndAlso host.WaitForExit(300) ' the output ends only when the host does
                    Assert.True(DateTime.Now < limit, "the host did not end")
                    If Not dialogDone Then
                        Dim dialog = Window("^Open$")
                        If dialog <> "" Then
                            Thread.Sleep(300)
                            Tool("xdotool", "windowfocus --sync " & dialog)
                            Tool("xdotool", If(pick Is Nothing, "key Escape", "type --delay 20 """ & pick & """"))
                            If pick IsNot Nothing Then Tool("xdotool", "key Return")
                            dialogDone = True
                        End If
                    End If
                    Dim message = Window("^JWWImport$")
                    If message <> "" Then
                        Tool("xdotool", "windowfocus --sync " & message)
                        Dim before = Tool("xclip", "-o -selection clipboard"), copied = before
                        Tool("xdotool", "key ctrl+c")
                        For wait = 1 To 20
                            Thread.Sleep(150)
                            copied = Tool("xclip", "-o -selection clipboard")
                            If copied <> before Then Exit For
                        Next
                        result.Messages.Add(copied)
                        Tool("xdotool", "key Return")
                        Thread.Sleep(300)
                    End If
                Loop
                result.Output = output.Result & errors.Result
            Finally
                If Not host.HasExited Then host.Kill() ' a hung host leaves no window behind for the next test
            End Try
        End Using
        Return result
    End Function

    Private Function Window(name As String) As String
        Return Tool("xdotool", "search --maxdepth 1 --name """ & name & """").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
    End Function

    Private Function Tool(command As String, arguments As String) As String
        Using p = Process.Start(New ProcessStartInfo(command, arguments) With {.RedirectStandardOutput = True, .UseShellExecute = False})
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>A fresh folder for one test's files.</summary>
    Friend Function NewFolder() As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "jwwtest" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(path)
        Return path
    End Function

End Module
