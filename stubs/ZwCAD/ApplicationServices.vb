' Stand-in for ZWCAD's ZwSoft.ZwCAD.ApplicationServices, Runtime and GraphicsInterface, and the
' ZWCAD COM application (not ZWCAD itself): the open drawings and the few host services that
' JWWImport calls.
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput

Namespace ZwSoft.ZwCAD.ApplicationServices

    Public NotInheritable Class Application
        Private Shared ReadOnly SystemVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"MEASUREMENT", 1}}

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        Public Shared ReadOnly Property ZcadApplication As New Global.ZWCAD.ZcadApplication

        Public Shared Function GetSystemVariable(name As String) As Object
            Return SystemVariables(name)
        End Function

        Public Shared Sub ShowAlertDialog(message As String)
            Console.WriteLine(message)
        End Sub
    End Class

    Public Class DocumentCollection
        Private ReadOnly Documents As New List(Of Document)

        Public Property MdiActiveDocument As Document

        Friend Sub New()
            MdiActiveDocument = Add("zwcadiso.dwt")
        End Sub

        ''' <summary>Opens a new drawing; the stand-in's template is always the plain new drawing.</summary>
        Public Function Add(templateFileName As String) As Document
            Dim doc As New Document With {.Name = "Drawing" & (Documents.Count + 1) & " (" & templateFileName & ")"}
            Documents.Add(doc)
            Return doc
        End Function
    End Class

    Public Class Document
        Friend Name As String
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property Editor As Editor

        Friend Sub New()
            Editor = New Editor(Me)
        End Sub

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace ZwSoft.ZwCAD.Runtime

    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Class Exception
        Inherits System.Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace

Namespace ZwSoft.ZwCAD.GraphicsInterface

    Public Structure FontDescriptor
        Public ReadOnly Property TypeFace As String

        Public Sub New(typeFace As String, bold As Boolean, italic As Boolean, characterSet As Integer, pitchAndFamily As Integer)
            Me.TypeFace = typeFace
        End Sub
    End Structure

End Namespace

Namespace ZWCAD

    ''' <summary>The COM application object: commands sent to it go to the command line.</summary>
    Public Class ZcadApplication
        Public ReadOnly Property ActiveDocument As New ZcadDocument
    End Class

    Public Class ZcadDocument
        ''' <summary>Writes the script to the command line; the stand-in runs no SCALE or ZOOM itself.</summary>
        Public Sub SendCommand(command As String)
            Console.WriteLine("SendCommand: " & command.Replace(vbLf, "\n"))
        End Sub
    End Class

End Namespace
