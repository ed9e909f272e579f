Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry

'描画データ
Public Class JwwFileDrawData
    Public m_udtGraphicObjList As JwwGraphicObjList                                   'グラフィックオブジェクトリスト(CADデータリスト)

    ''' <summary>
    ''' Slot 0 is never filled by the reader; definitions occupy slots 1 up to the block count.
    ''' </summary>
    Public m_udtBlockReference() As JwwBlockReference                             'ブロック定義集合　★配列
    ''' <summary>
    ''' Maps a block's own number (m_iNumber) to its slot in m_udtBlockReference. Numbers never seen
    ''' keep 0.
    ''' </summary>
    Public m_iBlockReferenceIndex() As Integer                                     'シンボル番号→ブロック定義集合配列下付き添字　★配列
    Public m_udtImageData() As JwwImageData                                       '画像データ　★配列

    Public Sub New()
        Me.m_udtGraphicObjList = New JwwGraphicObjList(0)
        ReDim Me.m_udtBlockReference(0)
        Me.m_udtBlockReference(0).initialize()
        ReDim Me.m_udtBlockReference(0)
        ReDim Me.m_iBlockReferenceIndex(0)
        ReDim Me.m_udtImageData(0)
    End Sub

    ''' <summary>
    ''' Shrinks every array back to a single element and resets the object list, dropping data from
    ''' a previous read.
    ''' </summary>
    Public Sub Initialize()
        Me.m_udtGraphicObjList.Initialize(0)
        ReDim Me.m_udtBlockReference(0)
        ReDim Me.m_iBlockReferenceIndex(0)
        ReDim Me.m_udtImageData(0)
    End Sub

    ''' <summary>
    ''' 描画データの読込み
    ''' </summary>
    ''' <param name="iFileNumber">ファイルナンバー</param>
    ''' <param name="udtJwwData">JWWファイルデータ</param>
    Public Function ReadDrawData(ByRef iFileNumber As Integer, ByRef udtJwwData As JwwFileData) As String
        Dim strErr As String
        'シリアル番号チェック用変数の初期化
        SerialDataInitialize()

        'グラフィックオブジェクトリスト(CADデータリスト)の読込み
        strErr = Me.m_udtGraphicObjList.ReadDataList(iFileNumber, udtJwwData.m_udtHeader.m_iVerNo)
        ' An object-list error stops reading at once. A block-definition error does not stop the
        ' image read for version 700 and later; it is returned afterwards.
        If strErr <> "" Then
            ReadDrawData = strErr
            Exit Function
        End If

        'ブロック定義集合の読込み
        strErr = ReadBlockReference(iFileNumber, udtJwwData)

        '画像データの読み込み 2007_01_27
        If 700 <= udtJwwData.m_udtHeader.m_iVerNo Then
            ReadImage(iFileNumber)
        End If

        ReadDrawData = strErr
    End Function


    ''' <summary>
    ''' ブロック定義集合の読込み
    ''' </summary>
    Private Function ReadBlockReference(ByRef iFileNumber As Integer, ByRef udtJwwData As JwwFileData) As String
        Dim strCData As String
        Dim iMax As Integer         'ブロック数
        Dim shtCount As Short
        Dim shtData As Short
        'ブロック数と登録番号を得る
        FileGet(iFileNumber, shtCount, -1) 'シーク変更なし
        Select Case shtCount
            Case 0 To 32767
                iMax = shtCount
            Case -32768 To -2
                iMax = 65536 + shtCount
            Case -1
                FileGet(iFileNumber, iMax)
        End Select
        ' Rejects a negative count, or one larger than the bytes left in the file, before any
        ' array is allocated. For example, a count of 5000 with 1000 bytes left is rejected.
        If iMax < 0 OrElse iMax > LOF(iFileNumber) - Seek(iFileNumber) + 1 Then
            ReadBlockReference = "データ形式エラー。（ブロック定義データ）"
            Exit Function
        End If
        Dim i As Integer, j As Integer, k As Integer
        If 0 <> iMax Then
            'ブロック定義データの配列確保
            ReDim Me.m_udtBlockReference(iMax)
            For i = 0 To iMax
                Me.m_udtBlockReference(i).m_udtGraphicObjList = New JwwGraphicObjList(0)
            Next i

            'シリアル番号データの設定
            mudtNumberList.m_udtList = mudtNumber
            mudtNumber.CountNumber()

            ' Skips 4 bytes. The class name read next must be CDataList, or the whole block
            ' section is rejected.
            Seek(iFileNumber, Seek(iFileNumber) + 4)

            strCData = GetText(iFileNumber, 2)
            If (strCData <> "CDataList") Then
                ReadBlockReference = "データ形式エラー。（ブロック定義データ）"
                Exit Function
            End If

            For j = 1 To iMax
                ' The first definition has no leading tag. Each later one starts with a 16-bit
                ' tag, where 32767 means a 32-bit value k follows, and the tag must match the
                ' expected entry in mudtNumberList.m_udtList.
                If (1 <> j) Then
                    FileGet(iFileNumber, shtData)
                    If (shtData = 32767) Then
                        FileGet(iFileNumber, k)
                    End If
                    If ((shtData <> mudtNumberList.m_udtList.m_shtData) Or (shtData = 32767 And k <> mudtNumberList.m_udtList.m_iData)) Then
                        ReadBlockReference = "ブロック定義データエラー。"
                        Exit Function
                    End If
                End If

                With Me.m_udtBlockReference(j)
                    .ReadBlockReference(iFileNumber, udtJwwData.m_udtHeader.m_iVerNo)
                End With
                ' The index array grows with ReDim Preserve to fit the largest number seen. For
                ' example, a block numbered 5 read into slot 2 grows it to six elements and sets
                ' index(5) = 2.
                If UBound(Me.m_iBlockReferenceIndex) < Me.m_udtBlockReference(j).m_iNumber Then
                    ReDim Preserve Me.m_iBlockReferenceIndex(Me.m_udtBlockReference(j).m_iNumber)
                End If

                Me.m_iBlockReferenceIndex(Me.m_udtBlockReference(j).m_iNumber) = j

            Next j
            'Ver1.1001修正
            For i = 1 To iMax
                With Me.m_udtBlockReference(i)
                    .CreateNullBlockReference()     ' 空ブロック参照定義作成
                End With
            Next i
            'Ver1.1001ここまで

            'ブロック参照定義を作る
            For i = 1 To iMax

                ' Fills each definition from its object list, passing the whole file data so that
                ' nested references can resolve block numbers through the index array.
                Me.m_udtBlockReference(i).DefineBlockReference(udtJwwData, -1)

            Next i


        End If
    End Function

    ''' <summary>
    ''' JWWファイルに保存されていたイメージ情報を取得する
    ''' </summary>
    ''' <param name="iFileNumber">JWWファイルのファイルポインタ</param>
    Private Sub ReadImage(ByRef iFileNumber As Integer)
        Dim iMax As Integer

        ' Images use a plain 32-bit count with the same bounds check. A bad count leaves the image
        ' array as it was, with no error reported.
        FileGet(iFileNumber, iMax)
        If iMax < 0 OrElse iMax > LOF(iFileNumber) - Seek(iFileNumber) + 1 Then
            Exit Sub
        End If
        ReDim Me.m_udtImageData(iMax)

        Dim i As Integer

        ' Images fill slots 1 up to the count, in the same way as block definitions.
        For i = 1 To iMax
            Me.m_udtImageData(i).ReadImage(iFileNumber)
        Next i

    End Sub


    ''' <summary>
    ''' 画像をBitmapの形式でZwCADに描画する.
    ''' </summary>
    ''' <param name="udtText">ZwCADへの描画に必要な情報が入ったjwwのテキストデータ</param>
    ''' <param name="udtJwwData">読み込み中のjwwファイルの情報を保持するオブジェクト.</param>
    ''' <param name="strTempFolderName">一時ファイルストレージフォルダ名</param>
    Public Sub DrawImage(ByRef udtText As JwwText, ByRef udtJwwData As JwwFileData, ByVal strTempFolderName As String, Optional ByVal iPenColor As Integer = -1)

        'NOTE: 文字列の頭に付けられた^@BMは画像の指定
        Dim strCode As String = ""
        Dim strName As String
        Dim strText As String = udtText.m_strString
        ' A %temp% path is replaced by the matching image's slot number inside the temp folder.
        ' The first slot whose name, minus any .gz, appears in the text wins. For example,
        ' "^@BM%temp%a.bmp,2,2" with slot 3 named "a.bmp.gz" becomes ^@BM, the folder, then
        ' "\3.bmp,2,2".
        If Left(strText, 10) = "^@BM%temp%" Then  'テンポラリフォルダー
            '保留　実際にはこのようなものは無し
            Dim i As Integer
            For i = 1 To UBound(udtJwwData.m_udtDrawData.m_udtImageData)

                strName = udtJwwData.m_udtDrawData.m_udtImageData(i).m_strDataName
                If (Right(strName, 3) = ".gz") Then
                    '拡張子.gzは取り除く
                    strName = Left(strName, Len(strName) - 3)
                End If
                If (0 <> InStr(strText, strName)) And (0 <> InStr(strText, ",")) Then
                    strText = "^@BM" & strTempFolderName & "\" & Format(i, "") & ".bmp" & Mid(strText, InStr(strText, ","))
                    '見つけたら終了
                    Exit For
                End If
            Next i
        End If

        ' Drops the four-character ^@BM prefix. Without a comma in the remainder, no image is
        ' inserted.
        strCode = Mid(strText, 5)

        If (0 < InStr(strCode, ",")) Then

            Dim strParamList() As String
            'パラメータ配列に分解してイメージ名を得る
            strParamList = Split(strCode, ",")
            ' Pads the field list to seven entries so that indexes 1 to 6 exist even when fewer
            ' fields were written.
            ReDim Preserve strParamList(6)

            'イメージ名
            strCode = strParamList(0)
            Dim dScaleX As Single, dScaleY As Single, dScaleZ As Single, dAngle As Single, dOffsetX As Single, dOffsetY As Single
            'X,Y拡大率
            dScaleX = Val(strParamList(1))
            dScaleY = Val(strParamList(2))
            ' A zero Y scale falls back to the X scale, and a zero reduction factor below falls
            ' back to 1.
            If (0 = dScaleY) Then dScaleY = dScaleX
            'X,Y軸オフセット
            dOffsetX = Val(strParamList(3))
            dOffsetY = Val(strParamList(4))
            '縮小率
            dScaleZ = Val(strParamList(5))
            If (0 = dScaleZ) Then dScaleZ = 1
            '回転角度
            dAngle = Val(strParamList(6))

            ' Both axis vectors are divided by the reduction factor, and the origin is raised by
            ' the Y scale times (1 - 1/factor). For example, Y scale 100 and factor 2 give vectors
            ' of length 50 and an origin 50 units above the text start.
            InsertRasterImage(strCode, New Point3d(udtText.m_dStartX, udtText.m_dStartY + dScaleY * (1 - 1 / dScaleZ), 0), New Vector3d(dScaleX, 0, 0) / dScaleZ, New Vector3d(0, dScaleY, 0) / dScaleZ, dAngle)
        End If

    End Sub
End Class
