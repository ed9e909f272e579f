Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry

Public Structure JwwBlock
    Public m_udtObjAttribute As JwwObjAttribute            'ブロック属性
    Public m_dBasePointX As Double                         'ブロック基準位置Ｘ座標
    Public m_dBasePointY As Double                         'ブロック基準位置Ｙ座標
    Public m_dScaleX As Double                             'Ｘ方向拡大率
    Public m_dScaleY As Double                             'Ｙ方向拡大率
    Public m_dRotation As Double                           'ブロック回転角
    ''' <summary>
    ''' A block number, not an array slot. Both insertion methods translate it through
    ''' m_iBlockReferenceIndex into m_udtBlockReference to find the target name. For example, number
    ''' 5 with index(5) = 2 targets m_udtBlockReference(2).m_strName.
    ''' </summary>
    Public m_iBlockReferenceNumber As Integer             'メン番号（簡易ブロック図形登録番号）

    'ブロックデータの読込み
    Public Sub ReadBlockData(ByRef iFileNumber As Integer)
        ' Reads the attribute record, then the base point, the two scales, the rotation and the
        ' block number, in the fixed order of the file layout. Reordering these reads would shift
        ' every later value in the stream.
        m_udtObjAttribute.ReadObjAttributeData(iFileNumber)
        FileGet(iFileNumber, m_dBasePointX)
        FileGet(iFileNumber, m_dBasePointY)
        FileGet(iFileNumber, m_dScaleX)
        FileGet(iFileNumber, m_dScaleY)
        FileGet(iFileNumber, m_dRotation)
        FileGet(iFileNumber, m_iBlockReferenceNumber)
    End Sub

    ''' <summary>
    ''' ブロック参照を現在の空間に挿入する
    ''' </summary>
    ''' <param name="udtJwwFileDrawData">ブロックデータを含むjwwドロー情報</param>
    Public Sub InsertZBlock(ByRef udtJwwFileDrawData As JwwFileDrawData)
        '簡易ブロック図形参照番号がブロック数を超えている時落とす
        If m_iBlockReferenceNumber >= udtJwwFileDrawData.m_iBlockReferenceIndex.Length Then
            ' Numbers past the end of the index array have no definition, so nothing is inserted
            ' and no transaction is started.
            Return
        End If

        'NOTE: ブロック名に*が含まれるとエラーが発生するため、_に置き換える
        Dim sName As String = udtJwwFileDrawData.m_udtBlockReference(udtJwwFileDrawData.m_iBlockReferenceIndex(m_iBlockReferenceNumber)).m_strName
        sName = sName.Replace("*", "_")

        ' 単位をチェック
        Dim dScaleX As Double
        Dim dScaleY As Double
        ' 単位がインチの場合
        If ZwSoft.ZwCAD.ApplicationServices.Application.GetSystemVariable("MEASUREMENT") = 0 Then
            dScaleX = m_dScaleX * (2.54 * 10)
            dScaleY = m_dScaleY * (2.54 * 10)
        Else
            dScaleX = m_dScaleX
            dScaleY = m_dScaleY
        End If

        ' 現在のデータベースを取得する
        Dim db As Database
        Dim doc As ZwSoft.ZwCAD.ApplicationServices.Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument()
        db = doc.Database()
        Using t As Transaction = db.TransactionManager.StartTransaction()
            ' ブロック テーブルの参照を開く
            Dim bt As BlockTable = t.GetObject(db.BlockTableId, OpenMode.ForWrite)
            ' If the name is not in the block table, the transaction is still committed but no
            ' reference is added.
            If bt.Has(sName) = True Then
                ' モデル空間の BlockTableRecord オブジェクトを開く
                Dim ms As BlockTableRecord = t.GetObject(db.CurrentSpaceId, OpenMode.ForWrite)

                Dim objectid As ObjectId = bt(sName)

                ' The reference is placed at the stored base point with Z fixed at 0, and the
                ' stored rotation is passed through unchanged.
                Dim br As BlockReference = New BlockReference(New Point3d(m_dBasePointX, m_dBasePointY, 0), objectid)
                br.Rotation = m_dRotation
                br.ScaleFactors = New Scale3d(dScaleX, dScaleY, 1.0#)
                ms.AppendEntity(br)
                ' The new entity is registered with the transaction after it is appended, so that
                ' the commit below includes it.
                t.AddNewlyCreatedDBObject(br, True)

            End If
            t.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' ブロック定義の中に参照先ブロックのブロック参照を作成する
    ''' </summary>
    ''' <param name="strName">ブロック名</param>
    ''' <param name="udtJwwData">呼び出し元のjwwデータ</param>
    Public Sub DefineBlockReference(ByVal strName As String, ByRef udtJwwData As JwwFileData, Optional ByVal iPenColor As Integer = -1)
        Dim zcDoc As ZwSoft.ZwCAD.ApplicationServices.Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument

        '簡易ブロック図形参照番号がブロック数を超えている時落とす
        If m_iBlockReferenceNumber >= udtJwwData.m_udtDrawData.m_iBlockReferenceIndex.Length Then
            Return
        End If

        ' The target name comes from the same number-to-slot lookup as in InsertZBlock, using the
        ' draw data held in udtJwwData.
        CreateSubBlockInBlock(strName, zcDoc, udtJwwData.m_udtHeader, udtJwwData.m_udtDrawData.m_udtBlockReference(udtJwwData.m_udtDrawData.m_iBlockReferenceIndex(m_iBlockReferenceNumber)).m_strName)
    End Sub

    ''' <summary>
    ''' ブロック内にブロックを作成する.
    ''' </summary>
    ''' <param name = "strBlockName">ブロック名.</param>
    ''' <param name = "zcDoc">CADドキュメント.</param>
    ''' <param name = "udtHeader">ヘッダー</param>
    ''' <param name = "strSubBlockName">2重化ブロック名. </param>
    Public Sub CreateSubBlockInBlock(ByVal strBlockName As String, ByRef zcDoc As ZwSoft.ZwCAD.ApplicationServices.Document, udtHeader As JwwFileHeader, ByVal strSubBlockName As String)
        ' 現在のデータベースへの参照を取得する
        Dim db As Database = zcDoc.Database()
        Dim ed As Editor = zcDoc.Editor()
        'NOTE: ブロック名に*が含まれるとエラーが発生するため、_に置き換える
        strBlockName = strBlockName.Replace("*", "_")
        strSubBlockName = strSubBlockName.Replace("*", "_")

        ' 新たなトランザクションを開始
        Using tr As Transaction = db.TransactionManager.StartTransaction
            ' ブロックテーブルを開く
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)

            ' Both definitions must already be in the block table; otherwise only a message is
            ' written and nothing is added.
            If bt.Has(strBlockName) And bt.Has(strSubBlockName) Then
                ' ブロック定義を開く
                Dim btr2 As BlockTableRecord = tr.GetObject(bt(strSubBlockName), OpenMode.ForWrite)
                ' The reference is built at the target's origin, and Position is then overwritten
                ' with the stored base point.
                Dim br As BlockReference = New BlockReference(btr2.Origin, btr2.ObjectId)
                br.Position = New Point3d(m_dBasePointX, m_dBasePointY, 0)

                ' Scale factors are applied as stored, without the MEASUREMENT conversion that
                ' InsertZBlock performs.
                br.ScaleFactors = New Scale3d(m_dScaleX, m_dScaleY, 1.0#)
                br.Rotation = m_dRotation
                Dim btr As BlockTableRecord = tr.GetObject(bt(strBlockName), OpenMode.ForWrite)

                btr.AppendEntity(br)
                tr.AddNewlyCreatedDBObject(br, True)

            Else
                ed.WriteMessage(ControlChars.Lf & "1つブロックが存在しません.")
            End If
            ' コミットの発行ステップ
            tr.Commit()
        End Using
    End Sub
End Structure
