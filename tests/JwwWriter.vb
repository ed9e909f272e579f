Imports System.IO
Imports System.IO.Compression
Imports System.Text

''' <summary>
''' Writes a .jww file as JwwFileData.ReadJwwData reads it: the header, the record list with the
''' MFC-style class and object tags that ReadDataList and JwwNumber count, the block definitions
''' and (from version 700) the images. Strings are Shift-JIS with a length prefix.
''' </summary>
Friend Class JwwWriter
    ''' <summary>
    ''' The file is built in memory and written to disk only at the end of Save. BinaryWriter writes
    ''' every number little-endian.
    ''' </summary>
    Private ReadOnly Data As New MemoryStream
    Private ReadOnly W As New BinaryWriter(Data)
    ''' <summary>
    ''' Maps each class name to the Index value at its first appearance, so that later records of
    ''' the same kind can refer back to it with Tag.
    ''' </summary>
    Private ReadOnly Classes As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Increases by one for each list, each new class and each object, in the same order in which
    ''' the reader counts them.
    ''' </summary>
    Private Index As Integer ' the reader's object and class count (mudtNumber)

    Public Version As Integer
    Public Signature As String = "JwwData."
    ''' <summary>
    ''' Indexed as (group, layer). The constructor fills every entry so that Text always gets a
    ''' string.
    ''' </summary>
    Public ReadOnly LayerNames(15, 15) As String
    Public ReadOnly Scales As Double() = Enumerable.Repeat(1.0, 16).ToArray()
    ''' <summary>
    ''' When true, Count writes -1 as a 16-bit value and then the count as a 32-bit value, whatever
    ''' the size of the count.
    ''' </summary>
    Public LongCounts As Boolean ' every count as 0xFFFF and a 32-bit number

    ''' <summary>A record of the list: its class name and how its data is written.</summary>
    Friend Class Record
        Public ClassName As String
        Public Write As Action(Of JwwWriter)
    End Class

    ''' <summary>An object attribute: pen style, colour, width, layer and group.</summary>
    Friend Structure Attr
        Public Style As Byte, Color As Short, Width As Short, Layer As Short, Group As Short
    End Structure

    Public Sub New(version As Integer)
        Me.Version = version
        For g = 0 To 15
            For l = 0 To 15
                LayerNames(g, l) = ""
            Next
        Next
    End Sub

    ''' <summary>The whole file: header, records, block definitions (name, records) and images (name, bytes).</summary>
    Public Function Save(path As String, records As Record(), Optional blocks As (Name As String, Records As Record())() = Nothing,
                         Optional images As (Name As String, Bytes As Byte())() = Nothing) As String
        ' The order is fixed: header, top-level list, block count, block definitions, then images.
        WriteHeader()
        WriteList(records)
        blocks = If(blocks, {})
        Count(blocks.Length)
        If blocks.Length > 0 Then
            ' A new-class header for the block definitions: 0xFFFF, schema 0, name length 9 and
            ' the ASCII name "CDataList".
            W.Write(CShort(-1)) : W.Write(CShort(0)) : W.Write(CShort(9)) : W.Write(Encoding.ASCII.GetBytes("CDataList"))
            Dim listClass = Index
            Index += 1
            For i = 0 To blocks.Length - 1
                ' The header above introduces the first definition, and each later definition
                ' refers back to it with a tag.
                If i > 0 Then Tag(listClass)
                Attribute(New Attr)
                ' A definition's number is its position plus 1, which matches the numbers given to
                ' Block. It is followed by two zero integers.
                W.Write(i + 1) : W.Write(0) : W.Write(0)
                Text(blocks(i).Name)
                WriteList(blocks(i).Records)
            Next
        End If
        If Version >= 700 Then
            images = If(images, {})
            ' From version 700 on, an image count is written, then each image's name, byte length
            ' and bytes.
            W.Write(images.Length)
            For Each image In images
                Text(image.Name)
                W.Write(image.Bytes.Length)
                W.Write(image.Bytes)
            Next
        End If
        File.WriteAllBytes(path, Data.ToArray())
        Return path
    End Function

    ''' <summary>
    ''' Nearly every field is written as zero, apart from the signature, version, group scales,
    ''' layer names, pen and line type numbers, and text size. The sizes must match what the reader
    ''' skips.
    ''' </summary>
    Private Sub WriteHeader()
        W.Write(Encoding.ASCII.GetBytes(Signature))
        W.Write(Version)
        Text("")
        Ints(2)
        For g = 0 To 15
            ' Each group has an integer 2, an integer 0, its scale and an integer 0, followed by
            ' two integers for each of its 16 layers.
            W.Write(2) : W.Write(0) : W.Write(Scales(g)) : W.Write(0)
            For l = 0 To 15
                W.Write(2) : W.Write(0)
            Next
        Next
        Ints(21) : Doubles(3) : Ints(2) : Doubles(5)
        For g = 0 To 15
            For l = 0 To 15
                Text(LayerNames(g, l))
            Next
        Next
        For g = 0 To 15
            Text("")
        Next
        Doubles(2) : Ints(1) : Doubles(3) : Ints(1) : Doubles(6)
        For i = 1 To 8
            Doubles(3) : Ints(1)
        Next
        Doubles(3) : Ints(1) : Doubles(2)
        Doubles(1) : Ints(1) : Doubles(11)
        Ints(20)
        For i = 0 To 9
            Ints(2) : Doubles(1)
        Next
        ' 8·4 + 5·5 + 4·4 + 16 = 89 zero integers.
        Ints(8 * 4 + 5 * 5 + 4 * 4 + 16) : Doubles(9) : Ints(2)
        If Version >= 420 Then
            ' 257 pens, numbered 100 to 356, each with its own number as its colour, so a reader
            ' can find, for example, pen 100 with colour 100.
            For pen = 100 To 356
                W.Write(pen) : W.Write(0) ' colour: the pen's own number
            Next
            For pen = 100 To 356
                Text("") : Ints(2) : Doubles(1)
            Next
            ' 33 line types, numbered 30 to 62, each starting with its own number.
            For lineType = 30 To 62
                W.Write(lineType) : Ints(3) ' line type: its own number
            Next
            For i = 0 To 32
                Text("") : Ints(1) : Doubles(10)
            Next
        End If
        For i = 1 To 10
            Doubles(3) : Ints(1)
        Next
        ' The first double, 7.5, is the text size X that ReadingTests checks.
        W.Write(7.5) : Doubles(2) : Ints(2) : Doubles(2) : Ints(1) : Doubles(6) ' text size X 7.5
    End Sub

    Private Sub WriteList(records As Record())
        ' The list counts as an object of its own before its records.
        Index += 1
        Count(records.Length)
        For Each record In records
            ' For example, in a fresh writer the list makes Index 1. The first line then registers
            ' its class at 1 and leaves Index at 3 once its object is counted. A second line
            ' writes Tag(1) = 0x8001.
            If Classes.ContainsKey(record.ClassName) Then
                Tag(Classes(record.ClassName))
            Else
                W.Write(CShort(-1)) : W.Write(CShort(0))
                W.Write(CShort(record.ClassName.Length)) : W.Write(Encoding.ASCII.GetBytes(record.ClassName))
                Classes(record.ClassName) = Index
                Index += 1
            End If
            record.Write(Me)
            Index += 1
        Next
    End Sub

    ''' <summary>A class tag: 0x8000 | index, or from index 32767 on 0x7FFF and 0x80000000 | index.</summary>
    Private Sub Tag(classIndex As Integer)
        If classIndex < 32767 Then
            ' 1 - 32768 = -32767 as a 16-bit value, which is 0x8001.
            W.Write(CShort(classIndex - 32768))
        Else
            ' For example, 32770 becomes 0x7FFF followed by 32770 - 2^31 as an Int32, which is
            ' 0x80008002.
            W.Write(Short.MaxValue) : W.Write(CInt(classIndex - 2147483648L))
        End If
    End Sub

    Private Sub Count(n As Integer)
        If LongCounts Then
            W.Write(CShort(-1)) : W.Write(n)
        Else
            ' The short form is an unsigned 16-bit count.
            W.Write(CUShort(n))
        End If
    End Sub

    Private Sub Ints(n As Integer)
        ' Writes n four-byte integers, all zero.
        W.Write(New Byte(4 * n - 1) {})
    End Sub

    Private Sub Doubles(n As Integer)
        W.Write(New Byte(8 * n - 1) {})
    End Sub

    Public Sub Text(value As String)
        Dim bytes = Encoding.GetEncoding(932).GetBytes(value)
        ' Code page 932 is Shift-JIS. Lengths up to 254 take one byte, and longer ones take 255
        ' followed by a 16-bit length.
        If bytes.Length < 255 Then W.Write(CByte(bytes.Length)) Else W.Write(CByte(255)) : W.Write(CShort(bytes.Length))
        W.Write(bytes)
    End Sub

    Public Sub Attribute(a As Attr)
        ' 15 bytes: integer 0, byte style, 16-bit colour, width, layer and group, then a 16-bit 0.
        W.Write(0) : W.Write(a.Style) : W.Write(a.Color) : W.Write(a.Width) : W.Write(a.Layer) : W.Write(a.Group) : W.Write(CShort(0))
    End Sub

    Public Sub Numbers(ParamArray values As Double())
        For Each value In values
            W.Write(value)
        Next
    End Sub

    Public Sub Int(value As Integer)
        W.Write(value)
    End Sub

    Private Shared Function Make(className As String, write As Action(Of JwwWriter)) As Record
        Return New Record With {.ClassName = className, .Write = write}
    End Function

    Public Shared Function Line(a As Attr, x1#, y1#, x2#, y2#) As Record
        Return Make("CDataSen", Sub(f) f.LineData(a, x1, y1, x2, y2))
    End Function

    Public Sub LineData(a As Attr, x1#, y1#, x2#, y2#)
        Attribute(a) : Numbers(x1, y1, x2, y2)
    End Sub

    ''' <summary>Centre, radius, start angle, sweep, slope, oblateness; a full circle when the sweep is 2π.</summary>
    Public Shared Function Circle(a As Attr, x#, y#, r#, start#, sweep#, slope#, oblateness#) As Record
        Return Make("CDataEnko", Sub(f)
                                     f.Attribute(a) : f.Numbers(x, y, r, start, sweep, slope, oblateness)
                                     ' The full-circle flag is 1 only when the sweep equals 2π
                                     ' exactly.
                                     f.Int(If(sweep = 2 * Math.PI, 1, 0))
                                 End Sub)
    End Function

    Public Shared Function Dot(a As Attr, x#, y#, Optional code As Integer = 0) As Record
        Return Make("CDataTen", Sub(f) f.DotData(a, x, y, code))
    End Function

    ''' <summary>Pen style 100 marks a point with code, angle and scale.</summary>
    Public Sub DotData(a As Attr, x#, y#, code As Integer)
        Attribute(a) : Numbers(x, y) : Int(0)
        ' Only pen style 100 adds the code, the angle 0 and the scale 1.
        If a.Style = 100 Then Int(code) : Numbers(0, 1)
    End Sub

    Public Shared Function Text(a As Attr, x1#, y1#, x2#, y2#, size#, angle#, value As String) As Record
        Return Make("CDataMoji", Sub(f) f.TextData(a, x1, y1, x2, y2, size, angle, value))
    End Function

    Public Sub TextData(a As Attr, x1#, y1#, x2#, y2#, size#, angle#, value As String)
        ' The size is written twice, then 0 and the angle. The font name comes before the value.
        Attribute(a) : Numbers(x1, y1, x2, y2) : Int(0) : Numbers(size, size, 0, angle)
        Text("ＭＳ ゴシック") : Text(value)
    End Sub

    ''' <summary>Four corners; pen colour 10 adds the fill colour.</summary>
    Public Shared Function Solid(a As Attr, x1#, y1#, x2#, y2#, x3#, y3#, x4#, y4#, Optional fill As Integer = 0) As Record
        Return Make("CDataSolid", Sub(f)
                                      f.Attribute(a) : f.Numbers(x1, y1, x2, y2, x3, y3, x4, y4)
                                      ' The fill colour is present only for pen colour 10, so a
                                      ' reader must read it under the same condition.
                                      If a.Color = 10 Then f.Int(fill)
                                  End Sub)
    End Function

    ''' <summary>A dimension line with its text; from version 420 the two extension lines and four points follow.</summary>
    Public Shared Function Dimension(a As Attr, x1#, y1#, x2#, y2#, value As String) As Record
        Return Make("CDataSunpou", Sub(f)
                                       ' The attribute is written twice: once for the dimension
                                       ' and once at the start of its line. The text sits one unit
                                       ' above the line with height 2.5.
                                       f.Attribute(a) : f.LineData(a, x1, y1, x2, y2)
                                       f.TextData(a, x1, y1 + 1, x2, y2 + 1, 2.5, 0, value)
                                       If f.Version >= 420 Then
                                           ' From version 420, a 16-bit 1 comes before the
                                           ' extension lines, each of which runs from 5 below its
                                           ' end of the line up to it.
                                           f.W.Write(CShort(1))
                                           f.LineData(a, x1, y1 - 5, x1, y1) : f.LineData(a, x2, y2 - 5, x2, y2)
                                           For i = 1 To 4
                                               ' The four points sit at x1 + 1 to x1 + 4 on the
                                               ' line's first y.
                                               f.DotData(a, x1 + i, y1, 0)
                                           Next
                                       End If
                                   End Sub)
    End Function

    ''' <summary>An insert of block definition number (1 for the first in the file).</summary>
    Public Shared Function Block(a As Attr, x#, y#, scaleX#, scaleY#, rotation#, number As Integer) As Record
        Return Make("CDataBlock", Sub(f)
                                      f.Attribute(a) : f.Numbers(x, y, scaleX, scaleY, rotation) : f.Int(number)
                                  End Sub)
    End Function

    Public Shared Function Gzip(bytes As Byte()) As Byte()
        Using packed As New MemoryStream
            ' The inner Using closes the gzip stream, which flushes the end of the compressed data
            ' before ToArray copies it out.
            Using zip As New GZipStream(packed, CompressionMode.Compress)
                zip.Write(bytes, 0, bytes.Length)
            End Using
            Return packed.ToArray()
        End Using
    End Function
End Class
