Imports Xunit
Imports ZwSoft.ZwCAD.ApplicationServices

Public Class CommandTests

    <Fact>
    Public Sub JWWToolVerNoPrintsTheVersion()
        Assert.Contains("JWWImport VerNo.: 3.05", RunHost(Nothing, "JWWToolVerNo").Output)
    End Sub

    <Fact>
    Public Sub NewDrawingOpensANewActiveDrawing()
        Dim before = Application.DocumentManager.MdiActiveDocument
        Call New Global.JWWImport.JWWImport().NewDrawing()
        Dim opened = Application.DocumentManager.MdiActiveDocument
        Assert.NotSame(before, opened)
        Assert.NotSame(before.Database, opened.Database)
    End Sub

End Class
