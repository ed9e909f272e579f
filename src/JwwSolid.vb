' Reads one solid record from a binary file and turns it into a filled four-corner Solid entity,
' placed either in the active document or inside a named block. ReadSolidData must fill the fields
' first, because DefineBlockReference and Draw only build from them. Both methods skip the same
' pen styles without creating anything, and both share InsertSolid for layer and color.
Option Strict Off
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.ApplicationServices
Public Structure JwwSolid
    Public m_udtObjAttribute As JwwObjAttribute
    Public m_dStartX As Double
    Public m_dStartY As Double
    Public m_dEndX As Double
    Public m_dEndY As Double
    Public m_dblPoint2X As Double
    Public m_dblPoint2Y As Double
    Public m_dblPoint3X As Double
    Public m_dblPoint3Y As Double
    Public m_iColor As Integer
    ' ソリッドデータの読み込み
    Public Sub ReadSolidData(ByRef iFileNumber As Integer)
        '属性
        Call m_udtObjAttribute.ReadObjAttributeData(iFileNumber)
        ' 始点X
        FileGet(iFileNumber, m_dStartX)
        ' 始点Y
        FileGet(iFileNumber, m_dStartY)
        ' 終点X
        FileGet(iFileNumber, m_dEndX)
        ' 終点Y
        FileGet(iFileNumber, m_dEndY)

        ' 2 点目の x
        FileGet(iFileNumber, m_dblPoint2X)
        ' 2 点目の y
        FileGet(iFileNumber, m_dblPoint2Y)
        ' 3 点目の x
        FileGet(iFileNumber, m_dblPoint3X)
        ' 3 点目の y
        FileGet(iFileNumber, m_dblPoint3Y)
        ' ベタ色
        If m_udtObjAttribute.m_shtPenColor = 10 Then
            ' An extra Integer follows the points only when the pen color is 10. Otherwise nothing
            ' is read and m_iColor keeps its previous value, and later reads stay aligned with the
            ' file.
            FileGet(iFileNumber, m_iColor)
        End If
    End Sub
    ''' <summary>
    ''' Fills an entity the caller created. SetDatabaseDefaults runs first so that the layer and
    ''' color set afterwards replace the defaults.
    ''' </summary>
    Private Sub InsertSolid(ByRef zc2DSolidSqr As Solid, ByRef udtHeader As JwwFileHeader, Optional iPenColor As Integer = -1)
        zc2DSolidSqr.SetDatabaseDefaults()
        'レイヤー・色
        Dim strSqrLayer As String
        strSqrLayer = udtHeader.m_strLayName(m_udtObjAttribute.m_shtGLayer, m_udtObjAttribute.m_shtLayer).Replace(" "c, "　"c)
        strSqrLayer = m_udtObjAttribute.m_shtGLayer.ToString("X") & "-" & m_udtObjAttribute.m_shtLayer.ToString("X") & strSqrLayer
        zc2DSolidSqr.Layer = strSqrLayer
        zc2DSolidSqr.ColorIndex = m_udtObjAttribute.ColorIndex
    End Sub
    Public Sub DefineBlockReference(ByVal strName As String, ByRef udtHeader As JwwFileHeader, Optional iPenColor As Integer = -1)
        Dim zcDocument As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        ' Pen styles 101, 105, 106 and 111 produce no entity at all, and every other style is
        ' built.
        Select Case m_udtObjAttribute.m_bytePenStyle
            Case 101
                Return
            Case 105, 106
                Return
            Case 111
                Return
            Case Else
                ' Solid takes its third and fourth corners crosswise, so its outline runs 1-2-4-3.
                ' Passing point 3 before point 2 gives the outline start, end, point 2, point 3.
                Dim zcSolid As New Solid(New Point3d(Me.m_dStartX, Me.m_dStartY, 0.0#), New Point3d(Me.m_dEndX, Me.m_dEndY, 0.0#), New Point3d(Me.m_dblPoint3X, Me.m_dblPoint3Y, 0.0#), New Point3d(Me.m_dblPoint2X, Me.m_dblPoint2Y, 0.0#))
                Call InsertSolid(zcSolid, udtHeader)
                Utility.CreateZcadObjectInBlock(strName, zcDocument, zcSolid)
        End Select
    End Sub
    Public Sub Draw(ByRef udtHeader As JwwFileHeader, Optional iPenColor As Integer = -1)
        Dim zcDocument As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        ' Uses the same skip list as DefineBlockReference. The only difference is the target: the
        ' active document instead of the named block.
        Select Case m_udtObjAttribute.m_bytePenStyle
            Case 101
                Return
            Case 105, 106
                Return
            Case 111
                Return
            Case Else
                Dim zcSolid As New Solid(New Point3d(Me.m_dStartX, Me.m_dStartY, 0.0#), New Point3d(Me.m_dEndX, Me.m_dEndY, 0.0#), New Point3d(Me.m_dblPoint3X, Me.m_dblPoint3Y, 0.0#), New Point3d(Me.m_dblPoint2X, Me.m_dblPoint2Y, 0.0#))
                Call InsertSolid(zcSolid, udtHeader)
                Utility.CreateZcadObject(zcDocument, zcSolid)
        End Select
    End Sub
End Structure
