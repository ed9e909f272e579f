' Stand-in for ZWCAD's drawing entities in ZwSoft.ZwCAD.DatabaseServices (not ZWCAD itself):
' each holds its properties and describes itself for the host's drawing listing.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.Geometry

Namespace ZwSoft.ZwCAD.DatabaseServices

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property Layer As String = "0"
        Public Property ColorIndex As Integer = 256
        Public Property Linetype As String = "ByLayer"
        Public Property LineWeight As Integer = -1
        Public Property LinetypeScale As Double = 1

        Friend MustOverride ReadOnly Property DxfName As String
        Friend MustOverride ReadOnly Property Geometry As String

        ''' <summary>The drawing's current layer, colour ByLayer, linetype ByLayer, lineweight ByLayer, scale 1.</summary>
        Public Overridable Sub SetDatabaseDefaults()
            Layer = Application.DocumentManager.MdiActiveDocument.Database.Clayer
            ColorIndex = 256
            Linetype = "ByLayer"
            LineWeight = -1
            LinetypeScale = 1
        End Sub

        Public Overrides Function ToString() As String
            Return DxfName & " layer=" & Layer & " color=" & ColorIndex & " linetype=" & Linetype & " lineweight=" & LineWeight & " " & Geometry
        End Function

        Friend Shared Function Num(value As Double) As String
            Return Point3d.Num(value)
        End Function
    End Class

    Public Class Line
        Inherits Entity
        Public Property StartPoint As Point3d
        Public Property EndPoint As Point3d
        Friend Overrides ReadOnly Property DxfName As String = "LINE"

        Friend Overrides ReadOnly Property Geometry As String
            Get
                Return "from " & StartPoint.ToString() & " to " & EndPoint.ToString()
            End Get
        End Property
    End Class

    Public Class Circle
        Inherits Entity
        Public Property Center As Point3d
        Public Property Radius As Double
        Friend Overrides ReadOnly Property DxfName As String = "CIRCLE"

        Friend Overrides ReadOnly Property Geometry As String
            Get
                Return "center " & Center.ToString() & " radius " & Num(Radius)
            End Get
        End Property
    End Class

    Public Class Arc
        Inherits Circle
        Public Property StartAngle As Double
        Public Property EndAngle As Double
        Friend Overrides ReadOnly Property DxfName As String = "ARC"

        Friend Overrides ReadOnly Property Geometry As String
            Get
                Return MyBase.Geometry & " angles " & Num(StartAngle) & " to " & Num(EndAngle)
            End Get
        End Property
    End Class

    Public Class Ellipse
        Inherits Entity
        Private MajorAxis As Vector3d
        Private ReadOnly RadiusRatio, StartParam, EndParam As Double
        Public Property Center As Point3d
        Friend Overrides ReadOnly Property DxfName As String = "ELLIPSE"

        ''' <summary>
        ''' unitNormal is ignored and not kept; start and end are stored as parameters unchanged,
        ''' while the host takes them as angles, which differ from parameters when the ratio is
        ''' below 1.
        ''' </summary>
        Public Sub New(center As Point3d, unitNormal As Vector3d, majorAxis As Vector3d, radiusRatio As Double, startAngle As Double, endAngle As Double)
            Me.Center = center
            Me.MajorAxis = majorAxis
            Me.RadiusRatio = radiusRatio
            StartParam = startAngle
            EndParam = endAngle
        End Sub

        ''' <summary>
        ''' Here only the center and major axis move; the host's TransformBy also turns the normal
        ''' and is on every entity, not just Ellipse.
        ''' </summary>
        Public Sub TransformBy(transform As Matrix3d)
            Center = transform.Apply(Center)
            MajorAxis = transform.Apply(MajorAxis)
        End Sub

        Friend Overrides ReadOnly Property Geometry As String
            Get
                Return "center " & Center.ToString() & " major axis " & MajorAxis.ToString() & " ratio " & Num(RadiusRatio) & " params " & Num(StartParam) & " to " & Num(EndParam)
            End Get
        End Property
    End Class

    Public Class DBPoint
        Inherits Entity
        Public Property Position As Point3d
        Friend Overrides ReadOnly Property DxfName As String = "POINT"

        Friend Overrides ReadOnly Property Geometry As String
            Get
                Return "at " & Position.ToString()
            End Get
        End Property
    End Class

    Public Class Solid
        Inherits Entity
        Private ReadOnly Points As Point3d()
        Friend Overrides ReadOnly Property DxfName As String = "SOLID"

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d, pointer3 As Point3d, pointer4 As Point3d)
            Points = {pointer1, pointer2, pointer3, pointer4}
        End Sub

        Friend Overrides ReadOnly Property Geometry As String
            Get
                Return "corners " & String.Join(" ", Points)
            End Get
        End Property
    End Class

    Public Class DBText
        Inherits Entity
        Public Property Position As Point3d
        Public Property AlignmentPoint As Point3d
        Public Property Height As Double
        Public Property TextString As String
        Public Property Rotation As Double
        Public Property HorizontalMode As TextHorizontalMode
        Public Property TextStyle As ObjectId
        Friend Overrides ReadOnly Property DxfName As String = "TEXT"

        ''' <summary>As for every entity, and the drawing's current text style.</summary>
        Public Overrides Sub SetDatabaseDefaults()
            MyBase.SetDatabaseDefaults()
            TextStyle = Application.DocumentManager.MdiActiveDocument.Database.Textstyle
        End Sub

        Friend Overrides ReadOnly Property Geometry As String
            Get
                Return "text """ & TextString & """ at " & Position.ToString() & " align " & HorizontalMode.ToString() & " " & AlignmentPoint.ToString() &
                    " height " & Num(Height) & " rotation " & Num(Rotation) & " style " & DirectCast(TextStyle.Obj, TextStyleTableRecord).Name
            End Get
        End Property
    End Class

    Public Class BlockReference
        Inherits Entity
        Friend ReadOnly BlockTableRecord As ObjectId
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Friend Overrides ReadOnly Property DxfName As String = "INSERT"

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
        End Sub

        ''' <summary>
        ''' Empty; in the host this marks the reference's graphics for redraw.
        ''' </summary>
        Public Sub RecordGraphicsModified(setModified As Boolean)
        End Sub

        Friend Overrides ReadOnly Property Geometry As String
            Get
                Return "block " & DirectCast(BlockTableRecord.Obj, BlockTableRecord).Name & " at " & Position.ToString() & " rotation " & Num(Rotation) & " scale " & ScaleFactors.ToString()
            End Get
        End Property
    End Class

    Public Class RasterImage
        Inherits Entity
        Public Property ImageDefId As ObjectId
        Public Property Orientation As CoordinateSystem3d
        Public Property ImageTransparency As Boolean
        Public Property Rotation As Double
        Friend Overrides ReadOnly Property DxfName As String = "IMAGE"

        Friend Overrides ReadOnly Property Geometry As String
            Get
                Return "file " & DirectCast(ImageDefId.Obj, RasterImageDef).SourceFileName & " at " & Orientation.Origin.ToString() &
                    " u " & Orientation.Xaxis.ToString() & " v " & Orientation.Yaxis.ToString() & " rotation " & Num(Rotation)
            End Get
        End Property
    End Class

End Namespace
