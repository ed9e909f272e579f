''' <summary>
''' Holds one block definition from the file: attribute, block number, forward-reference flag, name
''' and the object list forming its content. ReadBlockReference consumes these in file order and
''' then reads the nested list with the file version, so each element is given a fresh list first,
''' by initialize or by the reader. After all definitions are read, CreateNullBlockReference
''' registers an empty named block in the active document. Only afterwards does DefineBlockReference
''' hand m_strName and the whole file data to the list to fill that block.
''' </summary>
Public Structure JwwBlockReference
    Public m_udtObjAttribute As JwwObjAttribute           'ブロック参照属性
    Public m_iNumber As Integer                            '番号（ブロック定義集合内での通し番号）
    Public m_iReffered As Integer                          '前方参照フラグ（前方で参照されているかを示す値）
    Public m_iTime As Integer                              '定義された時間（システムインターバルタイマーの値）
    Public m_strName As String                            'ブロック名称
    Public m_udtGraphicObjList As JwwGraphicObjList        'CADデータリスト

    ' NOTE: プロパティの初期化を行うためのinitializeメソッド追加.
    Public Sub initialize()
        ' CADデータリストオブジェクトの初期化を行う.
        Me.m_udtGraphicObjList = New JwwGraphicObjList(0)
    End Sub

    'ブロック参照データの読込み
    Public Sub ReadBlockReference(ByRef iFileNumber As Integer, ByVal iVerNo As Integer)
        m_udtObjAttribute.ReadObjAttributeData(iFileNumber)
        FileGet(iFileNumber, m_iNumber)
        FileGet(iFileNumber, m_iReffered)
        FileGet(iFileNumber, m_iTime)
        m_strName = GetText(iFileNumber, 0)
        Call m_udtGraphicObjList.ReadDataList(iFileNumber, iVerNo)
    End Sub

    Public Sub CreateNullBlockReference()
        Dim zcDoc As ZwSoft.ZwCAD.ApplicationServices.Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Utility.CreateNullBlockReference(m_strName, zcDoc)
    End Sub

    ''' <summary>
    ''' mudtJwwFileDataのブロック定義情報を利用して
    ''' ブロック参照定義を構築する
    ''' </summary>
    ''' <param name="udtJwwData">ブロック参照情報であるCADデータリスト要素の属性を含むデータオブジェクト</param>
    ''' <param name="iPenColor">描画色(CLayerRecord.PenColor)</param>
    Public Sub DefineBlockReference(ByRef udtJwwData As JwwFileData, Optional ByVal iPenColor As Integer = -1)
        ' CADデータリストでブロック定義を作成する.
        m_udtGraphicObjList.DefineBlockReference(m_strName, udtJwwData, -1)
    End Sub

End Structure
