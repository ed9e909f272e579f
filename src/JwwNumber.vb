''' <summary>
''' Counts objects of one kind in a two-part number: a Short that climbs from Short.MinValue and,
''' once it saturates, an Integer that keeps counting. JwwNumberList keeps one such counter per
''' object kind, and GetDataType finds which kind a given number belongs to by comparing it with
''' each kind's current value.
''' </summary>
Public Structure JwwNumber
    Dim m_shtData As Short
    Dim m_iData As Integer

    Public Sub initialize()
        m_shtData = Short.MinValue
        m_iData = -2147450882
    End Sub

    ''' <summary>
    ''' Starting from MinValue, calls step m_shtData up to -2; the next call sets it to
    ''' Short.MaxValue and adds 1 to m_iData, and every later call only adds to m_iData. Values from
    ''' -1 to 32766 are left unchanged.
    ''' </summary>
    Public Sub CountNumber()

        Select Case m_shtData
            Case Short.MinValue To -3

                m_shtData += 1
                m_iData += 0

            Case -2, Short.MaxValue

                '-1 の割り当て個数に達した時
                m_shtData = Short.MaxValue
                '32767 の割り当て個数を1増やす。
                m_iData += 1

        End Select

    End Sub

End Structure

Public Class JwwNumberList
    Public m_udtLine As JwwNumber
    Public m_udtCircle As JwwNumber
    Public m_udtDot As JwwNumber
    Public m_udtText As JwwNumber
    Public m_udtSolid As JwwNumber
    Public m_udtDimension As JwwNumber
    Public m_udtBlock As JwwNumber
    Public m_udtList As JwwNumber

    Public Sub New()
        initialize()
    End Sub

    Public Sub initialize()
        m_udtLine.initialize()
        m_udtCircle.initialize()
        m_udtDot.initialize()
        m_udtText.initialize()
        m_udtSolid.initialize()
        m_udtDimension.initialize()
        m_udtBlock.initialize()
        m_udtList.initialize()
    End Sub

    Public Function GetDataType(ByVal udtNumber As JwwNumber) As Integer
        ' Once the Short part is saturated only m_iData is compared, otherwise only m_shtData.
        ' When two kinds hold the same value the first in the listed order wins, no match returns
        ' 0, and m_udtList is not among the compared counters.
        If udtNumber.m_shtData = Short.MaxValue Then

            Select Case udtNumber.m_iData
                Case m_udtLine.m_iData
                    GetDataType = DATA_LINE
                Case m_udtCircle.m_iData
                    GetDataType = DATA_CIRCLE
                Case m_udtDot.m_iData
                    GetDataType = DATA_DOT
                Case m_udtText.m_iData
                    GetDataType = DATA_TEXT
                Case m_udtSolid.m_iData
                    GetDataType = DATA_SOLID
                Case m_udtDimension.m_iData
                    GetDataType = DATA_DIMENSION
                Case m_udtBlock.m_iData
                    GetDataType = DATA_BLOCK
                Case Else
                    GetDataType = 0
            End Select
        Else
            Select Case udtNumber.m_shtData
                Case m_udtLine.m_shtData
                    GetDataType = DATA_LINE
                Case m_udtCircle.m_shtData
                    GetDataType = DATA_CIRCLE
                Case m_udtDot.m_shtData
                    GetDataType = DATA_DOT
                Case m_udtText.m_shtData
                    GetDataType = DATA_TEXT
                Case m_udtSolid.m_shtData
                    GetDataType = DATA_SOLID
                Case m_udtDimension.m_shtData
                    GetDataType = DATA_DIMENSION
                Case m_udtBlock.m_shtData
                    GetDataType = DATA_BLOCK
                Case Else
                    GetDataType = 0
            End Select
        End If

    End Function

End Class
