Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry

'ドットデータ
Public Structure JwwDot
    Public m_udtObjAttribute As JwwObjAttribute                   '円・円弧属性
    Public m_dStartX As Double                      '始点Ｘ座標
    Public m_dStartY As Double                      '始点Ｙ座標
    Public m_iProvisionalPoint As Integer           '仮点か否か（0:実点 1:仮点）
    Public m_iCode As Integer                       'コード  ★通常時、int
    Public m_dRotationAngle As Double               '回転角
    Public m_dScalingFactor As Double               '拡大率

    'データの読込み
    Public Sub ReadDotData(ByRef iFileNumber As Integer)
        m_udtObjAttribute.ReadObjAttributeData(iFileNumber)
        FileGet(iFileNumber, m_dStartX)
        FileGet(iFileNumber, m_dStartY)
        FileGet(iFileNumber, m_iProvisionalPoint)
        ' The code, rotation angle and scale factor exist in the file only when the pen style is
        ' 100. For other styles they are not read and keep their previous values, which are 0 in a
        ' new instance.
        If (m_udtObjAttribute.m_bytePenStyle = 100) Then
            FileGet(iFileNumber, m_iCode)
            FileGet(iFileNumber, m_dRotationAngle)
            FileGet(iFileNumber, m_dScalingFactor)
        End If
    End Sub

    ''' <summary>
    ''' Fills a point entity shared by DefineBlockReference and Draw: position at Z 0, layer name,
    ''' color index and line weight, all taken from the attribute and the header.
    ''' </summary>
    Private Sub InsertDot(ByRef zcPoint As DBPoint, ByRef udtHeader As JwwFileHeader, Optional ByVal iPenColor As Integer = -1)

        With zcPoint  'レイヤ指定を考慮する必要がある
            .Position = New Point3d(m_dStartX, m_dStartY, 0)
            'レイヤが存在しない場合は生成する
            Dim strName As String
            strName = udtHeader.m_strLayName(m_udtObjAttribute.m_shtGLayer, m_udtObjAttribute.m_shtLayer).Replace(" ", "　")
            strName = m_udtObjAttribute.m_shtGLayer.ToString("X") & "-" & m_udtObjAttribute.m_shtLayer.ToString("X") & strName

            .Layer = strName

            .ColorIndex = m_udtObjAttribute.ColorIndex

            .LineWeight = m_udtObjAttribute.GetLineWeight()
        End With
    End Sub


    ''' <summary>
    ''' ブロックの定義作成
    ''' </summary>
    ''' <param name="strName">ブロック名称</param>
    ''' <param name="udtHeader">ヘッダー情報</param>
    ''' <param name="iPenColor">描画色</param>
    Public Sub DefineBlockReference(ByVal strName As String, ByRef udtHeader As JwwFileHeader, Optional ByVal iPenColor As Integer = -1)
        Dim zcDoc As ZwSoft.ZwCAD.ApplicationServices.Document = Application.DocumentManager.MdiActiveDocument
        Dim zcPoint As New DBPoint()
        ' The point's properties are set before Utility.CreateZcadObjectInBlock adds it to the
        ' block named strName.
        InsertDot(zcPoint, udtHeader, -1)

        Utility.CreateZcadObjectInBlock(strName, zcDoc, zcPoint)
        Dim db As Database = zcDoc.Database
        ' PDMODE is a database-wide setting, so each point overwrites it and the last processed
        ' point decides how all points display. Codes outside these lists leave it unchanged: code
        ' 3 sets 35, while code 12 changes nothing.
        Select Case m_iCode
            Case -3, 0
                db.Pdmode = 0
            Case -5, -6, 1, 2, 5, 6, 8, 9, 11
                db.Pdmode = 0
            Case 3, 4, 7, -2
                db.Pdmode = 35
            Case -1, -4, -7, 10
                db.Pdmode = 3
        End Select
    End Sub

    ''' <summary>
    ''' ドット描画
    ''' </summary>
    ''' <param name="udtHeader">jwwヘッダー.</param>
    ''' <param name="iPenColor">描画色(CLayerRecord.PenColor)</param>
    Public Sub Draw(ByRef udtHeader As JwwFileHeader, Optional ByVal iPenColor As Integer = -1)
        Dim zcDoc As ZwSoft.ZwCAD.ApplicationServices.Document = Application.DocumentManager.MdiActiveDocument
        Dim zcPoint As New DBPoint()
        InsertDot(zcPoint, udtHeader, -1)

        ' Uses the same code-to-PDMODE mapping as DefineBlockReference, but adds the point to the
        ' current drawing through Utility.CreateZcadObject.
        Utility.CreateZcadObject(zcDoc, zcPoint)
        Dim db As Database = zcDoc.Database
        Select Case m_iCode
            Case -3, 0
                db.Pdmode = 0
            Case -5, -6, 1, 2, 5, 6, 8, 9, 11
                db.Pdmode = 0
            Case 3, 4, 7, -2
                db.Pdmode = 35
            Case -1, -4, -7, 10
                db.Pdmode = 3
        End Select
    End Sub

End Structure
