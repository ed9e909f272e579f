Option Explicit On

' Jw_cadの要素すべてを表します。
Friend Structure JWCAD_DATA
    ' データ種別
    Dim m_iDataType As Integer
End Structure

''' <summary>
''' Each element structure starts with the same eight fields, from data type to layer group, and
''' JWCAD_DATA keeps only the data type. Dim inside a Structure declares a public field, so the Dim
''' and Public members here have the same access. Long is a 64-bit integer, so m_lGroup takes eight
''' bytes.
''' </summary>
Friend Structure JWCAD_LINE
    Implements ICloneable

    ' データ種別
    Dim m_iDataType As Integer
    ' グループ番号
    Dim m_lGroup As Long
    ' 状態
    Dim m_iStatus As Integer
    ' ペン色  0:無効 1-9
    Dim m_iPenColor As Integer
    ' ペン番号 0:無効 1-16
    Dim m_iPenStyle As Integer
    ' ペン幅   0:標準(post_script)
    Dim m_iPenWidth As Integer
    ' レイヤ 0-15
    Dim m_iLayer As Integer
    ' レイヤグループ
    Dim m_iLayerGroup As Integer
    ' 角度 <obsolute?>
    Dim m_dAngle As Double
    ' 始点座標
    Public m_dStartX As Double
    Public m_dStartY As Double

    ' 終点座標
    Public m_dEndX As Double
    Public m_dEndY As Double

    ''' <summary>
    ''' Clone returns a boxed copy of the structure, so callers must cast the Object back with
    ''' DirectCast. Plain assignment of the structure already copies it field by field.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

End Structure

Friend Structure JWCAD_CIRCLE
    Implements ICloneable

    ' データ種別
    Dim m_iDataType As Integer
    ' グループ番号
    Dim m_lGroup As Long
    ' 状態
    Dim m_iStatus As Integer
    ' ペン色  0:無効 1-9
    Dim m_iPenColor As Integer
    ' ペン番号 0:無効 1-16
    Dim m_iPenStyle As Integer
    ' ペン幅
    Dim m_iPenWidth As Integer
    ' レイヤ 0-15
    Dim m_iLayer As Integer
    ' レイヤグループ
    Dim m_iLayerGroup As Integer
    ' 中心
    Dim m_dCenterX As Double
    Dim m_dCenterY As Double
    ' 半径
    Dim m_dRadius As Double
    ' 始角, 終角
    Dim m_dStartAngle As Double
    Dim m_dArcAngle As Double
    ' 円の傾き = tan
    Dim m_dTanAngle As Double
    ' 長円のときにつぶす角度
    Dim m_dFlatness As Double
    ' 塗りつぶし 0=透明 1=ネズミ
    Dim m_iFillType As Integer
    ' ネズミ指定時の色
    Dim m_iFillColor As Integer

    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

End Structure

Friend Structure JWCAD_TEXT
    Implements ICloneable

    ' データ種別
    Dim m_iDataType As Integer
    ' グループ番号
    Dim m_lGroup As Long
    ' 状態
    Dim m_iStatus As Integer
    ' ペン色  0:無効 1-9
    Dim m_iPenColor As Integer
    ' ペン番号 0:無効 1-16
    Dim m_iPenStyle As Integer
    ' ペン幅
    Dim m_iPenWidth As Integer
    ' レイヤ 0-15
    Dim m_iLayer As Integer
    ' レイヤグループ
    Dim m_iLayerGroup As Integer
    ' 開始位置
    Dim m_dStartX As Double
    Dim m_dStartY As Double
    ' 終了位置間隔（横、縦）
    Dim m_dEndX As Double
    Dim m_dEndY As Double
    ' 傾き
    Dim m_dTanAngle As Double
    ' 文字高さより表示文字間隔
    Dim m_dSpaceRatio As Double
    ' 文字高さ
    Dim m_dSize As Double
    ''' <summary>
    ''' m_dSize, m_dSizeX and m_dSizeY are separate fields, and nothing here derives one from the
    ''' others, so code that fills one must set the rest itself.
    ''' </summary>
    Dim m_dSizeX As Double
    Dim m_dSizeY As Double
    ' 書体設定
    Dim m_lFontName As Long
    Dim m_iFontIndex As Integer
    Dim m_iTextGen As Integer
    ' 文字列
    Dim m_strString As String


    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

End Structure

Friend Structure JWCAD_SOLID
    Implements ICloneable

    ' データ種別
    Dim m_iDataType As Integer
    ' グループ番号
    Dim m_lGroup As Long
    ' 状態
    Dim m_iStatus As Integer
    ' ペン色  0:無効 1-9
    Dim m_iPenColor As Integer
    ' ペン番号 0:無効 1-16
    Dim m_iPenStyle As Integer
    ' ペン幅
    Dim m_iPenWidth As Integer
    ' レイヤ 0-15
    Dim m_iLayer As Integer
    ' レイヤグループ
    Dim m_iLayerGroup As Integer
    ' 開始位置
    Dim m_dStartX As Double
    Dim m_dStartY As Double
    ' 終了位置間隔（横、縦）
    Dim m_dEndX As Double
    Dim m_dEndY As Double
    ' 傾き
    Dim m_dTanAngle As Double

    ' 頂点数(3,4)
    Dim m_iVertex As Integer

    ' 始点座標
    Dim m_dPoint1X As Double
    Dim m_dPoint1Y As Double
    ' 終点座標
    Dim m_dPoint2X As Double
    Dim m_dPoint2Y As Double
    ' 三角目座標
    Dim m_dPoint3X As Double
    Dim m_dPoint3Y As Double
    ' 四角目座標
    Dim m_dPoint4X As Double
    ''' <summary>
    ''' The fourth point fields exist even when m_iVertex is 3, and then hold whatever was last
    ''' stored there, which is zero by default.
    ''' </summary>
    Dim m_dPoint4Y As Double

    ' 塗りつぶしタイプ
    Dim m_iFillType As Integer
    ' 塗りつぶし色
    Dim m_iFillColor As Integer


    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

End Structure

Friend Structure JWCAD_BLOCK
    Implements ICloneable

    ' データ種別
    Dim m_iDataType As Integer
    ' グループ番号
    Dim m_lGroup As Long
    ' 状態
    Dim m_iStatus As Integer
    ' ペン色  0:無効 1-9
    Dim m_iPenColor As Integer
    ' ペン番号 0:無効 1-16
    Dim m_iPenStyle As Integer
    ' ペン幅
    Dim m_iPenWidth As Integer
    ' レイヤ 0-15
    Dim m_iLayer As Integer
    ' レイヤグループ
    Dim m_iLayerGroup As Integer

    ' 挿入位置
    Dim m_dInsertionPointX As Double
    Dim m_dInsertionPointY As Double
    ' 拡大率（Ｘ方向、Ｙ方向）
    Dim m_dScaleX As Double
    Dim m_dScaleY As Double
    ' 回転角度
    Dim m_dAngle As Double
    ' ブロック定義番号
    Dim m_lBlockDefNo As Long


    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

End Structure

Friend Structure JWCAD_POINT
    Implements ICloneable

    ' データ種別
    Dim m_iDataType As Integer
    ' グループ番号
    Dim m_lGroup As Long
    ' 状態
    Dim m_iStatus As Integer
    ' ペン色  0:無効 1-9
    Dim m_iPenColor As Integer
    ' ペン番号 0:無効 1-16
    Dim m_iPenStyle As Integer
    ' ペン幅
    Dim m_iPenWidth As Integer
    ' レイヤ 0-15
    Dim m_iLayer As Integer
    ' レイヤグループ
    Dim m_iLayerGroup As Integer

    ' 位置座標
    Dim m_dPositionX As Double
    Dim m_dPositionY As Double
    ' 大きさ
    Dim m_dSize As Double
    ' 回転角度
    Dim m_dAngle As Double
    ' コード
    Dim m_iCode As Integer
    ' 記号表示([1]する  [0]しない)
    Dim m_iDispSymbol As Integer
    ' 文字間隔
    Dim m_iCharLength As Integer

    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
End Structure

Friend Structure JWCAD_DIMENSION
    Implements ICloneable

    ' データ種別
    Dim m_iDataType As Integer
    ' グループ番号
    Dim m_lGroup As Long
    ' 状態
    Dim m_iStatus As Integer
    ' ペン色  0:無効 1-9
    Dim m_iPenColor As Integer
    ' ペン番号 0:無効 1-16
    Dim m_iPenStyle As Integer
    ' ペン幅
    Dim m_iPenWidth As Integer
    ' レイヤ 0-15
    Dim m_iLayer As Integer
    ' レイヤグループ
    Dim m_iLayerGroup As Integer

    ' 寸法線
    ' 位置
    Dim m_dLineStartX As Double     ' 始点座標
    Dim m_dLineStartY As Double
    Dim m_dLineEndX As Double       ' 終点座標
    Dim m_dLineEndY As Double
    Dim m_iStartType As Integer     ' 両矢印タイプ (0=なし 1=○ 2=● 3=矢印 4=塗り矢印)
    Dim m_iEndType As Integer       ' 両矢印タイプ (0=なし 1=○ 2=● 3=矢印 4=塗り矢印)
    ' 寸法値
    Dim m_dSunpouGen As Double      ' 寸法値の元
    Dim m_dSunpouchi As Double      ' 書き込まれる寸法値
    ' 寸法補助線
    Dim m_dFukuPoint1X As Double   ' 寸法補助線 起点Ｘ
    Dim m_dFukuPoint1Y As Double   ' 寸法補助線 起点Ｙ
    Dim m_dFukuPoint2X As Double   ' 寸法補助線 終点Ｘ
    Dim m_dFukuPoint2Y As Double   ' 寸法補助線 終点Ｙ
    ' 補助寸法線の起点と前のオフセット値
    Dim m_iFukuStartType As Integer ' 補助寸法線 起点側タイプ
    Dim m_iFukuStartNote1 As Integer ' 補助寸法線 起点側メモ1
    Dim m_iFukuStartNote2 As Integer ' 補助寸法線 起点側メモ2
    Dim m_dStartNote1 As Double ' 起点側補助メモリ1
    Dim m_dStartNote2 As Double ' 起点側補助メモリ2
    Dim m_dSunpouOffset As Double    ' 寸法補助線の起点から始まる補助寸法線のオフセット
    Dim m_iFukuEndType As Integer    ' 推奨しない
    Dim m_iFukuEndNote1 As Integer ' 補助寸法線 終点側メモ1
    Dim m_iFukuEndNote2 As Integer ' 補助寸法線 終点側メモ2
    Dim m_dEndNote1 As Double ' 終点側補助メモリ1
    Dim m_dEndNote2 As Double ' 終点側補助メモリ2

    ' 寸法数値
    Dim m_dTextX As Double          ' 寸法文字列座標
    Dim m_dTextY As Double
    Dim m_dSize As Double          ' 寸法文字列の大きさ
    Dim m_dSizeX As Double          ' 文字列の大きさ(横)
    Dim m_dSizeY As Double          ' 文字列の大きさ(縦)
    Dim m_dAngle As Double          ' 寸法文字列の回転角度
    Dim m_dSpaceRatio As Double     ' 寸法文字列の間隔
    Dim m_lTextFontIndex As Long     ' 設定書体インデックス
    Dim m_iTextGen1 As Integer       ' 文字列生成方法(0-2)
    Dim m_iTextGen2 As Integer       ' 文字列生成方法(0-4)
    Dim m_strText As String         ' 寸法文字列
    Dim m_dTextLineX As Double      ' 寸法文字列接線座標
    Dim m_dTextLineY As Double
    Dim m_iSenbun As Integer         ' 接線の有無(1=あり 0=なし)

    ' 引出線
    Dim m_iHikidashiNum As Integer          ' 引き出し線数
    ''' <summary>
    ''' Both arrays are Nothing until they are sized. Nothing here keeps m_iHikidashiNum and
    ''' m_iHikidashiTextNum in step with the array lengths.
    ''' </summary>
    Dim m_lHikidashiPoint() As Long      ' 折れ点数
    Dim m_iHikidashiTextNum As Integer    ' 引き出し線文字数(120byte程度まで)
    Dim m_strHikidashiText() As String   ' 文字列 

    ''' <summary>
    ''' The copy shares both arrays with the original, so changing an element through one also
    ''' changes it in the other. ReDim an array in the copy to separate the two.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
End Structure

''' <summary>
''' Holds only the common fields and carries no geometry.
''' </summary>
Friend Structure JWCAD_UNKNOWN
    Implements ICloneable

    ' データ種別
    Dim m_iDataType As Integer
    ' グループ番号
    Dim m_lGroup As Long
    ' 状態
    Dim m_iStatus As Integer
    ' ペン色  0:無効 1-9
    Dim m_iPenColor As Integer
    ' ペン番号 0:無効 1-16
    Dim m_iPenStyle As Integer
    ' ペン幅
    Dim m_iPenWidth As Integer
    ' レイヤ 0-15
    Dim m_iLayer As Integer
    ' レイヤグループ
    Dim m_iLayerGroup As Integer

    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
End Structure
