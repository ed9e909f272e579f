Imports Xunit
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.GraphicsInterface

Public Class CommandTests

    <Fact>
    Public Sub JWWToolVerNoPrintsTheVersion()
        ' With no file to pick, this runs only the version command and checks that the host output
        ' contains the version text.
        Assert.Contains("JWWImport VerNo.: 3.05", RunHost(Nothing, "JWWToolVerNo").Output)
    End Sub

    <Fact>
    Public Sub NewDrawingOpensANewActiveDrawing()
        ' The active document is captured first so that NewDrawing can be shown to switch to a
        ' different document and a different database.
        Dim before = Application.DocumentManager.MdiActiveDocument
        Call New Global.JWWImport.JWWImport().NewDrawing()
        Dim opened = Application.DocumentManager.MdiActiveDocument
        Assert.NotSame(before, opened)
        Assert.NotSame(before.Database, opened.Database)
    End Sub

    <Fact>
    Public Sub ChangeFontAndSizeSetsEveryGothicStyle()
        Dim docs = Application.DocumentManager
        ' Adding a document from the template makes it active, so the styles and the text entity
        ' go into a known database.
        docs.MdiActiveDocument = docs.Add("zwcadiso.dwt")
        Dim db = docs.MdiActiveDocument.Database
        ' Two styles with the same font are kept in a list, so their ObjectId and TextSize can be
        ' read after ChangeFontAndSize has run.
        Dim styles = {"Gothic A", "Gothic B"}.Select(Function(name) New TextStyleTableRecord With {.Name = name, .Font = New FontDescriptor("MS Gothic", False, False, 128, 49)}).ToList()
        Dim text As New DBText
        Using tr = db.TransactionManager.StartTransaction()
            styles.ForEach(Sub(style) DirectCast(tr.GetObject(db.TextStyleTableId, OpenMode.ForWrite), TextStyleTable).Add(style))
            DirectCast(tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord).AppendEntity(text)
            tr.Commit()
        End Using
        ' With the argument 2, both styles are expected to reach a TextSize of 5.0, and the method
        ' is expected to return the second style's id. The text entity is expected to take that
        ' same style.
        Assert.Equal(styles(1).ObjectId, New Global.JWWImport.JWWImport().ChangeFontAndSize(2))
        Assert.Equal({5.0, 5.0}, styles.Select(Function(style) style.TextSize))
        Assert.Equal(styles(1).ObjectId, text.TextStyle)
    End Sub

End Class
