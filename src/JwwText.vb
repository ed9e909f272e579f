' Reads one text record from a binary file and turns it into a single-line DBText, added either to
' the active document or to a named block. ReadTextData fills the fields in file order. DrawHText
' and DefineBlockReference then create a fresh DBText and let InsertText set its style, height,
' rotation, alignment, layer and color. InsertText first calls SetFont, which finds or creates a
' text style and makes it the database's current one, so the SetDatabaseDefaults call that follows
' picks that style up.
Option Strict Off
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.GraphicsInterface
Public Structure JwwText
    Public m_udtObjAttribute As JwwObjAttribute
    Public m_dStartX As Double
    Public m_dStartY As Double
    Public m_dEndX As Double
    Public m_dEndY As Double
    Public m_iTextType As Integer
    Public m_dSizeX As Double
    Public m_dSizeY As Double
    Public m_dCharSpacing As Double
    Public m_dAngle As Double
    Public m_strFontName As String
    Public m_strString As String
    ' テキストデータの読み込み
    Public Sub ReadTextData(ByRef iFileNumber As Integer)
        '属性
        Call m_udtObjAttribute.ReadObjAttributeData(iFileNumber)

        ' FileGet reads sequentially, so this order must match the record layout exactly, with the
        ' font name stored before the text string.
        FileGet(iFileNumber, m_dStartX)
        FileGet(iFileNumber, m_dStartY)
        FileGet(iFileNumber, m_dEndX)
        FileGet(iFileNumber, m_dEndY)
        FileGet(iFileNumber, m_iTextType)
        FileGet(iFileNumber, m_dSizeX)
        FileGet(iFileNumber, m_dSizeY)
        FileGet(iFileNumber, m_dCharSpacing)
        FileGet(iFileNumber, m_dAngle)
        m_strFontName = Utility.GetText(iFileNumber, 0)
        m_strString = Utility.GetText(iFileNumber, 0)
    End Sub
    Private Sub InsertText(ByRef zcText As DBText, ByRef udtHeader As JwwFileHeader, Optional iPenColor As Integer = -1)
        Dim dCos As Double
        Dim dSin As Double
        ' m_dAngle is in degrees: 30 becomes 30·2π/360 = π/6, giving sin 0.5 and cos about 0.866.
        dSin = Math.Sin(m_dAngle * 2 * Math.PI / 360)
        dCos = Math.Cos(m_dAngle * 2 * Math.PI / 360)
        Dim insertPointX As Single
        Dim insertPointY As Single
        Dim strLayerName As String
        With Me
            insertPointX = .m_dStartX - .m_dSizeY * dSin
            insertPointY = .m_dStartY + .m_dSizeY * dCos

            ' Must run before SetDatabaseDefaults, which applies the current text style that
            ' SetFont has just selected.
            Call SetFont(m_strFontName)
            zcText.SetDatabaseDefaults()
            zcText.Position = New Point3d(insertPointX, insertPointY, 0.0#)
            ' A zero size from the file falls back to a height of 0.5 instead of creating
            ' zero-height text.
            If .m_dSizeY = 0.0# Then
                zcText.Height = 0.5
            Else
                zcText.Height = .m_dSizeY
            End If
            zcText.TextString = .m_strString
            ' Degrees are scaled by PAI/180, so 90 degrees becomes PAI/2.
            zcText.Rotation = PAI * m_dAngle / 180
            ' With centred horizontal alignment the alignment point places the text, and here that
            ' is the middle of the file's start and end points.
            zcText.HorizontalMode = TextHorizontalMode.TextCenter
            zcText.Position = New Point3d(.m_dStartX, .m_dStartY, 0.0#)
            ' A start of (0, 0) and an end of (10, 2) put the alignment point at (5, 1).
            zcText.AlignmentPoint = New Point3d((.m_dStartX + .m_dEndX) / 2, (.m_dStartY + .m_dEndY) / 2, 0.0#)
            'レイヤー・色
            strLayerName = udtHeader.m_strLayName(m_udtObjAttribute.m_shtGLayer, m_udtObjAttribute.m_shtLayer).Replace(" "c, "　"c)
            ' Follows the same layer naming as solids: hex group number, a hyphen, hex layer
            ' number, then the name with full-width spaces.
            strLayerName = m_udtObjAttribute.m_shtGLayer.ToString("X") & "-" & m_udtObjAttribute.m_shtLayer.ToString("X") & strLayerName
            zcText.Layer = strLayerName
            zcText.ColorIndex = m_udtObjAttribute.ColorIndex
        End With
    End Sub

    Public Sub DefineBlockReference(ByVal strName As String, ByRef udtHeader As JwwFileHeader, Optional iPenColor As Integer = -1)
        Dim zcDocument As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim zcText As New DBText
        Call InsertText(zcText, udtHeader)
        Utility.CreateZcadObjectInBlock(strName, zcDocument, zcText)
    End Sub
    Public Sub DrawHText(ByRef udtHeader As JwwFileHeader, Optional iPenColor As Integer = -1)
        Dim zcDocument As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim zcText As New DBText
        Call InsertText(zcText, udtHeader)
        Utility.CreateZcadObject(zcDocument, zcText)
    End Sub
    ''' <summary>
    ''' Matches text styles by font typeface, not by style name. The first record whose typeface
    ''' matches becomes current and the transaction is committed early, so repeated calls reuse one
    ''' style instead of adding more.
    ''' </summary>
    Public Sub SetFont(strFontTypeFace As String)
        strFontTypeFace = "MS Gothic"
        Dim doc As ZwSoft.ZwCAD.ApplicationServices.Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db As ZwSoft.ZwCAD.DatabaseServices.Database = doc.Database

        Using tr = db.TransactionManager.StartTransaction()
            Dim symbolTable As SymbolTable = tr.GetObject(db.TextStyleTableId, OpenMode.ForWrite)

            If (symbolTable IsNot Nothing) Then
                For Each styleId As ObjectId In symbolTable
                    Dim tsTableRecord As TextStyleTableRecord = tr.GetObject(styleId, OpenMode.ForWrite)
                    Dim Font As FontDescriptor = tsTableRecord.Font
                    If Font.TypeFace = strFontTypeFace Then
                        db.Textstyle = tsTableRecord.ObjectId
                        tr.Commit()
                        Return
                    End If
                Next
            End If

            Dim styleTable As ZwSoft.ZwCAD.DatabaseServices.TextStyleTable = tr.GetObject(db.TextStyleTableId, OpenMode.ForWrite, False)

            ' When no style matches, a new record named after the typeface plus " Style" is
            ' created. It must be added to the table before AddNewlyCreatedDBObject registers it
            ' with the transaction.
            Dim tstRecord As TextStyleTableRecord = New ZwSoft.ZwCAD.DatabaseServices.TextStyleTableRecord()
            tstRecord.Name = strFontTypeFace & " Style"

            styleTable.Add(tstRecord)

            tstRecord.FileName = "MS Gothic"
            tstRecord.Font = New FontDescriptor(strFontTypeFace, False, False, 128, 49)
            tr.AddNewlyCreatedDBObject(tstRecord, True)
            db.Textstyle = tstRecord.ObjectId

            ' Only the commit keeps the new style and the current-style change; leaving the Using
            ' block without it discards them.
            tr.Commit()
        End Using
    End Sub
End Structure
