' Drives a mark reader over a serial port from one form. Load fills the transfer-mode combo box
' and opens COM3, and each click of Button_Read runs a fixed sequence: reset the device, send
' three setup commands, request a read, then read the three-character timing mark count. That
' count goes to C_Mode or E_Series, chosen by the selected mode. Replies arrive one byte at a time
' through ReadByte, with Application.DoEvents between bytes. Failure paths report through
' Err_disp, and FormClosed closes the port, which ends any read still in progress.
Imports System.IO.Ports

Public Class Form1

    ' 制御コード
    Private Const ACK As String = ChrW(&H6)
    Private Const ENQ As String = ChrW(&H5)
    Private Const STX As String = ChrW(&H2)
    Private Const DLE As String = ChrW(&H10)
    Private Const DC3 As String = ChrW(&H13)
    Private Const CAN As String = ChrW(&H18)

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        With Combo_ModeSelect
            ' コンボボックスにアイテムを追加
            .Items.Clear()
            ' The order of these items matters: Button_Read_Click maps SelectedIndex 0 to C_Mode
            ' and indexes 1 to 4 to E_Series.
            .Items.Add("Cモード")
            .Items.Add("Eモード")
            .Items.Add("EAモード")
            .Items.Add("EDモード")
            .Items.Add("ESモード")
            ' デフォルトでCモードを選択
            .Text = Combo_ModeSelect.GetItemText(Combo_ModeSelect.Items(0))
        End With

        ' シリアルポート設定・オープン
        With SerialPort1
            ' Fixed line settings of 38400 baud, 7 data bits, no parity, two stop bits and RTS/CTS
            ' flow control; the 2000 ms timeouts turn a silent device into a TimeoutException in
            ' the read steps.
            .PortName = "COM3"
            .BaudRate = 38400
            .Parity = Parity.None
            .DataBits = 7
            .StopBits = StopBits.Two
            .Handshake = Handshake.RequestToSend
            .RtsEnable = True
            .ReadTimeout = 2000
            .WriteTimeout = 2000
            Try
                .Open()
            Catch ex As Exception
                ' If the port cannot be opened, the error dialog is shown and then the application
                ' is told to exit.
                Err_disp(0, "")
                Application.Exit()
                Exit Sub
            End Try
        End With

        ' テキストボックスを初期化
        Output_Text.Text = "コンボボックスから転送モードを選択し、" + vbCr + _
                           "OMR読み取りをクリックして下さい。"
    End Sub

    ''' <summary>
    ''' The button is disabled first because the read loops call DoEvents, which would otherwise let
    ''' a second click start another sequence over the same port.
    ''' </summary>
    Private Sub Button_Read_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Read.Click
        Dim Response    As String = ""
        Dim TMValue     As String = ""
        Dim Mode        As String = ""

        ' ボタンを押下不可に設定
        Button_Read.Enabled = False

        ' シリアルポートが開かれているかDSR/CTSチェック
        If SerialPort1.IsOpen = True Then
            ' Both DSR and CTS must be held by the device; either one missing is reported as code
            ' 0, the same as a closed port.
            If SerialPort1.DsrHolding = False Then
                Err_disp(0, "")
                Exit Sub
            End If
            If SerialPort1.CtsHolding = False Then
                Err_disp(0, "")
                Exit Sub
            End If
        Else
            Err_disp(0, "")
            Exit Sub
        End If


        ' ① 端末初期化指令
        Try
            ' The reset command must be answered with a single ACK byte before any other command
            ' is sent.
            SerialPort1.Write(CAN + ControlChars.Cr)
            Response = Chr(SerialPort1.ReadByte)
        Catch ex As TimeoutException
            Err_disp(3, "")
            Exit Sub
        End Try

        If Response <> ACK Then                                              ' ACKを返送してきたか
            Err_disp(1, "")
            Exit Sub
        End If

        ' ②読み取り設定
        Try
            ' These three setup commands are written back to back, and no reply to them is read.
            SerialPort1.Write(DC3 + "12" + ControlChars.Cr)                 ' マーク読み取り ステータス設定
            SerialPort1.Write(DLE + "T" + ControlChars.Cr)                  ' ユニット固有設定
            SerialPort1.Write(STX + "2" + ControlChars.Cr)                  ' インターフェイス設定
        Catch ex As TimeoutException
            Err_disp(3, "")
            Exit Sub
        End Try

        ' ③実読み取り指令
        Try
            SerialPort1.Write("?" + ControlChars.Cr)                        ' 読み取り指令
            ' The read command answers with one status character; only "0" lets the sequence go
            ' on, and any other character is passed to Err_disp and shown in the dialog.
            Response = Chr(SerialPort1.ReadByte)        ' 読み取りステータス受信

            If Response <> "0" Then                     ' 読み取りステータスは「0」か
                Err_disp(2, Response)
                Exit Sub
            End If

            SerialPort1.Write(ENQ + "T" + ControlChars.Cr)                  ' タイミングマーク数読み取り指令
            Do
                ' DoEvents keeps the form responsive while bytes arrive, which is also what lets
                ' the window be closed during a read.
                Application.DoEvents()
                ' A silent reader ends the loop with a TimeoutException after the 2000 ms ReadTimeout.
                TMValue = TMValue + Chr(SerialPort1.ReadByte)   ' タイミングマーク数読み取り
            Loop Until TMValue.Length = 3            ' データが3byteあるか
            ' The raw three characters are kept as a string, for example "012", because C_Mode and
            ' E_Series put them into their commands as they are and use Val of them (12 here) as
            ' the column count.
            Output_Text.Text = "ﾀｲﾐﾝｸﾞﾏｰｸ数：" + TMValue + vbCrLf
        Catch ex As TimeoutException
            Err_disp(3, "")
            Exit Sub
        Catch ex As InvalidOperationException
            ' The window was closed during the read, and FormClosed closed the port.
            Exit Sub
        End Try

        ' コンボボックスで選択されている転送モード
        Mode = Combo_ModeSelect.SelectedIndex
        ' SelectedIndex is stored in a String and converted back for the comparison; any index
        ' outside 0 to 4, such as -1 when nothing is selected, reaches Case Else.
        Select Case Mode
            Case 0    ' Cモード
                C_Mode(TMValue)
            Case 1, 2, 3, 4 ' Eモード
                ' Mode is passed on as text, and E_Series converts it again with Val to pick the
                ' command.
                E_Series(TMValue, Mode)
            Case Else
                Err_disp(99, "")
                Exit Sub
        End Select

        ' ボタンを押下可に設定
        Button_Read.Enabled = True

    End Sub

    ''' <summary>
    ''' The whole reply is collected as three characters per column; with TMCount "012" the loop
    ''' stops at 36 characters, and nothing in it is split apart.
    ''' </summary>
    Private Sub C_Mode(ByVal TMCount As String)
        Dim TMDataTmp   As String = ""

        Try
            ' The command is built from "001" and the three-character count as it was received.
            SerialPort1.Write(DLE + "C" + "001" + TMCount + ControlChars.Cr)  ' データ読み取り(Cモード)
            Do
                Application.DoEvents()
                TMDataTmp = TMDataTmp + Chr(SerialPort1.ReadByte)
            Loop Until TMDataTmp.Length = 3 * Val(TMCount)          ' データが3byteあるか
            Output_Text.Text = Output_Text.Text + "Cモード：" + TMDataTmp + vbCrLf
        Catch ex As TimeoutException
            Err_disp(3, "")
        Catch ex As InvalidOperationException
            ' The window was closed during the read, and FormClosed closed the port.
        End Try
    End Sub

    ''' <summary>
    ''' Writes the command for the chosen E mode after printing its header, then splits the reply at
    ''' carriage returns. E, EA and ED each take one CR-terminated field per column, and ES takes
    ''' two fields per column.
    ''' </summary>
    Private Sub E_Series(ByVal TMCount As String, ByVal Mode As String)
        Dim DataRL      As Integer = 0
        Dim cntr        As Integer = 0
        Dim EMdStr      As String = ""
        Dim TmpString() As String
        Dim PairString(,) As String

        Try
            Select Case Val(Mode)
                Case 1      ' Eモード
                    Output_Text.Text = Output_Text.Text + "Eモード：" + vbCrLf
                    SerialPort1.Write(DLE + "E" + "001" + TMCount + ControlChars.Cr)  ' データ読み取り(Eモード)
                Case 2      ' EAモード
                    Output_Text.Text = Output_Text.Text + "EAモード：" + vbCrLf
                    SerialPort1.Write(DLE + "EA" + "001" + TMCount + ControlChars.Cr)  ' データ読み取り(EAモード)
                Case 3      ' EDモード
                    Output_Text.Text = Output_Text.Text + "EDモード：" + vbCrLf
                    SerialPort1.Write(DLE + "ED" + "001" + TMCount + ControlChars.Cr)  ' データ読み取り(EDモード)
                Case 4      ' ESモード
                    Output_Text.Text = Output_Text.Text + "ESモード：" + vbCrLf
                    SerialPort1.Write(DLE + "ES" + "001" + TMCount + ControlChars.Cr)  ' データ読み取り(ESモード)
                Case Else
                    Err_disp(99, "")
                    Exit Sub
            End Select

            Select Case Val(Mode)
                Case 1, 2, 3
                    ' ReDim gives an upper bound equal to the count, so there is one spare element
                    ' beyond the columns used.
                    ReDim TmpString(CInt(Val(TMCount)))             ' 転送マーク数分配列確保
                    Do
                        Application.DoEvents()
                        EMdStr = EMdStr + Chr(SerialPort1.ReadByte)    ' 1byteデータ読み込み
                        DataRL = InStr(EMdStr, ControlChars.Cr)                 ' crは来たか
                        If DataRL <> 0 Then                                     ' crがあった場合欄目データ作成
                            ' Left keeps the CR in the field; for "AB"+CR+"C", InStr gives 3, the
                            ' field becomes "AB"+CR and "C" stays buffered for the next column.
                            TmpString(cntr) = Microsoft.VisualBasic.Left(EMdStr, DataRL)
                            ' Because the field already ends in CR, appending vbLf gives each line
                            ' a CR LF ending; Format(cntr + 1, "000") numbers lines from "001".
                            Output_Text.Text = Output_Text.Text + Format(cntr + 1, "000") + "欄目：" + TmpString(cntr) + vbLf
                            EMdStr = Mid(EMdStr, DataRL + 1)
                            cntr = cntr + 1
                        End If
                    Loop Until cntr = Val(TMCount)
                Case 4
                    ' The first dimension holds the two fields of a column at indexes 0 and 1, and
                    ' the second holds the columns.
                    ReDim PairString(1, CInt(Val(TMCount)))         ' 転送マーク数分2次元配列確保
                    Dim FieldIndex As Integer = 0
                    Do
                        Application.DoEvents()
                        EMdStr = EMdStr + Chr(SerialPort1.ReadByte)
                        ' In ESモード each column arrives as two CR-terminated fields; FieldIndex
                        ' says which one is awaited, and the column is shown only after the second.
                        If FieldIndex = 0 Then
                            DataRL = InStr(EMdStr, ControlChars.Cr)
                            If DataRL <> 0 Then
                                PairString(FieldIndex, cntr) = Microsoft.VisualBasic.Left(EMdStr, DataRL)
                                EMdStr = Mid(EMdStr, DataRL + 1)
                                FieldIndex = 1
                            End If
                        ElseIf FieldIndex = 1 Then
                            DataRL = InStr(EMdStr, ControlChars.Cr)
                            If DataRL <> 0 Then
                                PairString(FieldIndex, cntr) = Microsoft.VisualBasic.Left(EMdStr, DataRL)
                                EMdStr = Mid(EMdStr, DataRL + 1)
                                ' The two fields are joined with their CRs kept, so each ES column
                                ' prints as two lines under one number.
                                Output_Text.Text = Output_Text.Text + Format(cntr + 1, "000") + "欄目：" + PairString(0, cntr) + PairString(1, cntr) + vbLf
                                FieldIndex = 0
                                cntr = cntr + 1
                            End If
                        Else
                            ' FieldIndex is only ever set to 0 or 1 above, so this branch is not
                            ' reached by the code shown.
                            Err_disp(99, "")
                            Exit Sub
                        End If
                    Loop Until cntr = Val(TMCount)
                Case Else
                    Err_disp(99, "")
            End Select

        Catch ex As TimeoutException
            ' A timeout ends the transfer with any columns already received left in the text box,
            ' until Err_disp overwrites its text.
            Err_disp(3, "")
        Catch ex As InvalidOperationException
            ' The window was closed during the read, and FormClosed closed the port.
        End Try
    End Sub

    ''' <summary>
    ''' This re-enables Button_Read, so every early exit from Button_Read_Click but the one for a
    ''' closed window depends on calling it first.
    ''' </summary>
    Private Sub Err_disp(ByVal errcode As Integer, ByVal Response As String)
        ' サンプルのためエラー処理未実施。MessageBox表示のみ
        Select Case errcode
            ' Code 0 covers a port that cannot be opened or is closed, and missing DSR or CTS.
            Case 0
                MessageBox.Show("本機の電源が投入されていないか," + vbCr + "通信ケーブルが接続されていません!!", "SR-450ｻﾝﾌﾟﾙﾌﾟﾛｸﾞﾗﾑ-1", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Case 1
                MessageBox.Show("初期化失敗!!", "SR-450ｻﾝﾌﾟﾙﾌﾟﾛｸﾞﾗﾑ-1", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Case 2
                MessageBox.Show("エラーが発生しました!!" + vbCr + "読み取りステータス＝" + Response, "SR-450ｻﾝﾌﾟﾙﾌﾟﾛｸﾞﾗﾑ-1", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Case 3
                ' Unlike the other codes, a timeout shows no dialog and replaces the whole text
                ' box, dropping any partial output.
                Output_Text.Text = "タイムアウト"
            Case Else
                MessageBox.Show("予期せぬエラー", "SR-450ｻﾝﾌﾟﾙﾌﾟﾛｸﾞﾗﾑ-1", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Select

        ' ボタンを押下可に設定
        Button_Read.Enabled = True
    End Sub

    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Closing the port makes a ReadByte still waiting in a read loop raise
        ' InvalidOperationException, which those loops catch and then leave.
        SerialPort1.Close()
    End Sub

End Class
