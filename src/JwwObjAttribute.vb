''' <summary>
''' Holds the attribute record shared by JWW objects (group, pen style, color, width, layer, group
''' layer and a flag) and converts it into ZWCAD display settings. ReadObjAttributeData must fill
''' the fields first; ColorIndex, GetLineStyle and GetLineWeight then each map one field to a color
''' index, a linetype name or a line weight.
''' </summary>
Public Structure JwwObjAttribute
    Dim m_iGroup As Integer
    Dim m_bytePenStyle As Byte
    Dim m_shtPenColor As Short
    Dim m_shtPenWidth As Short
    Dim m_shtLayer As Short
    Dim m_shtGLayer As Short
    Dim m_shtFlg As Short

    ''' <summary>
    ''' Each FileGet reads as many bytes as its field's type holds, so the order and types of these
    ''' fields fix how the record is laid out in the file.
    ''' </summary>
    Public Sub ReadObjAttributeData(ByRef iFileNumber As Integer)
        FileGet(iFileNumber, m_iGroup)
        FileGet(iFileNumber, m_bytePenStyle)
        FileGet(iFileNumber, m_shtPenColor)
        FileGet(iFileNumber, m_shtPenWidth)
        FileGet(iFileNumber, m_shtLayer)
        FileGet(iFileNumber, m_shtGLayer)
        FileGet(iFileNumber, m_shtFlg)
    End Sub

    ''' <summary>
    ''' Pen colors 1 to 10 and 100 to 116 go through the table, e.g. 5 gives 212; 117 to 132 give
    ''' 254, 133 to 356 give 0, and any other value leaves the function's default of 0.
    ''' </summary>
    Function ColorIndex() As Integer


        Select Case m_shtPenColor
            Case 1
                ColorIndex = 4
            Case 2
                ColorIndex = 7
            Case 3
                ColorIndex = 3
            Case 4
                ColorIndex = 2
            Case 5
                ColorIndex = 212
            Case 6
                ColorIndex = 5
            Case 7
                ColorIndex = 84
            Case 8
                ColorIndex = 1
            Case 9
                ColorIndex = 213
            Case 10
                ColorIndex = 254
            Case 100
                ColorIndex = 0
            Case 101
                ColorIndex = 0
            Case 102
                ColorIndex = 1
            Case 103
                ColorIndex = 3
            Case 104
                ColorIndex = 5
            Case 105
                ColorIndex = 2
            Case 106
                ColorIndex = 6
            Case 107
                ColorIndex = 4
            Case 108
                ColorIndex = 7
            Case 109
                ColorIndex = 222
            Case 110
                ColorIndex = 153
            Case 111
                ColorIndex = 30
            Case 112
                ColorIndex = 103
            Case 113
                ColorIndex = 150
            Case 114
                ColorIndex = 232
            Case 115
                ColorIndex = 254
            Case 116
                ColorIndex = 253
        End Select

        If m_shtPenColor >= 117 And m_shtPenColor <= 132 Then
            ColorIndex = 254
        End If

        If m_shtPenColor >= 133 And m_shtPenColor <= 356 Then
            ColorIndex = 0
        End If

    End Function

    ''' <summary>
    ''' Byte values 1 to 9 map to named linetypes, some sharing a name (5 and 6 both give CENTER2);
    ''' 0 and anything above 9 give DASHED.
    ''' </summary>
    Function GetLineStyle() As String

        Select Case m_bytePenStyle
            Case 1
                GetLineStyle = "CONTINUOUS"
            Case 2
                GetLineStyle = "HIDDEN2"
            Case 3
                GetLineStyle = "DASHED"
            Case 4
                GetLineStyle = "DASHED2"
            Case 5
                GetLineStyle = "CENTER2"
            Case 6
                GetLineStyle = "CENTER2"
            Case 7
                GetLineStyle = "PHANTOM2"
            Case 8
                GetLineStyle = "PHANTOM2"
            Case 9
                GetLineStyle = "HIDDEN2"
            Case Else
                GetLineStyle = "DASHED"
        End Select

    End Function

    ''' <summary>
    ''' Pen colors 0 to 9 give 25 and 100 to 356 give 50, in hundredths of a millimetre; other
    ''' values return Nothing, which for an Integer is 0.
    ''' </summary>
    Function GetLineWeight() As Integer
        If m_shtPenColor >= 0 And m_shtPenColor <= 9 Then
            Return 25
        ElseIf m_shtPenColor >= 100 And m_shtPenColor <= 356 Then
            Return 50
        End If
        Return Nothing
    End Function

End Structure
