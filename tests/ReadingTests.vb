Imports System.IO
Imports Xunit
Imports ZwSoft.ZwCAD.ApplicationServices
Imports A = JWWImport.Tests.JwwWriter.Attr

''' <summary>The rules that reading rests on, through JwwFileData.ReadJwwData.</summary>
Public Class ReadingTests
    ''' <summary>
    ''' Style 1 and colour 1 keep points and solids free of their optional fields.
    ''' </summary>
    Private Shared ReadOnly Plain As New A With {.Style = 1, .Color = 1}

    Private Shared Function Read(jww As JwwWriter, ParamArray records As JwwWriter.Record()) As JwwFileData
        Dim data As New JwwFileData
        ' Reading must return 0, or the test fails before any field is checked.
        Assert.Equal(0, data.ReadJwwData(jww.Save(Path.Combine(NewFolder(), "read.jww"), records)))
        Return data
    End Function

    <Fact>
    Public Sub PensLineTypesAndDimensionPartsAreReadOnlyFromVersion420()
        ' 351 lies below the 420 threshold and 420 lies on it, so both sides of the version check
        ' are read.
        For Each version In {351, 420}
            Dim data = Read(New JwwWriter(version), JwwWriter.Dimension(Plain, 0, 0, 10, 0, "10"), JwwWriter.Line(Plain, 1, 2, 3, 4))
            Dim header = data.m_udtHeader
            Dim list = data.m_udtDrawData.m_udtGraphicObjList
            ' Pens and line types carry their own numbers, so 100 and 62 prove that the 420
            ' section was read, while the 351 file leaves them at 0.
            Assert.Equal(If(version = 420, 100, 0), header.m_iPenColor(100))
            Assert.Equal(If(version = 420, 62, 0), header.m_iLineType(62))
            ' A text size of 7.5 in both versions shows that the rest of the header stayed aligned
            ' after the optional part.
            Assert.Equal(7.5, header.m_dTextSizeX)
            Assert.Equal(If(version = 420, -5.0, 0), list.m_udtDimensionData(1).m_udtExtensionLine1.m_dStartY)
            Assert.Equal(If(version = 420, 4.0, 0), list.m_udtDimensionData(1).m_udtRefPoint2.m_dStartX)
            ' The line after the dimension reads correctly only if the dimension's bytes, which
            ' differ by version, were consumed exactly.
            Assert.Equal({1.0, 2, 3, 4}, {list.m_udtLineData(1).m_dStartX, list.m_udtLineData(1).m_dStartY, list.m_udtLineData(1).m_dEndX, list.m_udtLineData(1).m_dEndY})
        Next
    End Sub

    <Fact>
    Public Sub APointWithPenStyle100CarriesItsCodeAndSetsPdmode()
        ' The trailing line checks that the extra code and scale fields of the style-100 point
        ' were consumed.
        Dim data = Read(New JwwWriter(600), JwwWriter.Dot(Plain, 0, 0), JwwWriter.Dot(New A With {.Style = 100, .Color = 1}, 5, 6, 3), JwwWriter.Line(Plain, 1, 2, 3, 4))
        Dim list = data.m_udtDrawData.m_udtGraphicObjList
        Assert.Equal(3, list.m_udtDotData(2).m_iCode)
        Assert.Equal(1.0, list.m_udtDotData(2).m_dScalingFactor)
        Assert.Equal(4.0, list.m_udtLineData(1).m_dEndY)
        ' Drawing the list with the style-100 point present is expected to set Pdmode to 35.
        list.Draw(data)
        Assert.Equal(35, Application.DocumentManager.MdiActiveDocument.Database.Pdmode)
    End Sub

    <Fact>
    Public Sub ASolidWithPenColour10CarriesItsColour()
        ' The colour-10 solid carries the fill 12345, and the trailing line checks that the extra
        ' integer was consumed.
        Dim list = Read(New JwwWriter(600), JwwWriter.Solid(New A With {.Style = 1, .Color = 10}, 0, 0, 1, 0, 0, 1, 1, 1, 12345), JwwWriter.Line(Plain, 1, 2, 3, 4)).m_udtDrawData.m_udtGraphicObjList
        Assert.Equal(12345, list.m_udtSolidData(1).m_iColor)
        Assert.Equal(4.0, list.m_udtLineData(1).m_dEndY)
    End Sub

    <Fact>
    Public Sub AKindFirstSeenAfter32766ObjectsTakesLongClassTagsAndCountsTakeLongForm()
        ' After the list (Index 1), the line class (Index 2) and 32767 line objects, Index is
        ' 32769. The circle class is registered there, so the second circle needs the long tag
        ' form.
        Dim records = Enumerable.Range(0, 32767).Select(Function(i) JwwWriter.Line(Plain, i, 0, i, 1)).ToList()
        records.Add(JwwWriter.Circle(Plain, 1, 1, 2, 0, 2 * Math.PI, 0, 1))
        records.Add(JwwWriter.Circle(Plain, 3, 3, 4, 0, 2 * Math.PI, 0, 1))
        records.Add(JwwWriter.Line(Plain, 7, 8, 9, 10))
        ' LongCounts tests the long count form with a list of 32770 records.
        Dim list = Read(New JwwWriter(600) With {.LongCounts = True}, records.ToArray()).m_udtDrawData.m_udtGraphicObjList
        ' 32767 lines plus the final one give 32768.
        Assert.Equal(32768, list.m_iLineDataNumber)
        Assert.Equal(2, list.m_iCircleDataNumber)
        Assert.Equal(4.0, list.m_udtCircleData(2).m_dRadius)
        Assert.Equal(10.0, list.m_udtLineData(32768).m_dEndY)
    End Sub

End Class
