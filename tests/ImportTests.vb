Imports System.IO
Imports Xunit
Imports A = JWWImport.Tests.JwwWriter.Attr

''' <summary>The JWWImport command on a .jww picked in its file dialog, through the host.</summary>
Public Class ImportTests
    ''' <summary>
    ''' Group 0 and layer 1 give every record that uses this attribute a layer name starting with
    ''' "0-1".
    ''' </summary>
    Private Shared ReadOnly Wall As New A With {.Style = 1, .Color = 2, .Layer = 1}

    <Fact>
    Public Sub EveryRecordLandsOnItsLayer()
        Dim jww As New JwwWriter(600)
        ' The expected layer name replaces this ASCII space with a full-width space and adds the
        ' "0-1" prefix.
        jww.LayerNames(0, 1) = "壁 A"
        ' Block number 1 is B1, so the top-level insert refers to B1. B2 holds a nested insert of
        ' B1 at scale 2.
        Dim file = jww.Save(Path.Combine(NewFolder(), "plan.jww"), {
            JwwWriter.Line(Wall, 0, 0, 10, 0),
            JwwWriter.Circle(Wall, 20, 0, 5, 0, 2 * Math.PI, 0, 1),
            JwwWriter.Circle(Wall, 40, 0, 5, 0, Math.PI / 2, 0, 1),
            JwwWriter.Circle(Wall, 60, 0, 8, 0, 2 * Math.PI, Math.PI / 2, 0.5),
            JwwWriter.Circle(Wall, 80, 0, 8, 200 * Math.PI / 180, Math.PI / 2, 0, 0.5),
            JwwWriter.Dot(Wall, 1, 2),
            JwwWriter.Text(Wall, 0, 10, 20, 10, 3, 0, "文字"),
            JwwWriter.Solid(Wall, 0, 20, 5, 20, 0, 25, 5, 25),
            JwwWriter.Dimension(Wall, 0, 30, 10, 30, "10"),
            JwwWriter.Block(Wall, 100, 100, 1, 1, Math.PI / 2, 1)},
            {("B1", {JwwWriter.Solid(Wall, 0, 0, 1, 0, 0, 1, 1, 1), JwwWriter.Dimension(Wall, 0, 0, 4, 0, "4")}),
             ("B2", {JwwWriter.Block(Wall, 5, 5, 2, 2, Math.PI / 2, 1)})})

        ' The file is picked, and the empty answer leaves the scale as it is, which
        ' ASharedScaleIsReportedAndChanged confirms by showing that no scale command is sent.
        Dim drawing = RunHost(file, "JWWImport", "").Drawing
        ' Each substring runs from its header to the end of the listing. So model also holds the
        ' block sections, and b1 also holds B2.
        Dim model = drawing.Substring(drawing.IndexOf("Model space"))
        Dim b1 = drawing.Substring(drawing.IndexOf("Block B1"))
        Dim b2 = drawing.Substring(drawing.IndexOf("Block B2"))
        ' The layer, colour, linetype and lineweight text expected on lines, circles, arcs and
        ' ellipses. Points, texts and solids show ByLayer linetype instead, and texts and solids
        ' also show lineweight -1.
        Const WallLayer = " layer=0-1壁　A color=7 linetype=CONTINUOUS lineweight=25 "
        Assert.Contains("LINE" & WallLayer & "from (0, 0, 0) to (10, 0, 0)", model)
        Assert.Contains("CIRCLE" & WallLayer & "center (20, 0, 0) radius 5", model)
        ' A start of 0 with a sweep of π/2 becomes an arc from 0 to 1.5708.
        Assert.Contains("ARC" & WallLayer & "center (40, 0, 0) radius 5 angles 0 to 1.5708", model)
        ' The slope π/2 turns the major axis to (0, 8, 0), the oblateness 0.5 becomes the ratio,
        ' and the full sweep gives parameters 0 to 2π = 6.2832.
        Assert.Contains("ELLIPSE" & WallLayer & "center (60, 0, 0) major axis (0, 8, 0) ratio 0.5 params 0 to 6.2832", model)
        ' The expected parameters follow tan t = 0.5·tan θ. A start angle of 200° gives t =
        ' 190.31° = 3.3216, and an end angle of 200° + 90° = 290° gives t = 306.05° = 5.3416.
        Assert.Contains("ELLIPSE" & WallLayer & "center (80, 0, 0) major axis (8, 0, 0) ratio 0.5 params 3.3216 to 5.3416", model) ' third to fourth quadrant
        Assert.Contains("POINT layer=0-1壁　A color=7 linetype=ByLayer lineweight=25 at (1, 2, 0)", model)
        Assert.Contains("TEXT layer=0-1壁　A color=7 linetype=ByLayer lineweight=-1 text ""文字"" at (0, 10, 0) align TextCenter (10, 10, 0) height 3", model)
        Assert.Contains("SOLID layer=0-1壁　A color=7 linetype=ByLayer lineweight=-1 corners (0, 20, 0) (5, 20, 0) (5, 25, 0) (0, 25, 0)", model)
        Assert.Contains("LINE" & WallLayer & "from (0, 30, 0) to (10, 30, 0)", model)
        Assert.Contains("TEXT layer=0-1壁　A color=7 linetype=ByLayer lineweight=-1 text ""10""", model)
        ' An insert goes on layer 0 with colour 256 whatever its attribute says. Its rotation of
        ' π/2 is listed as 1.5708.
        Assert.Contains("INSERT layer=0 color=256 linetype=ByLayer lineweight=-1 block B1 at (100, 100, 0) rotation 1.5708 scale (1, 1, 1)", model)
        Assert.Contains("SOLID layer=0-1壁　A color=7 linetype=ByLayer lineweight=-1 corners (0, 0, 0) (1, 0, 0) (1, 1, 0) (0, 1, 0)", b1)
        Assert.Contains("LINE" & WallLayer & "from (0, 0, 0) to (4, 0, 0)", b1)
        Assert.Contains("TEXT layer=0-1壁　A color=7 linetype=ByLayer lineweight=-1 text ""4""", b1)
        ' The nested insert keeps the X and Y scale of 2, and its Z scale is 1.
        Assert.Contains("INSERT layer=0 color=256 linetype=ByLayer lineweight=-1 block B1 at (5, 5, 0) rotation 1.5708 scale (2, 2, 1)", b2)
        ' Only layer 0 and the one used layer may exist. Each layer line is compared up to "
        ' off=".
        Assert.Equal({"Layer 0 ", "Layer 0-1壁　A "}, drawing.Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("Layer ")).Select(Function(l) l.Substring(0, l.IndexOf(" off=") + 1)))
    End Sub

    <Fact>
    Public Sub AGzippedImageIsInsertedAtItsText()
        ' The first two bytes, 66 and 77, are the ASCII "BM".
        Dim bitmap As Byte() = {66, 77, 1, 2, 3, 4} ' "BM" and four bytes
        ' Version 700 makes the writer emit the image section, where the gzipped bitmap is stored
        ' under the name pic.bmp.gz.
        Dim file = New JwwWriter(700).Save(Path.Combine(NewFolder(), "image.jww"),
            {JwwWriter.Text(Wall, 3, 4, 0, 0, 0, 0, "^@BM%temp%pic.bmp,100,50")}, Nothing, {("pic.bmp.gz", JwwWriter.Gzip(bitmap))})

        Dim drawing = RunHost(file, "JWWImport", "").Drawing
        Dim image = drawing.Split({vbLf}, StringSplitOptions.None).Single(Function(l) l.StartsWith("  IMAGE "))
        ' The image is expected at the text's first point (3, 4) with a width of 100 and a height
        ' of 50.
        Assert.EndsWith("\1.bmp at (3, 4, 0) u (100, 0, 0) v (0, 50, 0) rotation 0", image)
        ' The path lies between " file " (6 characters) and " at (". Its backslashes are turned
        ' into slashes before it is read, so the unpacked bytes can be compared with the original
        ' bitmap.
        Dim unpacked = image.Substring(image.IndexOf(" file ") + 6, image.IndexOf(" at (") - image.IndexOf(" file ") - 6)
        Assert.Equal(bitmap, IO.File.ReadAllBytes(unpacked.Replace("\", "/")))
        ' The image text must not also be drawn as text.
        Assert.DoesNotContain("  TEXT ", drawing)
    End Sub

    <Fact>
    Public Sub AnInsertOfAnUndefinedBlockIsSkipped()
        ' The insert refers to definition 2, but the file defines only one block.
        Dim file = New JwwWriter(600).Save(Path.Combine(NewFolder(), "insert.jww"),
            {JwwWriter.Block(Wall, 0, 0, 1, 1, 0, 2), JwwWriter.Line(Wall, 0, 0, 10, 0)}, {("B1", {JwwWriter.Line(Wall, 0, 0, 1, 0)})})
        Dim run = RunHost(file, "JWWImport", "")
        Assert.DoesNotContain("Error:", run.Output)
        ' The line after the skipped insert is still drawn, and zoom is still sent, so the skip
        ' does not end the import.
        Assert.Contains("  LINE layer=0-1 color=7 linetype=CONTINUOUS lineweight=25 from (0, 0, 0) to (10, 0, 0)", run.Drawing)
        Assert.DoesNotContain("  INSERT ", run.Drawing)
        Assert.Contains("SendCommand: zoom", run.Output)
    End Sub

    ''' <summary>
    ''' Sets the scale of each group and puts one text in it, with group g at x = g and labelled "G"
    ''' plus g.
    ''' </summary>
    Private Shared Function OneScaleFile(ParamArray scales As Double()) As String
        Dim jww As New JwwWriter(600)
        Dim records As New List(Of JwwWriter.Record)
        For group = 0 To scales.Length - 1
            jww.Scales(group) = scales(group)
            records.Add(JwwWriter.Text(New A With {.Style = 1, .Color = 1, .Group = CShort(group)}, group, 0, group + 5, 0, 3, 0, "G" & group))
        Next
        Return jww.Save(Path.Combine(NewFolder(), "scale.jww"), records.ToArray())
    End Function

    <Fact>
    Public Sub ASharedScaleIsReportedAndChanged()
        Dim file = OneScaleFile(100, 100)
        ' The answer 2 with a shared scale of 100 gives a scale factor of 200.0000, sent with the
        ' base point 0.
        Dim run = RunHost(file, "JWWImport", "2")
        Assert.Contains("レイヤグループ [0] のスケール： 1/100" & vbLf & "レイヤグループ [1] のスケール： 1/100" & vbLf, run.Output)
        Assert.Contains("全てのレイヤグループのスケールは、1/100です。", run.Output)
        Assert.Contains("SendCommand: scale\nall\n\n0\n200.0000\n" & vbLf & "SendCommand: zoom\ne\n", run.Output)
        Dim drawing = run.Drawing
        ' The text height is 2.5 (the height seen when the answer is empty) times the factor 200,
        ' which gives 500.
        Assert.Contains("Text style MS Gothic Style font=MS Gothic height=500", drawing)
        Assert.Contains("Dimension style ISO-25 text style MS Gothic Style", drawing)
        Assert.Equal(2, drawing.Split({vbLf}, StringSplitOptions.None).Count(Function(l) l.StartsWith("  TEXT ") AndAlso l.EndsWith(" style MS Gothic Style")))

        ' An empty answer sends no scale command and keeps the text height at 2.5.
        run = RunHost(file, "JWWImport", "")
        Assert.DoesNotContain("SendCommand: scale", run.Output)
        Assert.Contains("Text style MS Gothic Style font=MS Gothic height=2.5", run.Drawing)
    End Sub

    <Fact>
    Public Sub MixedScalesAreReportedWithoutAPrompt()
        ' With mixed scales no prompt is answered, so only the command itself is typed.
        Dim run = RunHost(OneScaleFile(100, 50), "JWWImport")
        Assert.Contains("レイヤグループ [0] のスケール： 1/100" & vbLf & "レイヤグループ [1] のスケール： 1/50" & vbLf, run.Output)
        Assert.DoesNotContain("全てのレイヤグループ", run.Output)
        Assert.DoesNotContain("SendCommand: scale", run.Output)
    End Sub

End Class
