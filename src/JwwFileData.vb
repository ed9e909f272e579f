'jwwファイルデータ
Public Class JwwFileData
    Public m_strFileName As String             'ファイル名
    Public m_udtHeader As JwwFileHeader             'ヘッダーデータ
    Public m_udtDrawData As JwwFileDrawData         '描画データ

    Public Sub New()
        MyBase.New()
        'データの初期化
        m_udtHeader = New JwwFileHeader
        m_udtDrawData = New JwwFileDrawData
        m_strFileName = ""
    End Sub

    ''' <summary>
    ''' Resets the file name and calls Initialize on the existing header and draw data instead of
    ''' replacing them.
    ''' </summary>
    Public Sub Initialize()
        m_strFileName = ""
        Call m_udtHeader.Initialize()
        Call m_udtDrawData.Initialize()
    End Sub

    ''' <summary>
    ''' JWWデータ読込み
    ''' </summary>
    ''' <param name="strFileName">読み込む対象ファイルのフルパス</param>
    Public Function ReadJwwData(ByRef strFileName As String) As Integer

        ' Result codes are 0 for success, -1 when the header reports version 0, and -2 for any
        ' version other than 351, 420, 600 or 700. A failure in the second header part or in the
        ' drawing data gives -3. Each error also shows a message box.
        ReadJwwData = 0
        Dim iRet As Integer
        Dim strErr As String = ""

        m_strFileName = strFileName

        'ファイルのオープン
        Dim iFileNumber As Integer
        iFileNumber = FreeFile()
        FileOpen(iFileNumber, strFileName, OpenMode.Binary)

        Try
            'ヘッダー読込み処理
            Dim iVerNo As Integer
            iVerNo = m_udtHeader.ReadHeader1(iFileNumber)
            ' Accepted versions fall through with no action; version-specific reading is decided
            ' later from m_udtHeader.m_iVerNo.
            Select Case iVerNo  '挙動に変化のないVer.はスルー
                Case 351
                Case 420
                Case 600
                Case 700
                Case 0
                    Call MsgBox("JWW形式エラー")
                    ReadJwwData = -1
                    Exit Function
                Case Else
                    Call MsgBox("このバージョンは、サポートしていません")
                    ReadJwwData = -2
                    Exit Function
            End Select
            iRet = m_udtHeader.ReadHeader2(iFileNumber)

            ' Layer names are prepared before drawing data is read, because the drawing methods
            ' build entity layer names from the header.
            Call m_udtHeader.SetLayerName()


            '描画データの読込み
            Select Case iRet
                Case 0

                    strErr = m_udtDrawData.ReadDrawData(iFileNumber, Me)
                Case Else
                    Call MsgBox("ヘッドデータ読込みエラー。")
                    ReadJwwData = -3
            End Select

            If (strErr <> "") Then
                Call MsgBox(strErr & vbCrLf)
                ReadJwwData = -3
            End If

        Finally
            ' Closes the file on every exit, including the Exit Function branches inside Try and
            ' any exception.
            FileClose(iFileNumber)
        End Try
    End Function
End Class
