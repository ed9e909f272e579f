' Holds shared constants and helpers that read length-prefixed strings from a binary file opened
' by file number, and that write layers, block definitions, entities, raster images and linetypes
' into a ZWCAD drawing database. Every database helper starts and ends its own transaction, so no
' open objects are shared between calls and each call sees what earlier calls committed. GetText
' moves the file position forward, so it must be called in the same order as the fields are stored
' in the file. The module-level mudtNumber and mudtNumberList hold shared state that
' SerialDataInitialize resets. CreateNullBlockReference and CreateZcadObjectInBlock change block
' names the same way, so both reach the same block record.
Imports System.Math
Imports System.IO

Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry


' 定数
Module Utility

    ' 円周率
    Public Const PAI As Double = 3.14159265358979
    ' 度⇔ラジアン変換時に使う数値（円周率÷180）
    Public Const RAD_CONVERT As Double = PAI / 180.0
    ' 円周率 * 2
    Public Const PAI2 As Double = PAI * 2
    ' 誤差
    Public Const ZERO As Double = 0.00001

    ' データ種別識別子(1:直線 2:円or弧 3:点 4:文字 5:ソリッド 6:寸法 7:ブロック)
    Public Const DATA_LINE As Integer = 1
    ''' <summary>
    ''' These codes line up with the m_iDataType field of the JWCAD_* structures, and with the
    ''' m_iDataType of JwwDrawOrder at the end of this file.
    ''' </summary>
    Public Const DATA_CIRCLE As Integer = 2
    Public Const DATA_DOT As Integer = 3
    Public Const DATA_TEXT As Integer = 4
    Public Const DATA_SOLID As Integer = 5
    Public Const DATA_DIMENSION As Integer = 6
    Public Const DATA_BLOCK As Integer = 7


    ' 構造体
    Public mudtNumber As JwwNumber
    ''' <summary>
    ''' Created with New when the module loads, so SerialDataInitialize can call initialize on it
    ''' without creating it first.
    ''' </summary>
    Public mudtNumberList As New JwwNumberList

    ' -------------------------------------------------------------
    ' 機能  : Jww関連の構造体を初期化する。
    ' 返り値: 
    Public Sub SerialDataInitialize()
        ' Resets both shared values together, so callers get a matching pair before the next read
        ' starts.
        mudtNumber.initialize()
        mudtNumberList.initialize()
    End Sub

    ''' <summary>
    ''' Reads one variable-length string at the current file position and leaves the position just
    ''' after it. If shtInteger is 2, the length is a 16-bit prefix. Otherwise it is one byte, and
    ''' the value 255 means a 16-bit length follows. For example, prefix byte 10 reads 10
    ''' characters, and bytes 255 then 300 read 300 characters. The file must already be open with
    ''' this file number.
    ''' </summary>
    Public Function GetText(ByRef iFileNumber As Integer, _
                            Optional ByRef shtInteger As Short = 0) As String
        '==================================================================
        ' 機能    : 可変長文字を読み取る。
        ' 返り値  : 
        '==================================================================
        Dim bytTmp As Byte
        Dim shtLengthOfData As Short 'データ部分の大きさ
        Dim strReturn As String

        If shtInteger = 2 Then
            ' 先頭に16bitの符号無し整数を持つとき
            FileGet(iFileNumber, shtLengthOfData)
        Else
            ' 先頭に8bitの符号無し整数を持つとき
            FileGet(iFileNumber, bytTmp)
            ' 先頭8bitが255の時、16bitの符号無し整数を持つ
            shtLengthOfData = bytTmp
            ' A length of 255 is an escape value, not a real length. When it appears, the 16-bit
            ' value that follows replaces it, so strings up to 254 bytes cost only one prefix
            ' byte.
            If shtLengthOfData = 255 Then
                FileGet(iFileNumber, shtLengthOfData)
            End If
        End If

        ' 空文字での初期化（Shortは符号付きなので、32768以上の長さは&HFFFFで戻す）
        strReturn = Space(shtLengthOfData And &HFFFF)

        ' 文字列を読み込む。
        FileGet(iFileNumber, strReturn, , False)

        ' Callers always get a String back, never Nothing, so they can call string methods on the
        ' result without a null check.
        If IsNothing(strReturn) Then
            strReturn = ""
        End If

        ' The masked length (And &HFFFF) keeps large 16-bit lengths positive. Raw bits 0x9C40 read
        ' into the Short as -25536, and the mask turns that back into 40000 before Space sizes the
        ' buffer.
        GetText = strReturn

    End Function

    ' レイヤ（Zero）を作成する
    Public Sub CreateZLayer(ByRef strLayerName As String, ByRef bLayerIsOffed As Boolean, ByRef bLayerIsLocked As Boolean)

        ' Always works on the active document, whatever document the caller has in mind.
        Dim zcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim zcDb As Database = zcDoc.Database

        Using zcTrans As Transaction = zcDb.TransactionManager.StartTransaction()
            Dim layTbl As LayerTable
            layTbl = DirectCast(zcTrans.GetObject(zcDb.LayerTableId, OpenMode.ForRead), LayerTable)

            ' A layer that already exists is left as it is. Its on/off and lock states are not
            ' changed by the arguments.
            If Not layTbl.Has(strLayerName) Then
                Dim layTblRcd As New LayerTableRecord
                layTblRcd.Name = strLayerName
                ' The table was opened for read, so it must be upgraded to write before Add.
                layTbl.UpgradeOpen()
                layTbl.Add(layTblRcd)
                zcTrans.AddNewlyCreatedDBObject(layTblRcd, True)

                ' The flags are set after the record is added to the transaction. They are still
                ' saved, because Commit comes later.
                layTblRcd.IsOff = bLayerIsOffed
                layTblRcd.IsLocked = bLayerIsLocked
            End If
            ' Disposing the transaction without Commit would roll back the new layer.
            zcTrans.Commit()
        End Using
    End Sub

    '-------------------------------------------------------------------------------
    ' Function Name  CreateZcadObject
    '-------------------------------------------------------------------------------
    '  Abstract     Create ZCAD object
    '
    '  Description  None
    '
    '  Arguments    zcDoc           ByRef ?? :
    '-------------------------------------------------------------------------------
    '  Returns      Out ObjectId:
    '-------------------------------------------------------------------------------
    Public Function CreateZcadObject(ByRef zcDoc As Document, ByRef zcObj As Object) As ObjectId

        ' Appends the caller's entity to model space and returns its new ObjectId. The document
        ' lock is held for the whole transaction.
        Dim zcDb As Database = zcDoc.Database

        Using zcLock As DocumentLock = zcDoc.LockDocument()
            Using zcTrans As Transaction = zcDb.TransactionManager.StartTransaction()

                Dim zcBlkTab As BlockTable = DirectCast(zcTrans.GetObject( _
                        zcDb.BlockTableId, OpenMode.ForRead), BlockTable)

                Dim zcBlk As BlockTableRecord = DirectCast(zcTrans.GetObject( _
                        zcBlkTab(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)

                ' The caller has set the layer, color, linetype and lineweight (after any
                ' SetDatabaseDefaults of its own). zcObj must be an Entity that is not yet in any
                ' database.
                CreateZcadObject = zcBlk.AppendEntity(DirectCast(zcObj, Entity))
                ' Must come after AppendEntity, so the transaction takes ownership of the new
                ' entity and saves it on Commit.
                zcTrans.AddNewlyCreatedDBObject(zcObj, True)
                zcTrans.Commit()
            End Using
        End Using
    End Function

    '-------------------------------------------------------------------------------
    ' Function Name  CreateNullBlockReference
    '-------------------------------------------------------------------------------
    '  Abstract     Create Block Reference that has a null name
    '
    '  Description  None
    '
    '  Arguments    zcDoc           ByRef ?? :
    '-------------------------------------------------------------------------------
    Public Sub CreateNullBlockReference( _
            ByVal strBlockName As String, _
            ByRef zcDoc As Document)

        ' Only ensures that an empty block definition with this name exists. No entities are added
        ' and no reference is inserted.
        Dim zcDb As Database = zcDoc.Database
        ' Uses the same replacement as CreateZcadObjectInBlock, so "*A1" becomes "_A1" in both
        ' places and both find the same record.
        strBlockName = strBlockName.Replace("*", "_")
        Using zcTrans As Transaction = zcDb.TransactionManager.StartTransaction()

            ' The extra arguments skip erased objects and open the table even if its layer is
            ' locked.
            Dim zcBlkTab As BlockTable = DirectCast(zcTrans.GetObject(zcDb.BlockTableId, _
                OpenMode.ForRead, False, True), BlockTable)

            If Not zcBlkTab.Has(strBlockName) Then

                ' The Using disposes only the managed wrapper. The record stays in the database
                ' because the transaction has taken ownership of it.
                Using zcBlkTabRcd As New BlockTableRecord

                    zcBlkTabRcd.Name = strBlockName
                    zcBlkTab.UpgradeOpen()
                    zcBlkTab.Add(zcBlkTabRcd)

                    zcTrans.AddNewlyCreatedDBObject(zcBlkTabRcd, True)

                End Using
            End If
            zcTrans.Commit()
        End Using
    End Sub

    '-------------------------------------------------------------------------------
    ' Function Name  CreateZcadObjectInBlock
    '-------------------------------------------------------------------------------
    '  Abstract     Create ZCAD object in block
    '
    '  Description  None
    '
    '  Arguments    zcDoc           ByRef ?? :
    '-------------------------------------------------------------------------------
    '  Returns      Out ObjectId:
    '-------------------------------------------------------------------------------
    Public Function CreateZcadObjectInBlock( _
            ByVal strBlockName As String, _
            ByRef zcDoc As Document, _
            ByRef zcObj As Object) _
            As ObjectId

        ' Adds the entity to the named block definition and returns the entity's ObjectId in
        ' either branch. If the definition is missing, it is first created with its origin at
        ' 0,0,0.
        Dim zcDb As Database = zcDoc.Database
        strBlockName = strBlockName.Replace("*", "_")

        Using zcTrans As Transaction = zcDb.TransactionManager.StartTransaction()

            Dim zcBlkTab As BlockTable = DirectCast(zcTrans.GetObject(zcDb.BlockTableId, _
                OpenMode.ForRead, False, True), BlockTable)

            If zcBlkTab.Has(strBlockName) Then
                ' Open zcad block
                Dim zcBlkTabRcd As BlockTableRecord = DirectCast(zcTrans.GetObject( _
                    zcBlkTab(strBlockName), OpenMode.ForWrite, False, True), BlockTableRecord)

                CreateZcadObjectInBlock = zcBlkTabRcd.AppendEntity(DirectCast(zcObj, Entity))
                zcTrans.AddNewlyCreatedDBObject(DirectCast(zcObj, DBObject), True)

                ' Set zcBlkRef block reference
                Dim realBlock As ObjectIdCollection = _
                    zcBlkTabRcd.GetBlockReferenceIds(False, True)
                ' Marks every reference to this definition, nested ones included, as graphically
                ' modified. This way existing inserts redraw with the new entity.
                For Each someId As ObjectId In realBlock
                    Dim zcBlkRef As BlockReference = _
                        DirectCast(zcTrans.GetObject(someId, OpenMode.ForWrite, False, True), _
                        BlockReference)
                    zcBlkRef.RecordGraphicsModified(True)
                Next
            Else
                ' This branch creates the definition and appends the entity in the same
                ' transaction, so one Commit saves both.
                Using zcBlkTabRcd As New BlockTableRecord

                    zcBlkTabRcd.Name = strBlockName
                    zcBlkTabRcd.Origin = New Point3d(0.0, 0.0, 0.0)
                    zcBlkTab.UpgradeOpen()
                    zcBlkTab.Add(zcBlkTabRcd)

                    zcTrans.AddNewlyCreatedDBObject(zcBlkTabRcd, True)
                    CreateZcadObjectInBlock = zcBlkTabRcd.AppendEntity(DirectCast(zcObj, Entity))
                    zcTrans.AddNewlyCreatedDBObject(DirectCast(zcObj, DBObject), True)

                End Using
            End If
            zcTrans.Commit()
        End Using
    End Function

    ' テンポラリファイルのファイル名を返す
    Public Function GetTempFileName(Optional ByVal strExtension As String = "") As String

        ' Returns "" when TEMP is not set. Otherwise it returns a path in the form TEMP\Data plus
        ' a 14-digit time stamp plus the optional extension, for example ".jww" when "jww" is
        ' passed.
        Dim strTemp As String

        ' テンポラリフォルダ取得
        strTemp = Environ("TEMP")
        GetTempFileName = ""

        ' The extension is used only after this check, so an empty TEMP returns "" before any path
        ' is built.
        If strTemp = "" Then Exit Function

        ' The dot is added here, so callers pass the extension without it.
        If strExtension <> "" Then
            strExtension = "." & strExtension
        End If

        ' 存在するファイル名かチェックする
        Do
            ' 日付と時刻でテンポラリファイル名を作成
            GetTempFileName = strTemp & "\Data" & Format(Now, "yyyyMMddhhmmss") & strExtension
        Loop Until Dir(GetTempFileName, vbDirectory) = ""

    End Function

    ''' <summary>
    ''' Puts the image into model space of the active drawing. The image definition is found by a
    ''' key built from the file name only, so two paths with the same file name share the first
    ''' definition loaded.
    ''' </summary>
    Public Sub InsertRasterImage( _
        ByVal RasterFileName As String, _
        ByVal insertPt As Point3d, _
        ByVal uWidth As Vector3d, _
        ByVal vHeight As Vector3d, _
        ByVal dbRotation As Double _
       )
        ' Makes the dictionary key. For example, "plan.png" becomes "RASTER_IMAGEplan_png".
        Dim RasterName As String = "RASTER_IMAGE" & Path.GetFileName(RasterFileName)
        RasterName = RasterName.Replace(".", "_")

        Dim curDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim curDb As Database = curDoc.Database

        Using trans As Transaction = curDb.TransactionManager.StartTransaction()
            Dim imgDefId As ObjectId = RasterImageDef.GetImageDictionary(curDb)
            ' The image dictionary may not exist yet in a new drawing, so it is created on first
            ' use.
            If imgDefId.IsNull Then
                imgDefId = RasterImageDef.CreateImageDictionary(curDb)
            End If

            Dim imgDefDic As DBDictionary = trans.GetObject(imgDefId, _
                                            OpenMode.ForRead)

            Dim imgDef As RasterImageDef
            Dim imgDefObjId As ObjectId
            If imgDefDic.Contains(RasterName) Then
                imgDefObjId = imgDefDic.GetAt(RasterName)
                imgDef = trans.GetObject(imgDefObjId, OpenMode.ForWrite)
            Else
                imgDef = New RasterImageDef()
                imgDef.SourceFileName = RasterFileName
                ' The image is loaded from SourceFileName before it is stored, so the definition
                ' carries the picture data.
                imgDef.Load()

                ' The dictionary was opened for read, so it must be upgraded before SetAt can add
                ' the new entry.
                imgDefDic.UpgradeOpen()
                imgDefObjId = imgDefDic.SetAt(RasterName, imgDef)
                trans.AddNewlyCreatedDBObject(imgDef, True)
            End If

            Dim img As RasterImage = New RasterImage()

            img.ImageDefId = imgDefObjId
            ' The image corner goes at insertPt. The lengths of the uWidth and vHeight vectors
            ' give the image's width and height in drawing units.
            Dim imgCS As CoordinateSystem3d = New CoordinateSystem3d(insertPt, uWidth, vHeight)
            img.Orientation = imgCS
            img.ImageTransparency = True
            img.Rotation = dbRotation
            Dim blockTable As BlockTable = trans.GetObject(curDb.BlockTableId, OpenMode.ForRead)
            Dim blockTableRcd As BlockTableRecord = _
                    trans.GetObject(blockTable(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            blockTableRcd.AppendEntity(img)
            trans.AddNewlyCreatedDBObject(img, True)

            trans.Commit()
        End Using
    End Sub

    '-------------------------------------------------------------------------------
    ' Function Name  LoadLineType
    '-------------------------------------------------------------------------------
    '  Abstract     loading line type from file(A ZCAD linetype library file)
    '
    '  Description  None
    '-------------------------------------------------------------------------------
    Public Sub LoadLineType()
        ' Loads each of five named linetypes from zwcadiso.lin only if the drawing does not have
        ' it yet. Calling it again therefore changes nothing that is already loaded.
        Dim zcDoc = Application.DocumentManager.MdiActiveDocument
        Dim zcDb As Database = zcDoc.Database

        Using zcTrans As Transaction = zcDb.TransactionManager.StartTransaction()
            Dim zcLytTab As LinetypeTable = DirectCast(zcTrans.GetObject(zcDb.LinetypeTableId, OpenMode.ForRead), LinetypeTable)

            Dim strLtype As String

            strLtype = "HIDDEN2"
            If Not zcLytTab.Has(strLtype) Then
                zcDb.LoadLineTypeFile(strLtype, "zwcadiso.lin")
            End If

            strLtype = "DASHED"
            If Not zcLytTab.Has(strLtype) Then
                zcDb.LoadLineTypeFile(strLtype, "zwcadiso.lin")
            End If

            strLtype = "DASHED2"
            If Not zcLytTab.Has(strLtype) Then
                zcDb.LoadLineTypeFile(strLtype, "zwcadiso.lin")
            End If

            strLtype = "CENTER2"
            If Not zcLytTab.Has(strLtype) Then
                zcDb.LoadLineTypeFile(strLtype, "zwcadiso.lin")
            End If

            strLtype = "PHANTOM2"
            If Not zcLytTab.Has(strLtype) Then
                zcDb.LoadLineTypeFile(strLtype, "zwcadiso.lin")
            End If

            zcTrans.Commit()
        End Using
    End Sub

    ' -------------------------------------------------------------
    ' 機能  : 指定レイヤを削除する
    ' 返り値:
    ' 備考  : 指定レイヤに属する図形がないことを前提
    Public Sub EraseLayer(ByVal strLayerName As String)

        ' Deletes the layer only if Purge reports that nothing in the database refers to it.
        ' Otherwise the method ends without committing, and nothing changes.
        Dim zcDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim zcDb As Database = zcDoc.Database

        Using zcTrans As Transaction = zcDb.TransactionManager.StartTransaction()
            Dim layTbl As LayerTable

            layTbl = DirectCast(zcTrans.GetObject(zcDb.LayerTableId, OpenMode.ForRead), LayerTable)

            If layTbl.Has(strLayerName) = True Then

                ' 指定レイヤの削除コレクション
                Dim objEraseIds As New ObjectIdCollection

                objEraseIds.Add(layTbl(strLayerName))
                ' Purge removes from the collection every id that is still referenced. An empty
                ' collection after this means the layer is in use.
                zcDb.Purge(objEraseIds)
                If objEraseIds.Count > 0 Then
                    Dim layTblRcd As LayerTableRecord
                    layTblRcd = DirectCast(zcTrans.GetObject(objEraseIds(0), OpenMode.ForWrite), LayerTableRecord)

                    Try
                        layTblRcd.Erase(True)
                        ' Commit is inside the Try, so if Erase throws, the alert is shown and the
                        ' transaction is discarded without changes.
                        Call zcTrans.Commit()

                    Catch ex As ZwSoft.ZwCAD.Runtime.Exception
                        Call Application.ShowAlertDialog("Error:" & vbLf & ex.Message)
                    End Try
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Gathers every layer, lets Purge keep only the unreferenced ones, and erases those in one
    ''' transaction.
    ''' </summary>
    Public Sub PurgeLayers()

        Dim zcDoc = Application.DocumentManager.MdiActiveDocument
        Dim zcDb As Database = zcDoc.Database

        Using zcTrans As Transaction = zcDb.TransactionManager.StartTransaction()
            Dim layTbl As LayerTable

            layTbl = DirectCast(zcTrans.GetObject(zcDb.LayerTableId, OpenMode.ForRead), LayerTable)

            Dim objIds As New ObjectIdCollection()

            For Each poid As ObjectId In layTbl

                objIds.Add(poid)
            Next

            zcDb.Purge(objIds)

            For Each objId As ObjectId In objIds

                Dim obj As DBObject = zcTrans.GetObject(objId, OpenMode.ForWrite)
                ' Only ids that Purge left in the collection reach this line, so layers in use are
                ' not erased here.
                obj.Erase()
            Next

            zcTrans.Commit()
        End Using
    End Sub

End Module

''' <summary>
''' Pairs a data type value with an order number held as a Long.
''' </summary>
Public Structure JwwDrawOrder
    'データ型
    Public m_iDataType As Integer
    'データ順
    Public m_lDataTypeOrder As Long
End Structure
