' Adds a ZWCAD command that asks for a .jww file, reads it through JwwFileData, draws its objects
' into the active drawing and then adjusts scale, text and dimension settings. The command
' collects every layer group number used by block definitions and top-level objects, prints each
' group's scale from the file header, and, when all groups share one scale, lets the user turn an
' entered factor into one SCALE command on everything. The text style step must run before the
' dimension style step, because ChangeDimStyle assigns the style id that ChangeFontAndSize
' returns. A final zoom extents shows the result.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.EditorInput
Imports System.Runtime.InteropServices

Public Class JWWImport

    ''' <summary>
    ''' Cleared at the start of each import; the import itself works through
    ''' Application.ZcadApplication instead.
    ''' </summary>
    Public WithEvents oCad_App As ZWCAD.ZcadApplication

    ''' <summary>
    ''' Printed by the JWWToolVerNo command.
    ''' </summary>
    Private Const CON_VERSION_NO As String = "3.05"

    ''' <summary>
    ''' dScale starts at 1 and changes only when every used layer group has the same scale and the
    ''' user enters a nonzero number; in every other case no SCALE command is sent.
    ''' </summary>
    <CommandMethod("JWWImport")> _
    Public Sub JWWImportCMD()
        Dim udtFileData As JwwFileData
        Dim udtDrawingObjList As JwwGraphicObjList
        Dim strZoom As String, strCom As String
        Dim dScale As Double = 1
        Dim udtBlockObjList As JwwGraphicObjList
        Dim ListScale As List(Of Double)
        Dim ed As ZwSoft.ZwCAD.EditorInput.Editor
        Dim ListLayer As List(Of Short)
        Dim textStyleId As ObjectId
        Dim iImp As Integer

        Err().Clear()

        oCad_App = Nothing

        Dim strFileName As String
        ' When the dialog is cancelled an empty string comes back, so Right gives an empty
        ' extension and nothing is read, yet the steps after End Select still run on the current
        ' drawing.
        strFileName = GetFileName()

        ' Only the last three characters are checked, and without regard to case, so "plan.JWW"
        ' and "plan.jww" both match.
        Dim strExt As String = UCase(Right(strFileName, 3))
        Select Case strExt
            Case "JWW"

                udtFileData = New JwwFileData()
                ' Objects are drawn only when ReadJwwData returns 0; -1 is passed as the pen
                ' color, which for lines keeps each object's own color.
                If udtFileData.ReadJwwData(strFileName) = 0 Then
                    udtFileData.m_udtDrawData.m_udtGraphicObjList.Draw(udtFileData, -1)
                End If

                Utility.PurgeLayers()

                udtDrawingObjList = udtFileData.m_udtDrawData.m_udtGraphicObjList
                ListLayer = New List(Of Short)


                ' Gathers each distinct group number (m_shtGLayer) from the seven object lists of
                ' every block definition; the loops start at 1, so element 0 of each array is
                ' never read.
                For iBlock As Integer = 1 To UBound(udtFileData.m_udtDrawData.m_udtBlockReference)

                    udtBlockObjList = udtFileData.m_udtDrawData.m_udtBlockReference(iBlock).m_udtGraphicObjList
                    For j As Integer = 1 To UBound(udtBlockObjList.m_udtLineData)
                        Dim udtAttribute As JwwObjAttribute = udtBlockObjList.m_udtLineData(j).m_udtObjAttribute
                        Dim iLayer As Short = udtAttribute.m_shtGLayer
                        If ListLayer.IndexOf(iLayer) = -1 Then
                            ListLayer.Add(iLayer)
                        End If
                    Next
                    For j As Integer = 1 To UBound(udtBlockObjList.m_udtCircleData)
                        Dim udtAttribute As JwwObjAttribute = udtBlockObjList.m_udtCircleData(j).m_udtObjAttribute
                        Dim iLayer As Short = udtAttribute.m_shtGLayer
                        If ListLayer.IndexOf(iLayer) = -1 Then
                            ListLayer.Add(iLayer)
                        End If
                    Next
                    For j As Integer = 1 To UBound(udtBlockObjList.m_udtTextData)
                        Dim udtAttribute As JwwObjAttribute = udtBlockObjList.m_udtTextData(j).m_udtObjAttribute
                        Dim iLayer As Short = udtAttribute.m_shtGLayer
                        If ListLayer.IndexOf(iLayer) = -1 Then
                            ListLayer.Add(iLayer)
                        End If
                    Next
                    For j As Integer = 1 To UBound(udtBlockObjList.m_udtDotData)
                        Dim udtAttribute As JwwObjAttribute = udtBlockObjList.m_udtDotData(j).m_udtObjAttribute
                        Dim iLayer As Short = udtAttribute.m_shtGLayer
                        If ListLayer.IndexOf(iLayer) = -1 Then
                            ListLayer.Add(iLayer)
                        End If
                    Next
                    For j As Integer = 1 To UBound(udtBlockObjList.m_udtSolidData)
                        Dim udtAttribute As JwwObjAttribute = udtBlockObjList.m_udtSolidData(j).m_udtObjAttribute
                        Dim iLayer As Short = udtAttribute.m_shtGLayer
                        If ListLayer.IndexOf(iLayer) = -1 Then
                            ListLayer.Add(iLayer)
                        End If
                    Next
                    For j As Integer = 1 To UBound(udtBlockObjList.m_udtDimensionData)
                        Dim udtAttribute As JwwObjAttribute = udtBlockObjList.m_udtDimensionData(j).m_udtObjAttribute
                        Dim iLayer As Short = udtAttribute.m_shtGLayer
                        If ListLayer.IndexOf(iLayer) = -1 Then
                            ListLayer.Add(iLayer)
                        End If
                    Next
                    For j As Integer = 1 To UBound(udtBlockObjList.m_udtBlockData)
                        Dim udtAttribute As JwwObjAttribute = udtBlockObjList.m_udtBlockData(j).m_udtObjAttribute
                        Dim iLayer As Short = udtAttribute.m_shtGLayer
                        If ListLayer.IndexOf(iLayer) = -1 Then
                            ListLayer.Add(iLayer)
                        End If
                    Next
                Next

                ' Same collection over the top-level object lists, adding only group numbers not
                ' yet seen.
                For j As Integer = 1 To UBound(udtDrawingObjList.m_udtLineData)
                    Dim udtAttribute As JwwObjAttribute = udtDrawingObjList.m_udtLineData(j).m_udtObjAttribute
                    Dim iLayer As Short = udtAttribute.m_shtGLayer
                    If ListLayer.IndexOf(iLayer) = -1 Then
                        ListLayer.Add(iLayer)
                    End If
                Next
                For j As Integer = 1 To UBound(udtDrawingObjList.m_udtCircleData)
                    Dim udtAttribute As JwwObjAttribute = udtDrawingObjList.m_udtCircleData(j).m_udtObjAttribute
                    Dim iLayer As Short = udtAttribute.m_shtGLayer
                    If ListLayer.IndexOf(iLayer) = -1 Then
                        ListLayer.Add(iLayer)
                    End If
                Next
                For j As Integer = 1 To UBound(udtDrawingObjList.m_udtTextData)
                    Dim udtAttribute As JwwObjAttribute = udtDrawingObjList.m_udtTextData(j).m_udtObjAttribute
                    Dim iLayer As Short = udtAttribute.m_shtGLayer
                    If ListLayer.IndexOf(iLayer) = -1 Then
                        ListLayer.Add(iLayer)
                    End If
                Next
                For j As Integer = 1 To UBound(udtDrawingObjList.m_udtDotData)
                    Dim udtAttribute As JwwObjAttribute = udtDrawingObjList.m_udtDotData(j).m_udtObjAttribute
                    Dim iLayer As Short = udtAttribute.m_shtGLayer
                    If ListLayer.IndexOf(iLayer) = -1 Then
                        ListLayer.Add(iLayer)
                    End If
                Next
                For j As Integer = 1 To UBound(udtDrawingObjList.m_udtSolidData)
                    Dim udtAttribute As JwwObjAttribute = udtDrawingObjList.m_udtSolidData(j).m_udtObjAttribute
                    Dim iLayer As Short = udtAttribute.m_shtGLayer
                    If ListLayer.IndexOf(iLayer) = -1 Then
                        ListLayer.Add(iLayer)
                    End If
                Next
                For j As Integer = 1 To UBound(udtDrawingObjList.m_udtDimensionData)
                    Dim udtAttribute As JwwObjAttribute = udtDrawingObjList.m_udtDimensionData(j).m_udtObjAttribute
                    Dim iLayer As Short = udtAttribute.m_shtGLayer
                    If ListLayer.IndexOf(iLayer) = -1 Then
                        ListLayer.Add(iLayer)
                    End If
                Next
                For j As Integer = 1 To UBound(udtDrawingObjList.m_udtBlockData)
                    Dim udtAttribute As JwwObjAttribute = udtDrawingObjList.m_udtBlockData(j).m_udtObjAttribute
                    Dim iLayer As Short = udtAttribute.m_shtGLayer
                    If ListLayer.IndexOf(iLayer) = -1 Then
                        ListLayer.Add(iLayer)
                    End If
                Next

                ' Sorting makes the printed lines run in ascending group order, e.g. groups {3, 0,
                ' 12} print as 0, 3, C.
                ListLayer.Sort()

                ed = Application.DocumentManager.MdiActiveDocument.Editor
                ListScale = New List(Of Double)

                ' Print one line per used group and gather the distinct scales into ListScale.
                For iImp = 0 To ListLayer.Count - 1 Step 1

                    Dim iGL As Short = ListLayer.Item(iImp)
                    ' The header's scale array is indexed directly by group number, so each
                    ' collected group must be a valid index into m_dScale.
                    Dim dGLS As Double = udtFileData.m_udtHeader.m_dScale(iGL)
                    If ListScale.IndexOf(dGLS) = -1 Then
                        ListScale.Add(dGLS)
                    End If

                    Dim strGLName As String = iGL.ToString
                    ' Groups 10 to 15 print as the hex digits A to F, matching the hex group
                    ' prefix used in layer names; 0 to 9 print as plain digits.
                    If iGL = 10 Then
                        strGLName = "A"
                    ElseIf iGL = 11 Then
                        strGLName = "B"
                    ElseIf iGL = 12 Then
                        strGLName = "C"
                    ElseIf iGL = 13 Then
                        strGLName = "D"
                    ElseIf iGL = 14 Then
                        strGLName = "E"
                    ElseIf iGL = 15 Then
                        strGLName = "F"
                    End If

                    ' Prints "scale of layer group [x]: 1/n", one line per group.
                    strCom = "レイヤグループ [" & strGLName & "] のスケール： 1/" & dGLS.ToString & vbLf
                    ed.WriteMessage(strCom)

                Next

                ' The prompt appears only when exactly one distinct scale was found; with several,
                ' dScale stays 1.
                If ListScale.Count = 1 Then
                    Dim rtn As String = ListScale.Item(0).ToString
                    Dim pStrOpts As PromptStringOptions = New PromptStringOptions(vbLf & "全てのレイヤグループのスケールは、1/" & rtn & "です。スケール値を指定して変更（しない[Enter]）：")


                    ' With spaces disallowed, pressing Space also ends the entry.
                    pStrOpts.AllowSpaces = False
                    Dim doc As Document = Application.DocumentManager.MdiActiveDocument
                    Dim pStrRes As PromptResult = doc.Editor.GetString(pStrOpts)
                    Dim dbl As Double
                    ' TryParse leaves dbl at 0 for Enter or unparseable input, which keeps dScale
                    ' at 1; otherwise the entry multiplies the file scale, e.g. scale 100 and
                    ' input 0.5 give dScale 50.
                    Double.TryParse(pStrRes.StringResult, dbl)
                    If dbl <> 0 Then
                        dScale = dbl * ListScale.Item(0)
                    Else
                        dScale = 1
                    End If
                End If
        End Select

        Dim zcad_App As ZWCAD.ZcadApplication
        zcad_App = Application.ZcadApplication

        ' The string answers SCALE's prompts in order: select all, end selection with an empty
        ' line, base point 0, then the factor with four decimals, e.g. 50 is sent as 50.0000.
        If dScale <> 1 Then
            Dim strScale As String = "scale" & vbLf & "all" & vbLf & vbLf & "0" & vbLf & dScale.ToString("f4") & vbLf
            zcad_App.ActiveDocument.SendCommand(strScale)
        End If

        ' Runs even when dScale is 1, so text height is then set to 2.5; the returned style id
        ' feeds ChangeDimStyle.
        textStyleId = Me.ChangeFontAndSize(dScale)
        Me.ChangeDimStyle(dScale, textStyleId)

        ' Zoom extents so the imported drawing fills the view.
        strZoom = "zoom" & vbLf & "e" & vbLf

        zcad_App.ActiveDocument.SendCommand(strZoom)

    End Sub

    ''' <summary>
    ''' Points the dimension style named ISO-25 at the given text style, makes it current and copies
    ''' its values into the database's dimension variables; other styles are left as they are.
    ''' </summary>
    Public Sub ChangeDimStyle(ByVal dScale As Double, ByVal curTextStyleID As ObjectId)

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim dimStyleTbl As DimStyleTable
            dimStyleTbl = tr.GetObject(db.DimStyleTableId, OpenMode.ForWrite)

            If dimStyleTbl IsNot Nothing Then
                ' Transactionオブジェクトから、テーブルレコードを取得
                For Each styleid As ObjectId In dimStyleTbl
                    Dim dimStyleRec As DimStyleTableRecord = tr.GetObject(styleid, OpenMode.ForWrite)

                    Select Case dimStyleRec.Name
                        Case "ISO-25"
                            dimStyleRec.Dimtxsty = curTextStyleID

                            ' Setting both the current-style id and the style data keeps the
                            ' drawing's current dimension variables in step with the edited
                            ' record.
                            db.Dimstyle = dimStyleRec.ObjectId
                            db.SetDimstyleData(dimStyleRec)
                    End Select

                Next
            End If
            ' Commit is reached even when no ISO-25 record exists, leaving the table unchanged.
            tr.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Selects all TEXT entities, sets every text style whose typeface is MS Gothic to a height of
    ''' 2.5 times dScale and moves each selected DBText onto that style; returns the last such style
    ''' applied, or an empty ObjectId when no text was found or no style matched.
    ''' </summary>
    Public Function ChangeFontAndSize(ByVal dScale As Double) As ObjectId
        Dim curTextStyleID As ObjectId = New ObjectId
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim textFilterList(0) As TypedValue 'Text Filter
        ' DXF group code 0 filters by entity type, so only single-line TEXT entities are selected,
        ' not MTEXT.
        Dim textTypeVal As TypedValue = New TypedValue(0, "TEXT")
        textFilterList.SetValue(textTypeVal, 0)
        Dim textFilter As SelectionFilter = New SelectionFilter(textFilterList)
        Dim psrTextSelection As PromptSelectionResult = ed.SelectAll(textFilter)

        If psrTextSelection.Status = PromptStatus.OK Then
            Dim textSelectionSet As SelectionSet = psrTextSelection.Value
            Dim aryIds As ObjectId() = textSelectionSet.GetObjectIds()
            Dim textId As ObjectId
            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            Dim db As Database = doc.Database
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim ts As SymbolTable = tr.GetObject(db.TextStyleTableId, OpenMode.ForWrite)
                If ts IsNot Nothing Then
                    Dim styleId As ObjectId
                    For Each styleId In ts
                        Dim style As TextStyleTableRecord = tr.GetObject(styleId, OpenMode.ForWrite)
                        If style.Font.TypeFace = "MS Gothic" Then
                            ' E.g. dScale 50 gives a text height of 125.
                            style.TextSize = 2.5 * dScale
                            ' When several styles use MS Gothic, each pass reassigns all texts, so
                            ' the last matching style in table order wins for the texts and for
                            ' the returned id.
                            For Each textId In aryIds
                                Dim ent As Entity = tr.GetObject(textId, OpenMode.ForWrite)
                                If TypeOf ent Is DBText Then
                                    Dim text As DBText = ent
                                    text.TextStyle = style.ObjectId
                                    curTextStyleID = style.ObjectId
                                End If
                            Next
                        End If
                    Next
                End If
                tr.Commit()
            End Using
        End If

        ChangeFontAndSize = curTextStyleID
    End Function

    <CommandMethod("JWWToolVerNo")> _
    Public Sub JWWImportVerNo()
        Dim ed As ZwSoft.ZwCAD.EditorInput.Editor
        ed = Application.DocumentManager.MdiActiveDocument.Editor
        ed.WriteMessage("JWWImport VerNo.: " & CON_VERSION_NO)
    End Sub

    ''' <summary>
    ''' Creates a document from the zwcadiso.dwt template and makes it active only when a document
    ''' was returned.
    ''' </summary>
    Public Sub NewDrawing()
        Dim strTemplateName As String = "zwcadiso.dwt"
        Dim doc As Document
        Dim docs As ZwSoft.ZwCAD.ApplicationServices.DocumentCollection = Application.DocumentManager
        doc = docs.Add(strTemplateName)
        If doc IsNot Nothing Then
            docs.MdiActiveDocument = doc
        End If
    End Sub

    ''' <summary>
    ''' Shows an open dialog filtered to .jww files and returns the chosen path, or an empty string
    ''' after a message box ("file name is invalid" or "no file selected"); with multi-select on,
    ''' FileName holds the first selected file.
    ''' </summary>
    Public Function GetFileName() As String
        Dim rtn As System.Windows.Forms.DialogResult
        Dim Dlg As System.Windows.Forms.OpenFileDialog

        Dlg = New System.Windows.Forms.OpenFileDialog()

        Dlg.InitialDirectory = "c:\\"

        Dlg.DefaultExt = ".jww"

        Dlg.Filter = "JWW (*.jww)|*.jww"

        Dlg.FilterIndex = 2

        Dlg.RestoreDirectory = True

        Dlg.Multiselect = True

        rtn = Dlg.ShowDialog()

        If rtn = System.Windows.Forms.DialogResult.OK Then
            If Dlg.FileName.Length > 0 Then
                GetFileName = Dlg.FileName
            Else
                MsgBox("ファイル名は無効です!")
                GetFileName = ""
            End If

        Else
            MsgBox("ファイルは選択されていません!")

            GetFileName = ""

        End If

        Return GetFileName

    End Function

End Class
