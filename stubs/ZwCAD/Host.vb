' Stand-in for ZWCAD's command line (not ZWCAD itself): zwcad.exe reads one command a line from
' standard input. NETLOAD <dll> loads a plug-in and registers its CommandMethods; a registered
' name runs the command; QUIT or the end of input ends. After each command it lists the active
' drawing.
Imports System.Reflection
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Runtime

Namespace ZWCAD

    Public Module Host
        Private ReadOnly Commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Instances As New Dictionary(Of Document, Dictionary(Of Type, Object))

        <STAThread>
        Public Sub Main()
            ' A plug-in built against this API binds to the running host, wherever it lies.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, Function(sender, e) If(New AssemblyName(e.Name).Name = "zwcad", GetType(Host).Assembly, Nothing)
            Do
                Console.Write("Command: ")
                Dim line = Console.ReadLine()
                If line Is Nothing OrElse line.Trim().Equals("QUIT", StringComparison.OrdinalIgnoreCase) Then Exit Do
                If line.Trim() = "" Then Continue Do
                Try
                    RunCommand(line.Trim())
                Catch ex As TargetInvocationException
                    Console.WriteLine("Error: " & ex.InnerException.ToString())
                Catch ex As System.Exception
                    Console.WriteLine("Error: " & ex.Message)
                End Try
                Console.WriteLine()
                PrintDrawing(Application.DocumentManager.MdiActiveDocument)
            Loop
        End Sub

        Private Sub RunCommand(line As String)
            Dim words = line.Split(New Char() {" "c}, 2)
            If words(0).Equals("NETLOAD", StringComparison.OrdinalIgnoreCase) Then
                For Each type In Assembly.LoadFrom(words(1).Trim(""""c)).GetTypes()
                    For Each method In type.GetMethods()
                        Dim command = method.GetCustomAttribute(Of CommandMethodAttribute)()
                        If command IsNot Nothing Then Commands(command.GlobalName) = method
                    Next
                Next
                Return
            End If
            Dim found As MethodInfo = Nothing
            If Not Commands.TryGetValue(words(0), found) Then
                Console.WriteLine("Unknown command """ & words(0) & """.")
                Return
            End If
            Dim document = Application.DocumentManager.MdiActiveDocument
            If Not Instances.ContainsKey(document) Then Instances(document) = New Dictionary(Of Type, Object)
            ' One instance per document and class, as in the host, but made even for a Shared
            ' command method, whose class the host never instantiates.
            If Not Instances(document).ContainsKey(found.DeclaringType) Then Instances(document)(found.DeclaringType) = Activator.CreateInstance(found.DeclaringType)
            found.Invoke(Instances(document)(found.DeclaringType), Nothing)
        End Sub

        Private Sub PrintDrawing(document As Document)
            Dim db = document.Database
            Console.WriteLine("Drawing " & document.Name)
            For Each layer As LayerTableRecord In db.Layers.Records
                Console.WriteLine("Layer " & layer.Name & " off=" & layer.IsOff & " locked=" & layer.IsLocked)
            Next
            For Each block As BlockTableRecord In db.Blocks.Records
                Console.WriteLine(If(block Is db.ModelSpace, "Model space", "Block " & block.Name & " origin " & block.Origin.ToString()))
                For Each entity In block.Entities
                    Console.WriteLine("  " & entity.ToString())
                Next
            Next
            Dim style = DirectCast(db.Textstyle.Obj, TextStyleTableRecord)
            Console.WriteLine("Text style " & style.Name & " font=" & style.Font.TypeFace & " height=" & Entity.Num(style.TextSize))
            Console.WriteLine("Dimension style " & DirectCast(db.Dimstyle.Obj, DimStyleTableRecord).Name & " text style " & If(db.Dimtxsty.IsNull, "(none)", DirectCast(db.Dimtxsty.Obj, TextStyleTableRecord).Name))
            Console.WriteLine("Pdmode " & db.Pdmode)
        End Sub
    End Module

End Namespace
