Imports System.IO
Imports Xunit

''' <summary>The JWWImport command's own checks, as the user meets them: a message box and nothing drawn.</summary>
Public Class ErrorTests

    ''' <summary>
    ''' Requires exactly one message box containing the expected text, an empty model space, no "0-"
    ''' layers and no scale command sent to the host.
    ''' </summary>
    Private Shared Sub AssertNothingDrawn(run As Run, message As String)
        Assert.Contains(message, Assert.Single(run.Messages))
        Dim drawing = run.Drawing
        ' "Model space" plus LF is 11 + 1 = 12 characters, so this takes everything between that
        ' header and the paper space block header, and that span must be empty.
        Assert.Equal("", drawing.Substring(drawing.IndexOf("Model space" & vbLf) + 12, drawing.IndexOf("Block *Paper_Space") - drawing.IndexOf("Model space" & vbLf) - 12))
        Assert.DoesNotContain("Layer 0-", drawing)
        Assert.DoesNotContain("SendCommand: scale", run.Output)
    End Sub

    <Fact>
    Public Sub ACancelledDialogReadsNothingButStillSetsStylesAndZooms()
        ' A pick of Nothing makes the host presses Escape in the file dialog.
        Dim run = RunHost(Nothing, "JWWImport")
        AssertNothingDrawn(run, "ファイルは選択されていません!")
        ' Even after the cancel, the dimension style is still listed with no text style, and zoom
        ' extents is still sent.
        Assert.Contains("Dimension style ISO-25 text style (none)", run.Drawing)
        Assert.Contains("SendCommand: zoom\ne\n", run.Output)
    End Sub

    <Fact>
    Public Sub AFileWithoutTheSignatureIsNotJww()
        ' Only the eighth signature character differs from the default "JwwData.", and that alone
        ' must cause a refusal.
        Dim jww As New JwwWriter(600) With {.Signature = "JwwDataX"}
        AssertNothingDrawn(RunHost(jww.Save(Path.Combine(NewFolder(), "other.jww"), {}), "JWWImport"), "JWW形式エラー")
    End Sub

    <Fact>
    Public Sub AnUnsupportedVersionIsRefused()
        ' The file is refused even though it holds a well-formed line record.
        Dim file = New JwwWriter(500).Save(Path.Combine(NewFolder(), "old.jww"), {JwwWriter.Line(New JwwWriter.Attr, 0, 0, 1, 1)})
        AssertNothingDrawn(RunHost(file, "JWWImport"), "このバージョンは、サポートしていません")
    End Sub

    <Fact>
    Public Sub ABlockCountBeyondTheFileIsAFormatError()
        Dim file = New JwwWriter(600).Save(Path.Combine(NewFolder(), "short.jww"), {})
        Dim bytes = IO.File.ReadAllBytes(file)
        ' With no blocks, Count writes the block count last as a little-endian UInt16, so FF 7F
        ' becomes 0x7FFF = 32767. None of those definitions follow.
        bytes(bytes.Length - 2) = &HFF ' the file ends with the block definition count: make it 32767
        bytes(bytes.Length - 1) = &H7F
        IO.File.WriteAllBytes(file, bytes)
        AssertNothingDrawn(RunHost(file, "JWWImport"), "データ形式エラー。（ブロック定義データ）")
    End Sub

    <Fact>
    Public Sub ARecordOfAnUnknownKindIsAFormatError()
        ' The payload has a line's shape, so the failure can only come from the unknown class
        ' name.
        Dim unknown As New JwwWriter.Record With {.ClassName = "CDataOther", .Write = Sub(f) f.LineData(New JwwWriter.Attr, 0, 0, 2, 2)}
        Dim file = New JwwWriter(600).Save(Path.Combine(NewFolder(), "unknown.jww"), {JwwWriter.Line(New JwwWriter.Attr, 0, 0, 1, 1), unknown})
        Dim run = RunHost(file, "JWWImport")
        AssertNothingDrawn(run, "データ形式エラー。")
        ' The message checked is the only one shown, as AssertNothingDrawn has already required.
        Assert.DoesNotContain("ブロック", run.Messages(0)) ' the list's own error, not the block part's
    End Sub

End Class
