Imports System.IO.Compression

Public Structure JwwImageData
    Public m_strDataName As String
    Public m_bytData() As Byte
    Public m_bytGzData() As Byte
    ''' <summary>
    ''' Reads a name, a 32-bit byte count and that many raw bytes. Sizes that are negative or larger
    ''' than the bytes left in the file throw InvalidDataException before allocation; a size of 0
    ''' gives an empty array.
    ''' </summary>
    Public Sub ReadImage(ByRef iFileNumber As Integer)
        Dim i As Integer
        m_strDataName = Utility.GetText(iFileNumber)
        Dim iImageSize As Integer
        FileGet(iFileNumber, iImageSize)
        If iImageSize < 0 OrElse iImageSize > LOF(iFileNumber) - Seek(iFileNumber) + 1 Then
            Throw New System.IO.InvalidDataException()
        End If
        ReDim m_bytData(iImageSize - 1)
        FileGet(iFileNumber, m_bytData)
        ' m_bytGzData keeps a one-element array unless the name ends in ".gz".
        ReDim m_bytGzData(0)

        ' For a gzip image, the compressed bytes are kept in m_bytGzData. They are written to a
        ' temporary file and decompressed into a second one, whose contents then replace
        ' m_bytData.
        If ".gz" = Right$(m_strDataName, 3) Then
            m_bytGzData = m_bytData
            Dim strGzFileName As String = GetTempFileName("gz")
            Dim iTempFileNumber As Integer = FreeFile()
            FileOpen(iTempFileNumber, strGzFileName, OpenMode.Binary)
            FilePut(iTempFileNumber, m_bytData)
            FileClose(iTempFileNumber)
            Dim strImageFileName As String = GetTempFileName("bmp")


            Dim fs As New System.IO.FileStream(strGzFileName, IO.FileMode.Open, IO.FileAccess.Read)
            Dim zip As New System.IO.Compression.GZipStream(fs, System.IO.Compression.CompressionMode.Decompress)
            Dim fout As New System.IO.FileStream(strImageFileName, IO.FileMode.Create, IO.FileAccess.Write)
            ' buffer(1024) holds 1025 bytes. Read returning 0 marks the end of the stream.
            Dim buffer(1024) As Byte
            Try
                While True
                    i = zip.Read(buffer, 0, buffer.Length)
                    If i = 0 Then
                        Exit While
                    End If
                    fout.Write(buffer, 0, i)
                End While
            Finally
                ' Closing zip also closes fs. The compressed temp file is deleted even if
                ' decompression throws.
                fout.Close()
                zip.Close()
                Kill(strGzFileName)
            End Try
            ReDim m_bytData(CInt(FileLen(strImageFileName) - 1))
            FileOpen(iTempFileNumber, strImageFileName, OpenMode.Binary)
            FileGet(iTempFileNumber, m_bytData)
            FileClose(iTempFileNumber)
            Kill(strImageFileName)
        End If
    End Sub
End Structure
