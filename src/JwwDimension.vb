'NOTE: 寸法の場合
Public Structure JwwDimension
    Public m_udtObjAttribute As JwwObjAttribute           '寸法属性
    Public m_udtLine As JwwLine                                 'CLine       寸法線分
    Public m_udtText As JwwText                                'CText       寸法文字
    ''' <summary>
    ''' A nonzero value is the only switch that makes both output methods emit the extension lines
    ''' and the four points. It is read only for version 420 and later.
    ''' </summary>
    Public m_shtSxfMode As Short                              '交線フラグ（0:なし 0以外:あり）
    Public m_udtExtensionLine1 As JwwLine                    'CLine       寸法補助線1
    Public m_udtExtensionLine2 As JwwLine                     'CLine       寸法補助線2
    Public m_udtDot1 As JwwDot                                 'CDot        寸法値起点算出用点1
    Public m_udtDot2 As JwwDot                                 'CDot        寸法値起点算出用点2
    Public m_udtRefPoint1 As JwwDot                           'CDot        指示線起点（交線時）
    Public m_udtRefPoint2 As JwwDot                           'CDot        指示線終点（交線時）

    'データの読込み
    Public Sub ReadMeasureData(ByRef iFileNumber As Integer, ByRef iVerNo As Integer)
        '属性データの読込み
        m_udtObjAttribute.ReadObjAttributeData(iFileNumber)
        '寸法線分データの読み込み(必ず存在する)
        m_udtLine.ReadLineData(iFileNumber)
        '寸法文字データの読込み(必ず存在)
        m_udtText.ReadTextData(iFileNumber)
        '交線データの読み込み
        If iVerNo >= 420 Then
            ' From version 420 on, the mode flag, two extension lines and four points follow the
            ' text. Older files stop after the text and leave these fields untouched, so in a new
            ' instance m_shtSxfMode stays 0 and they are never output.
            FileGet(iFileNumber, m_shtSxfMode)
            m_udtExtensionLine1.ReadLineData(iFileNumber)
            m_udtExtensionLine2.ReadLineData(iFileNumber)
            m_udtDot1.ReadDotData(iFileNumber)
            m_udtDot2.ReadDotData(iFileNumber)
            m_udtRefPoint1.ReadDotData(iFileNumber)
            m_udtRefPoint2.ReadDotData(iFileNumber)
        End If
    End Sub

    ''' <summary>
    ''' ブロックの定義作成
    ''' </summary>
    ''' <param name="strName">ブロック名称</param>
    ''' <param name="udtHeader">ヘッダー情報</param>
    ''' <param name="iPenColor">描画色</param>
    Public Sub DefineBlockReference(ByVal strName As String, ByRef udtHeader As JwwFileHeader, Optional ByVal iPenColor As Integer = -1)
        ' Bit 32 of the attribute flag suppresses only the dimension text. For example, a flag of
        ' 33 gives 33 And 32 = 32, so the text is skipped while the line is still added.
        If (m_udtObjAttribute.m_shtFlg And 32) = 0 Then   '非表示でない時
            Call m_udtText.DefineBlockReference(strName, udtHeader, iPenColor)    '寸法文字
        End If
        Call m_udtLine.DefineBlockReference(strName, udtHeader, iPenColor)            '寸法線分
        ' A Short used as a condition is true for any nonzero value, so every nonzero mode adds
        ' the same six extra elements.
        If (m_shtSxfMode) Then            '交線有り
            Call m_udtExtensionLine1.DefineBlockReference(strName, udtHeader, iPenColor) '寸法補助線1
            Call m_udtExtensionLine2.DefineBlockReference(strName, udtHeader, iPenColor) '寸法補助線2
            Call m_udtDot1.DefineBlockReference(strName, udtHeader, iPenColor)           '寸法値起点算出用点1
            Call m_udtDot2.DefineBlockReference(strName, udtHeader, iPenColor)           '寸法値起点算出用点2
            Call m_udtRefPoint1.DefineBlockReference(strName, udtHeader, iPenColor)      '指示線起点
            Call m_udtRefPoint2.DefineBlockReference(strName, udtHeader, iPenColor)      '指示線終点
        End If
    End Sub

    ''' <summary>
    ''' 計測情報の描画を行う.
    ''' </summary>
    ''' <param name="udtHeader">jwwヘッダー.</param>
    ''' <param name="iPenColor">描画色(CLayerRecord.PenColor)</param>
    ''' <remarks>未完成</remarks>
    Public Sub DrawMeasure(ByRef udtHeader As JwwFileHeader, Optional ByVal iPenColor As Integer = -1)

        ' Applies the same rules as DefineBlockReference, but draws the parts into the current
        ' drawing instead of a named block. The text, when shown, goes first, then the line, then
        ' the optional parts.
        If (m_udtObjAttribute.m_shtFlg And 32) Then   '非表示
            '寸法文字は描画しない
        Else
            Call m_udtText.DrawHText(udtHeader, iPenColor)    '寸法文字
        End If
        Call m_udtLine.Draw(udtHeader, iPenColor)            '寸法線分
        If (m_shtSxfMode) Then            '交線有り
            Call m_udtExtensionLine1.Draw(udtHeader, iPenColor) '寸法補助線1
            Call m_udtExtensionLine2.Draw(udtHeader, iPenColor) '寸法補助線2
            Call m_udtDot1.Draw(udtHeader, iPenColor)           '寸法値起点算出用点1
            Call m_udtDot2.Draw(udtHeader, iPenColor)           '寸法値起点算出用点2
            Call m_udtRefPoint1.Draw(udtHeader, iPenColor)      '指示線起点
            Call m_udtRefPoint2.Draw(udtHeader, iPenColor)      '指示線終点
        End If
    End Sub
End Structure
