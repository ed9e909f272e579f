' Stand-in for ZWCAD's ZwSoft.ZwCAD.EditorInput (not ZWCAD itself): the command line is the
' console, and selection reads the drawing's model space.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry

Namespace ZwSoft.ZwCAD.EditorInput

    Public Enum PromptStatus
        Cancel = -5002
        [Error] = -5001
        OK = 5100
    End Enum

    Public Class Editor
        Private ReadOnly Document As Document

        Friend Sub New(document As Document)
            Me.Document = document
        End Sub

        Public ReadOnly Property CurrentUserCoordinateSystem As Matrix3d
            Get
                ' Always the identity here; the host returns the current UCS.
                Return Matrix3d.Identity
            End Get
        End Property

        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub

        ''' <summary>Writes the prompt and reads the next input line; without AllowSpaces a space ends the answer.</summary>
        Public Function GetString(options As PromptStringOptions) As PromptResult
            Console.Write(options.Message)
            Dim answer = Console.ReadLine()
            If answer Is Nothing Then Return New PromptResult With {.Status = PromptStatus.Cancel, .StringResult = ""}
            If Not options.AllowSpaces AndAlso answer.Contains(" ") Then answer = answer.Substring(0, answer.IndexOf(" "c))
            Return New PromptResult With {.Status = PromptStatus.OK, .StringResult = answer}
        End Function

        ''' <summary>The model-space entities whose DXF name is the filter's code-0 value.</summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            ' Only code-0 entries of the filter count here; the host also applies layer and every
            ' other filter code.
            Dim names = filter.Values.Where(Function(v) v.TypeCode = 0).Select(Function(v) CStr(v.Value)).ToList()
            Dim db = Document.Database
            Dim ids = db.ModelSpace.Entities.Where(Function(e) names.Contains(e.DxfName, StringComparer.OrdinalIgnoreCase)).Select(Function(e) e.ObjectId).ToArray()
            Return New PromptSelectionResult With {.Status = If(ids.Length = 0, PromptStatus.Error, PromptStatus.OK), .Value = New SelectionSet With {.Ids = ids}}
        End Function
    End Class

    Public Class PromptStringOptions
        Public ReadOnly Property Message As String
        Public Property AllowSpaces As Boolean

        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptResult
        Public Property Status As PromptStatus
        Public Property StringResult As String
    End Class

    Public Class PromptSelectionResult
        Public Property Status As PromptStatus
        Public Property Value As SelectionSet
    End Class

    Public Class SelectionFilter
        Friend ReadOnly Values As TypedValue()

        Public Sub New(values As TypedValue())
            Me.Values = values
        End Sub
    End Class

    Public Class SelectionSet
        Friend Ids As ObjectId()

        Public Function GetObjectIds() As ObjectId()
            Return Ids
        End Function
    End Class

End Namespace
