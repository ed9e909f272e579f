''' <summary>
''' Holds the graphic records of one drawing list in one array per record type (lines, arcs, text,
''' dots, solids, dimensions, blocks), plus a draw-order array that gives, for each record in file
''' order, its type and its index in that type's array. ReadDataList fills everything from an open
''' binary file. It reads a record count, sizes every array to that count through Initialize,
''' decodes each record's tag and body, then trims each per-type array to the number of records
''' actually read. Every array is used from index 1, so the UBound of an array equals its record
''' count. Draw and DefineBlockReference walk the draw-order array and hand each entry to its type's
''' own method. Draw first handles solids and embedded images in separate passes.
''' </summary>
Public Class JwwGraphicObjList
    Public m_udtLineData() As JwwLine
    Public m_udtCircleData() As JwwArc
    Public m_udtTextData() As JwwText
    Public m_udtDotData() As JwwDot
    Public m_udtSolidData() As JwwSolid
    Public m_udtDimensionData() As JwwDimension
    Public m_udtBlockData() As JwwBlock
    ''' <summary>
    ''' Entry i holds the type of the i-th record read and, in m_lDataTypeOrder, its slot in that
    ''' type's array; entry 0 stays unused.
    ''' </summary>
    Public m_udtDrawOrder() As JwwDrawOrder
    ''' <summary>
    ''' Like the other count properties, the getter returns UBound, which is the record count
    ''' because slot 0 is unused. The setter uses ReDim Preserve, so lowering the bound drops only
    ''' the entries above it; ReadDataList relies on this to cut over-allocated arrays down.
    ''' </summary>
    Public Property m_iLineDataNumber() As Integer
        Get
            m_iLineDataNumber = UBound(m_udtLineData)
        End Get
        Set(ByVal Value As Integer)
            ReDim Preserve m_udtLineData(Value)
        End Set
    End Property
    Public Property m_iCircleDataNumber() As Integer
        Get
            m_iCircleDataNumber = UBound(m_udtCircleData)
        End Get
        Set(ByVal Value As Integer)
            ReDim Preserve m_udtCircleData(Value)
        End Set
    End Property
    Public Property m_iDotDataNumber() As Integer
        Get
            m_iDotDataNumber = UBound(m_udtDotData)
        End Get
        Set(ByVal Value As Integer)
            ReDim Preserve m_udtDotData(Value)
        End Set
    End Property
    Public Property m_iTextDataNumber() As Integer
        Get
            m_iTextDataNumber = UBound(m_udtTextData)
        End Get
        Set(ByVal Value As Integer)
            ReDim Preserve m_udtTextData(Value)
        End Set
    End Property
    Public Property m_iSolidDataNumber() As Integer
        Get
            m_iSolidDataNumber = UBound(m_udtSolidData)
        End Get
        Set(ByVal Value As Integer)
            ReDim Preserve m_udtSolidData(Value)
        End Set
    End Property
    Public Property m_iDimensionDataNumber() As Integer
        Get
            m_iDimensionDataNumber = UBound(m_udtDimensionData)
        End Get
        Set(ByVal Value As Integer)
            ReDim Preserve m_udtDimensionData(Value)
        End Set
    End Property
    Public Property m_iBlockDataNumber() As Integer
        Get
            m_iBlockDataNumber = UBound(m_udtBlockData)
        End Get
        Set(ByVal Value As Integer)
            ReDim Preserve m_udtBlockData(Value)
        End Set
    End Property
    ''' <summary>
    ''' There is no setter; the draw-order array is sized only by Initialize and ReadDataList.
    ''' </summary>
    Public ReadOnly Property iDrawOrderNumber() As Integer
        Get
            iDrawOrderNumber = UBound(m_udtDrawOrder)
        End Get
    End Property
    Public Sub New(ByVal iValue As Integer)
        MyBase.New()
        Initialize(iValue)
    End Sub
    ''' <summary>
    ''' Gives every array the same upper bound and discards existing contents. With iValue 0, each
    ''' array keeps only slot 0 and every count reads 0.
    ''' </summary>
    Public Sub Initialize(ByVal iValue As Integer)
        ReDim m_udtLineData(iValue)
        ReDim m_udtCircleData(iValue)
        ReDim m_udtTextData(iValue)
        ReDim m_udtDotData(iValue)
        ReDim m_udtSolidData(iValue)
        ReDim m_udtDimensionData(iValue)
        ReDim m_udtBlockData(iValue)
        ReDim m_udtDrawOrder(iValue)
    End Sub
    ''' <summary>
    ''' Reads a 16-bit length, then that many characters. The string is pre-filled with spaces so
    ''' that the read takes exactly that length; for example, a length of 8 yields a name such as
    ''' "CDataSen".
    ''' </summary>
    Private Function GetDataType(ByVal iFileNumber As Integer) As String
        Dim shtDataTypeLen As Short
        FileGet(iFileNumber, shtDataTypeLen)
        Dim strDataType As String = New String(" "c, shtDataTypeLen)
        FileGet(iFileNumber, strDataType, , False)
        GetDataType = strDataType
    End Function
    ''' <summary>
    ''' Returns an empty string on success and an error message otherwise. iVerNo is passed only to
    ''' dimension records.
    ''' </summary>
    Public Function ReadDataList(ByVal iFileNumber As Integer, ByVal iVerNo As Integer) As String
        Dim iDataNumber As Integer
        Dim i As Integer
        Dim udtNumber As JwwNumber
        Dim iLineDataNumber As Integer = 0, iCircleDataNumber As Integer = 0, iDotDataNumber As Integer = 0
        Dim iTextDataNumber As Integer = 0, iDimensionDataNumber As Integer = 0, iSolidDataNumber As Integer = 0
        Dim iBlockDataNumber As Integer = 0
        ReadDataList = ""
        Dim shtDataOrderNumber As Short
        ' The count is 16 bits, read as signed: 0 to 32767 is taken as is, -32768 to -2 is mapped
        ' back to its unsigned value, and -1 means a 32-bit count follows.
        FileGet(iFileNumber, shtDataOrderNumber)
        If 0 <= shtDataOrderNumber And 32767 >= shtDataOrderNumber Then
            iDataNumber = shtDataOrderNumber
        ElseIf -32768 <= shtDataOrderNumber And -2 >= shtDataOrderNumber Then
            ' For example, -2 becomes 65536 - 2 = 65534.
            iDataNumber = &H10000 + shtDataOrderNumber
        Else
            FileGet(iFileNumber, iDataNumber)
        End If
        ' Seek is 1-based, so LOF - Seek + 1 is the number of bytes left. Any count larger than
        ' that cannot be real and is rejected before any array is sized from it.
        If iDataNumber < 0 OrElse iDataNumber > LOF(iFileNumber) - Seek(iFileNumber) + 1 Then
            ReadDataList = "データエラー。"
            Exit Function
        End If
        ' Every per-type array gets room for all iDataNumber records, since any single type may
        ' hold all of them.
        Initialize(iDataNumber)
        mudtNumber.CountNumber()
        ReDim Preserve m_udtDrawOrder(iDataNumber)
        For i = 1 To iDataNumber
            ' Each record starts with a 16-bit tag that decides how its type is found.
            FileGet(iFileNumber, udtNumber.m_shtData)
            ' m_iData is reset for every record; only a tag of 32767 overwrites it from the file.
            udtNumber.m_iData = -2147450882
            Select Case udtNumber.m_shtData
                ' A tag of -1 skips two bytes and reads a length-prefixed class name. The name
                ' decides which mudtNumberList slot takes the current mudtNumber; an unknown name
                ' ends the loop with an error message.
                Case -1
                    Seek(iFileNumber, Seek(iFileNumber) + 2)
                    Dim strDataType As String = GetDataType(iFileNumber)
                    Select Case strDataType
                        Case "CDataSen"
                            mudtNumberList.m_udtLine = mudtNumber
                        Case "CDataEnko"
                            mudtNumberList.m_udtCircle = mudtNumber
                        Case "CDataTen"
                            mudtNumberList.m_udtDot = mudtNumber
                        Case "CDataMoji"
                            mudtNumberList.m_udtText = mudtNumber
                        Case "CDataSolid"
                            mudtNumberList.m_udtSolid = mudtNumber
                        Case "CDataSunpou"
                            mudtNumberList.m_udtDimension = mudtNumber
                        Case "CDataBlock"
                            mudtNumberList.m_udtBlock = mudtNumber
                        Case Else
                            ReadDataList = "データ形式エラー。"
                            Exit For
                    End Select
                    ' The record then uses the value just registered, so the type lookup below
                    ' matches the slot assigned above.
                    udtNumber = mudtNumber
                    mudtNumber.CountNumber()
                ' A tag of 32767 is followed by a 32-bit value read into m_iData. Any other tag
                ' goes to the lookup unchanged.
                Case 32767
                    FileGet(iFileNumber, udtNumber.m_iData)
            End Select
            m_udtDrawOrder(i).m_iDataType = mudtNumberList.GetDataType(udtNumber)
            Select Case m_udtDrawOrder(i).m_iDataType
                ' Each case raises its per-type counter before reading, so the first line lands in
                ' slot 1. The order entry stores that slot so the draw passes can find the record
                ' again.
                Case DATA_LINE
                    iLineDataNumber += 1
                    m_udtLineData(iLineDataNumber).ReadLineData(iFileNumber)
                    m_udtDrawOrder(i).m_lDataTypeOrder = iLineDataNumber
                Case DATA_CIRCLE
                    iCircleDataNumber += 1
                    m_udtCircleData(iCircleDataNumber).ReadCircleData(iFileNumber)
                    m_udtDrawOrder(i).m_lDataTypeOrder = iCircleDataNumber
                Case DATA_DOT
                    iDotDataNumber += 1
                    m_udtDotData(iDotDataNumber).ReadDotData(iFileNumber)
                    m_udtDrawOrder(i).m_lDataTypeOrder = iDotDataNumber
                Case DATA_TEXT
                    iTextDataNumber += 1
                    m_udtTextData(iTextDataNumber).ReadTextData(iFileNumber)
                    m_udtDrawOrder(i).m_lDataTypeOrder = iTextDataNumber
                Case DATA_SOLID
                    iSolidDataNumber += 1
                    m_udtSolidData(iSolidDataNumber).ReadSolidData(iFileNumber)
                    m_udtDrawOrder(i).m_lDataTypeOrder = iSolidDataNumber
                Case DATA_DIMENSION
                    iDimensionDataNumber += 1
                    m_udtDimensionData(iDimensionDataNumber).ReadMeasureData(iFileNumber, iVerNo)
                    m_udtDrawOrder(i).m_lDataTypeOrder = iDimensionDataNumber
                Case DATA_BLOCK
                    iBlockDataNumber += 1
                    m_udtBlockData(iBlockDataNumber).ReadBlockData(iFileNumber)
                    m_udtDrawOrder(i).m_lDataTypeOrder = iBlockDataNumber
                ' An unrecognised type stops the loop, because the body length of an unknown
                ' record is not known and later bytes could not be aligned.
                Case Else
                    ReadDataList = "データエラー。"
                    Exit For
            End Select
            mudtNumber.CountNumber()
        Next

        ' These assignments trim each array to the records filled. They also run after an early
        ' Exit For, so records read before an error are kept.
        m_iLineDataNumber = iLineDataNumber
        m_iCircleDataNumber = iCircleDataNumber
        m_iDotDataNumber = iDotDataNumber
        m_iTextDataNumber = iTextDataNumber
        m_iDimensionDataNumber = iDimensionDataNumber
        m_iSolidDataNumber = iSolidDataNumber
        m_iBlockDataNumber = iBlockDataNumber
    End Function
    ''ブロック作成
    Public Sub DefineBlockReference(ByVal strName As String, ByRef udtJwwData As JwwFileData, Optional iPenColor As Integer = -1)
        ' Sends every record, in draw order, to its type's block-definition method with the block
        ' name, header and pen colour.
        Dim iIndex As Integer
        For i = 1 To UBound(m_udtDrawOrder)
            iIndex = m_udtDrawOrder(i).m_lDataTypeOrder
            Select Case m_udtDrawOrder(i).m_iDataType
                Case DATA_LINE
                    m_udtLineData(iIndex).DefineBlockReference(strName, udtJwwData.m_udtHeader, iPenColor)
                Case DATA_CIRCLE
                    ' The circle path is taken only when oblateness is exactly 1, the arc angle
                    ' exceeds 0.1 and the radius exceeds 0.5 in magnitude. Anything else goes to
                    ' the ellipse path; for example, a full circle of radius 0.4 is handled as an
                    ' ellipse.
                    If m_udtCircleData(iIndex).m_dOblateness = 1# And Math.Abs(m_udtCircleData(iIndex).m_dArcAngle) > 0.1 And Math.Abs(m_udtCircleData(iIndex).m_dRadius) > 0.5 Then
                        m_udtCircleData(iIndex).DefineBlockReference(strName, udtJwwData.m_udtHeader, iPenColor)
                    Else
                        m_udtCircleData(iIndex).DefineEllipseBlockReference(strName, udtJwwData.m_udtHeader, iPenColor)
                    End If
                Case DATA_DOT
                    m_udtDotData(iIndex).DefineBlockReference(strName, udtJwwData.m_udtHeader, iPenColor)
                Case DATA_TEXT
                    ' Text entries starting with "^@BM" are image references and add nothing here.
                    If Left$(m_udtTextData(iIndex).m_strString, 4) = "^@BM" Then

                    ElseIf (m_udtTextData(iIndex).m_udtObjAttribute.m_shtFlg And 32) <> 0 Then
                        ' Bit 32 of m_shtFlg selects this branch, but both branches make the same
                        ' call.
                        m_udtTextData(iIndex).DefineBlockReference(strName, udtJwwData.m_udtHeader, iPenColor)
                    Else
                        m_udtTextData(iIndex).DefineBlockReference(strName, udtJwwData.m_udtHeader, iPenColor)
                    End If

                Case DATA_SOLID
                    m_udtSolidData(iIndex).DefineBlockReference(strName, udtJwwData.m_udtHeader, iPenColor)
                Case DATA_DIMENSION
                    m_udtDimensionData(iIndex).DefineBlockReference(strName, udtJwwData.m_udtHeader, iPenColor)
                Case DATA_BLOCK
                    ' Blocks receive the whole file data rather than just the header, unlike the
                    ' other types.
                    m_udtBlockData(iIndex).DefineBlockReference(strName, udtJwwData, iPenColor)
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Works in three passes: solids first, then embedded images, then the remaining records in
    ''' draw order. Later passes are drawn over earlier ones.
    ''' </summary>
    Public Sub Draw(ByRef udtJwwData As JwwFileData, Optional iPenColor As Integer = -1)
        Dim iIndex As Integer
        Dim iFileNumber As Integer
        Dim strTempName As String = ""
        Dim strAppDirName As String = ""
        Dim strImageName As String = ""
        ' Solids are drawn here in array order, not draw order. DATA_SOLID has no case in the
        ' later loop, so no solid is drawn twice.
        For i = 1 To UBound(m_udtSolidData)
            m_udtSolidData(i).Draw(udtJwwData.m_udtHeader, iPenColor)
        Next
        ' Index 0 is unused, so a UBound above 0 means at least one image exists. Each image is
        ' written into a new temporary directory so DrawImage can find it by path.
        If 0 < UBound(udtJwwData.m_udtDrawData.m_udtImageData) Then
            iFileNumber = FreeFile()
            strTempName = GetTempFileName("")
            MkDir(strTempName)
            For i = 1 To UBound(udtJwwData.m_udtDrawData.m_udtImageData)
                ' Image i is saved as "i.bmp". One file number is reused, since each file is
                ' closed before the next opens.
                FileOpen(iFileNumber, strTempName & "\" & Format(i) & ".bmp", OpenMode.Binary)
                FilePut(iFileNumber, udtJwwData.m_udtDrawData.m_udtImageData(i).m_bytData)
                FileClose(iFileNumber)
            Next
        End If
        ' Only text entries whose string starts with "^@BM" are drawn as images, using the
        ' directory written above.
        For i = 1 To UBound(m_udtTextData)
            If Left$(m_udtTextData(i).m_strString, 4) = "^@BM" Then
                udtJwwData.m_udtDrawData.DrawImage(m_udtTextData(i), udtJwwData, strTempName, -1)
            End If
        Next
        ' The image text entries drawn above are skipped in this loop.
        For i = 1 To UBound(m_udtDrawOrder)
            iIndex = m_udtDrawOrder(i).m_lDataTypeOrder
            Select Case m_udtDrawOrder(i).m_iDataType
                Case DATA_LINE
                    m_udtLineData(iIndex).Draw(udtJwwData.m_udtHeader, iPenColor)
                Case DATA_CIRCLE
                    ' This uses the same circle-or-ellipse test as DefineBlockReference.
                    If m_udtCircleData(iIndex).m_dOblateness = 1# And Math.Abs(m_udtCircleData(iIndex).m_dArcAngle) > 0.1 And Math.Abs(m_udtCircleData(iIndex).m_dRadius) > 0.5 Then
                        m_udtCircleData(iIndex).Draw(udtJwwData.m_udtHeader, iPenColor)
                    Else
                        m_udtCircleData(iIndex).DrawEllipse(udtJwwData.m_udtHeader, iPenColor)
                    End If
                Case DATA_DOT
                    m_udtDotData(iIndex).Draw(udtJwwData.m_udtHeader, iPenColor)
                Case DATA_TEXT
                    If Left$(m_udtTextData(iIndex).m_strString, 4) = "^@BM" Then

                    ElseIf (m_udtTextData(iIndex).m_udtObjAttribute.m_shtFlg And 32) <> 0 Then
                        m_udtTextData(iIndex).DrawHText(udtJwwData.m_udtHeader, iPenColor)
                    Else
                        m_udtTextData(iIndex).DrawHText(udtJwwData.m_udtHeader, iPenColor)
                    End If
                Case DATA_DIMENSION
                    m_udtDimensionData(iIndex).DrawMeasure(udtJwwData.m_udtHeader, iPenColor)
                Case DATA_BLOCK
                    ' Blocks are inserted into the draw data, and iPenColor is not passed on to
                    ' them.
                    m_udtBlockData(iIndex).InsertZBlock(udtJwwData.m_udtDrawData)
            End Select
        Next
    End Sub
End Class
