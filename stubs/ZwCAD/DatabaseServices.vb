' Stand-in for ZWCAD's ZwSoft.ZwCAD.DatabaseServices (not ZWCAD itself): a plain in-memory
' drawing. Objects are live references, so every change takes effect at once and a transaction
' only hands them out, until its commit ends it.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.GraphicsInterface

Namespace ZwSoft.ZwCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
    End Enum

    Public Structure ObjectId
        Friend Obj As DBObject

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property
    End Structure

    Public Class ObjectIdCollection
        Implements IEnumerable
        Private ReadOnly Ids As New List(Of ObjectId)

        Public ReadOnly Property Count As Integer
            Get
                Return Ids.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return Ids(index)
            End Get
        End Property

        Public Sub Add(id As ObjectId)
            Ids.Add(id)
        End Sub

        Friend Sub Remove(id As ObjectId)
            Ids.Remove(id)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Ids.ToArray().GetEnumerator()
        End Function
    End Class

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Integer
        Public ReadOnly Property Value As Object

        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = typeCode
            Me.Value = value
        End Sub
    End Structure

    Public MustInherit Class DBObject
        Implements IDisposable
        Friend Owner As DBObject

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId With {.Obj = Me}
            End Get
        End Property

        ''' <summary>
        ''' Empty, since objects here are live; in the host it switches an object opened for read to
        ''' write mode.
        ''' </summary>
        Public Sub UpgradeOpen()
        End Sub

        ''' <summary>Takes the object out of the table, block record or dictionary that holds it.</summary>
        Public Sub [Erase]()
            [Erase](True)
        End Sub

        ''' <summary>
        ''' Unlike the host, where an erased object stays in the database flagged as erased and
        ''' Erase(False) brings it back, here erasing takes it out of its owner for good and
        ''' Erase(False) does nothing.
        ''' </summary>
        Public Sub [Erase](erasing As Boolean)
            If erasing AndAlso Owner IsNot Nothing Then Owner.Remove(Me)
        End Sub

        Friend Overridable Sub Remove(child As DBObject)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Database
        Friend ReadOnly Blocks As New BlockTable
        Friend ReadOnly Layers As New LayerTable
        Friend ReadOnly Linetypes As New LinetypeTable
        Friend ReadOnly TextStyles As New TextStyleTable
        Friend ReadOnly DimStyles As New DimStyleTable
        Friend ImageDictionary As DBDictionary
        Friend Clayer As String = "0"
        Friend Dimtxsty As ObjectId

        Public ReadOnly Property TransactionManager As New TransactionManager
        ''' <summary>
        ''' Fixed to the world axes; in the host these follow the current UCS.
        ''' </summary>
        Public ReadOnly Property Ucsxdir As New Vector3d(1, 0, 0)
        Public ReadOnly Property Ucsydir As New Vector3d(0, 1, 0)
        Public Property Pdmode As Integer
        Public Property Textstyle As ObjectId
        Public Property Dimstyle As ObjectId

        ''' <summary>A new drawing, as the host's plain template makes it.</summary>
        Public Sub New()
            Blocks.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
            Blocks.Add(New BlockTableRecord With {.Name = BlockTableRecord.PaperSpace})
            Layers.Add(New LayerTableRecord With {.Name = "0"})
            For Each name In {"ByBlock", "ByLayer", "Continuous"}
                Linetypes.Add(New LinetypeTableRecord With {.Name = name})
            Next
            Textstyle = TextStyles.Add(New TextStyleTableRecord With {.Name = "Standard", .FileName = "txt", .Font = New FontDescriptor("", False, False, 0, 0)})
            Dimstyle = DimStyles.Add(New DimStyleTableRecord With {.Name = "ISO-25", .Dimtxsty = Textstyle})
            Dimtxsty = Textstyle
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return Blocks.ObjectId
            End Get
        End Property

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return Layers.ObjectId
            End Get
        End Property

        Public ReadOnly Property LinetypeTableId As ObjectId
            Get
                Return Linetypes.ObjectId
            End Get
        End Property

        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return TextStyles.ObjectId
            End Get
        End Property

        Public ReadOnly Property DimStyleTableId As ObjectId
            Get
                Return DimStyles.ObjectId
            End Get
        End Property

        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                Return ModelSpace.ObjectId
            End Get
        End Property

        Friend ReadOnly Property ModelSpace As BlockTableRecord
            Get
                Return Blocks.Find(BlockTableRecord.ModelSpace)
            End Get
        End Property

        ''' <summary>Copies the style's settings into the drawing's current dimension variables.</summary>
        Public Sub SetDimstyleData(style As DimStyleTableRecord)
            ' Only the dimension text style is copied here; the host copies every dimension
            ' variable of the style.
            Dimtxsty = style.Dimtxsty
        End Sub

        ''' <summary>
        ''' The file name is ignored and no file is read; the host takes the definition from the
        ''' named file.
        ''' </summary>
        Public Sub LoadLineTypeFile(linetypeName As String, fileName As String)
            Linetypes.Add(New LinetypeTableRecord With {.Name = linetypeName})
        End Sub

        ''' <summary>Leaves in ids only what nothing references. Only layers are ever purgeable here.</summary>
        Public Sub Purge(ids As ObjectIdCollection)
            For Each id As ObjectId In ids
                Dim layer = TryCast(id.Obj, LayerTableRecord)
                If layer Is Nothing OrElse LayerInUse(layer.Name) Then ids.Remove(id)
            Next
        End Sub

        Private Function LayerInUse(name As String) As Boolean
            If SameName(name, "0") OrElse SameName(name, Clayer) Then Return True
            Return Blocks.Records.Any(Function(block) DirectCast(block, BlockTableRecord).Entities.Any(Function(e) SameName(e.Layer, name)))
        End Function

        Friend Shared Function SameName(a As String, b As String) As Boolean
            Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable
        Private Committed As Boolean ' as in the host, a commit ends the transaction

        ''' <summary>
        ''' The mode and both flags are ignored, so writing to an object opened ForRead succeeds
        ''' here, where the host would refuse it.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False, Optional forceOnLockedLayers As Boolean = False) As DBObject
            If Committed Then Throw New Runtime.Exception("eNoActiveTransactions")
            If id.IsNull Then Throw New Runtime.Exception("eNullObjectId")
            Return id.Obj
        End Function

        ''' <summary>
        ''' Empty here; in the host this hands the new object to the transaction, which closes it at
        ''' commit.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        Public Sub Commit()
            If Committed Then Throw New Runtime.Exception("eNoActiveTransactions")
            Committed = True
        End Sub

        ''' <summary>
        ''' Empty, so nothing is rolled back: in the host, disposing a transaction that was not
        ''' committed aborts it and undoes its changes.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable
        Friend ReadOnly Records As New List(Of SymbolTableRecord)

        Public Function Has(name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim record = Find(name)
                If record Is Nothing Then Throw New Runtime.Exception("eKeyNotFound")
                Return record.ObjectId
            End Get
        End Property

        Public Function Add(record As SymbolTableRecord) As ObjectId
            If Has(record.Name) Then Throw New Runtime.Exception("eDuplicateRecordName")
            Records.Add(record)
            record.Owner = Me
            Return record.ObjectId
        End Function

        Friend Function Find(name As String) As SymbolTableRecord
            Return Records.Find(Function(r) Database.SameName(r.Name, name))
        End Function

        Friend Overrides Sub Remove(child As DBObject)
            Records.Remove(DirectCast(child, SymbolTableRecord))
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Records.Select(Function(r) r.ObjectId).ToArray().GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class LinetypeTable
        Inherits SymbolTable
    End Class

    Public Class TextStyleTable
        Inherits SymbolTable
    End Class

    Public Class DimStyleTable
        Inherits SymbolTable
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Public Const ModelSpace As String = "*Model_Space"
        Friend Const PaperSpace As String = "*Paper_Space"
        Friend ReadOnly Entities As New List(Of Entity)

        Public Property Origin As Point3d

        Public Function AppendEntity(entity As Entity) As ObjectId
            Entities.Add(entity)
            entity.Owner = Me
            Return entity.ObjectId
        End Function

        Friend Overrides Sub Remove(child As DBObject)
            Entities.Remove(DirectCast(child, Entity))
        End Sub

        ''' <summary>The BlockReferences to this record, in every block record of its drawing.</summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            ' Both arguments are ignored: only references placed directly in a block record are
            ' found, never those nested inside other blocks' references.
            Dim ids As New ObjectIdCollection
            For Each block As BlockTableRecord In DirectCast(Owner, BlockTable).Records
                For Each reference In block.Entities.OfType(Of BlockReference)()
                    If reference.BlockTableRecord.Obj Is Me Then ids.Add(reference.ObjectId)
                Next
            Next
            Return ids
        End Function
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Public Property IsOff As Boolean
        Public Property IsLocked As Boolean
    End Class

    Public Class LinetypeTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class TextStyleTableRecord
        Inherits SymbolTableRecord
        Public Property FileName As String
        Public Property Font As FontDescriptor
        Public Property TextSize As Double
    End Class

    Public Class DimStyleTableRecord
        Inherits SymbolTableRecord
        Public Property Dimtxsty As ObjectId
    End Class

    Public Class DBDictionary
        Inherits DBObject
        Private ReadOnly Entries As New Dictionary(Of String, DBObject)(StringComparer.OrdinalIgnoreCase)

        Public Function Contains(name As String) As Boolean
            Return Entries.ContainsKey(name)
        End Function

        Public Function GetAt(name As String) As ObjectId
            Return Entries(name).ObjectId
        End Function

        Public Function SetAt(name As String, value As DBObject) As ObjectId
            Entries(name) = value
            value.Owner = Me
            Return value.ObjectId
        End Function

        Friend Overrides Sub Remove(child As DBObject)
            Entries.Remove(Entries.First(Function(e) e.Value Is child).Key)
        End Sub
    End Class

    Public Class RasterImageDef
        Inherits DBObject
        Public Property SourceFileName As String

        Public Shared Function GetImageDictionary(db As Database) As ObjectId
            Return If(db.ImageDictionary Is Nothing, New ObjectId, db.ImageDictionary.ObjectId)
        End Function

        Public Shared Function CreateImageDictionary(db As Database) As ObjectId
            db.ImageDictionary = New DBDictionary
            Return db.ImageDictionary.ObjectId
        End Function

        ''' <summary>Loads the image file; like the host, fails when it is missing.</summary>
        Public Sub Load()
            If Not IO.File.Exists(SourceFileName) Then Throw New Runtime.Exception("eFileNotFound: " & SourceFileName)
        End Sub
    End Class

End Namespace
