' Holds one line segment read from a JWW file and turns it into a ZWCAD Line, either in the
' drawing or inside a named block. ReadLineData must run first, because InsertLine builds
' geometry, layer, color, linetype and weight from the fields it fills and from the header passed
' in; Draw and DefineBlockReference differ only in where the finished entity is added.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry

Public Structure JwwLine
    Dim m_udtObjAttribute As JwwObjAttribute
    Dim m_dStartX As Double
    Dim m_dStartY As Double
    Dim m_dEndX As Double
    Dim m_dEndY As Double


    ''' <summary>
    ''' Reads the attribute record first and then the four coordinates, matching the order in the
    ''' file; any other order would misread the rest of the file.
    ''' </summary>
    Public Sub ReadLineData(ByRef iFileNumber As Integer)
        m_udtObjAttribute.ReadObjAttributeData(iFileNumber)
        FileGet(iFileNumber, m_dStartX)
        FileGet(iFileNumber, m_dStartY)
        FileGet(iFileNumber, m_dEndX)
        FileGet(iFileNumber, m_dEndY)

    End Sub

    Private Sub InsertLine(ByRef zcLine As Line, ByRef udtHeader As JwwFileHeader, Optional ByVal iPenColor As Integer = -1)

        '線
        zcLine.StartPoint = New Point3d(m_dStartX, m_dStartY, 0)
        zcLine.EndPoint = New Point3d(m_dEndX, m_dEndY, 0)

        '属性
        Dim strGLayerLayerName As String

        strGLayerLayerName = udtHeader.m_strLayName(m_udtObjAttribute.m_shtGLayer, m_udtObjAttribute.m_shtLayer)

        'DxfGroup -> Layer
        strGLayerLayerName = strGLayerLayerName.Replace(" ", "　")    '半角スペースを全角スペースに置換

        strGLayerLayerName = m_udtObjAttribute.m_shtGLayer.ToString("X") & "-" & m_udtObjAttribute.m_shtLayer.ToString("X") & strGLayerLayerName

        zcLine.Layer = strGLayerLayerName

        'DxfGroup(INT) -> PenColor
        zcLine.ColorIndex = m_udtObjAttribute.ColorIndex()

        '線種
        Utility.LoadLineType()

        'DxfGroup(INT) -> PenStyle
        zcLine.Linetype = m_udtObjAttribute.GetLineStyle()

        ' An explicit pen color overrides the attribute color; -1 keeps it.
        If iPenColor <> -1 Then
            zcLine.ColorIndex = iPenColor
        End If

        zcLine.LineWeight = m_udtObjAttribute.GetLineWeight()
        zcLine.LinetypeScale = 1

    End Sub

    Public Sub DefineBlockReference(ByVal strName As String, ByRef udtHeader As JwwFileHeader, Optional ByVal iPenColor As Integer = -1)

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument

        '線を描画

        Dim zcLine As Line = New Line()
        InsertLine(zcLine, udtHeader, iPenColor)

        Utility.CreateZcadObjectInBlock(strName, doc, zcLine)

    End Sub

    Public Sub Draw(ByRef udtHeader As JwwFileHeader, Optional ByVal iPenColor As Integer = -1)

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument

        '線を描画

        Dim zcLine As Line = New Line()
        InsertLine(zcLine, udtHeader, iPenColor)

        Utility.CreateZcadObject(doc, zcLine)

    End Sub

End Structure
