' Each test runs the program's own Form1 against a reader on COM3 in the working directory: socat
' links COM3 to a pseudo-terminal and runs the reader (the stand-in, or a faulty one played by a
' shell command) on its other end. Message boxes are read and closed by a timer.
Public Class Form1Tests
    Implements IDisposable

    Private Const ReaderOff As String = "本機の電源が投入されていないか," + vbCr + "通信ケーブルが接続されていません!!"

    Private Reader As Process
    Private Window As Form1
    Private Messages As New List(Of String)
    Private WithEvents MessageTimer As New Timer With {.Interval = 100}

    ' Address is socat's: EXEC runs the stand-in itself, SYSTEM a shell command.
    Private Sub StartReader(ByVal Address As String)
        Reader = Process.Start("socat", "pty,link=COM3,raw,echo=0 """ + Address + """")
        Do Until IO.File.Exists("COM3")
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    Private Sub StopReader()
        Reader.Kill()
        Reader.WaitForExit()
        IO.File.Delete("COM3")
    End Sub

    Private Sub Open(ByVal ParamArray Sheet() As String)
        IO.File.WriteAllLines("sheet.txt", Sheet)
        StartReader("EXEC:mono OmrReader.exe sheet.txt")
        Show()
    End Sub

    ' Shows Form1 as the program does; a message box from its Load is read and closed.
    Private Sub Show()
        Window = New Form1()
        MessageTimer.Start()
        Window.Show()
        MessageTimer.Stop()
    End Sub

    ' Clicks OMR読み取り in the given mode and returns the output text.
    Private Function Read(ByVal Mode As Integer) As String
        Window.Combo_ModeSelect.SelectedIndex = Mode
        MessageTimer.Start()
        Window.Button_Read.PerformClick()
        MessageTimer.Stop()
        Return Window.Output_Text.Text
    End Function

    Private Sub MessageTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles MessageTimer.Tick
        For Each Box As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Box.GetType().Name = "MessageBoxForm" Then
                Messages.Add(Box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Box))
                Box.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Window IsNot Nothing Then Window.Close()
        If Reader IsNot Nothing AndAlso Not Reader.HasExited Then StopReader()
    End Sub

    <Fact>
    Public Sub StartOffersTheFiveModesWithCChosen()
        Open("1")
        Assert.Equal({"Cモード", "Eモード", "EAモード", "EDモード", "ESモード"}, Window.Combo_ModeSelect.Items.Cast(Of String)())
        Assert.Equal(0, Window.Combo_ModeSelect.SelectedIndex)
        Assert.StartsWith("コンボボックスから転送モードを選択し、", Window.Output_Text.Text)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub ReadsASheetInCMode()
        Open("101000000001", "010000000010")
        Assert.Equal("ﾀｲﾐﾝｸﾞﾏｰｸ数：002" + vbCrLf + "Cモード：A01402" + vbCrLf, Read(0))
        Assert.True(Window.Button_Read.Enabled)
    End Sub

    <Theory>
    <InlineData(1, "Eモード：", "101000000001", "010000000010")>
    <InlineData(2, "EAモード：", "ACL", "BK")>
    <InlineData(3, "EDモード：", "1,3,12", "2,11")>
    Public Sub ReadsASheetOneLinePerRowInEEAAndEDMode(ByVal Mode As Integer, ByVal Heading As String, ByVal Row1 As String, ByVal Row2 As String)
        Open("101000000001", "010000000010")
        Assert.Equal("ﾀｲﾐﾝｸﾞﾏｰｸ数：002" + vbCrLf + Heading + vbCrLf +
                     "001欄目：" + Row1 + vbCrLf + "002欄目：" + Row2 + vbCrLf, Read(Mode))
        Assert.True(Window.Button_Read.Enabled)
    End Sub

    <Fact>
    Public Sub ReadsASheetInESModeBothFieldsOnOneLine()
        Open("101000000001", "010000000010")
        Assert.Equal("ﾀｲﾐﾝｸﾞﾏｰｸ数：002" + vbCrLf + "ESモード：" + vbCrLf +
                     "001欄目：101000" + vbCr + "000001" + vbCrLf + "002欄目：010000" + vbCr + "000010" + vbCrLf, Read(4))
        Assert.True(Window.Button_Read.Enabled)
    End Sub

    <Fact>
    Public Sub ClosingTheWindowDuringAReadEndsTheRead()
        Open("1")
        ' Closed by the first DoEvents of the read, while it waits for the timing-mark count.
        Window.BeginInvoke(New MethodInvoker(AddressOf Window.Close))
        Read(0)
        Assert.True(Window.IsDisposed)
        Assert.Empty(Messages)
    End Sub

    ' The error paths: each shows its message and leaves the button usable.

    <Fact>
    Public Sub NoReaderAtTheStartShowsReaderOff()
        Show()
        Assert.Equal({ReaderOff}, Messages)
    End Sub

    <Fact>
    Public Sub ReaderGoneBeforeAReadShowsReaderOff()
        Open("1")
        StopReader()
        Read(0)
        Assert.Equal({ReaderOff}, Messages)
        Assert.True(Window.Button_Read.Enabled)
    End Sub

    <Fact>
    Public Sub SilentReaderTimesOut()
        StartReader("SYSTEM:cat >/dev/null")
        Show()
        Assert.Equal("タイムアウト", Read(0))
        Assert.Empty(Messages)
        Assert.True(Window.Button_Read.Enabled)
    End Sub

    <Theory>
    <InlineData("SYSTEM:head -c 2 >/dev/null; printf N; cat >/dev/null", "初期化失敗!!")>
    <InlineData("EXEC:mono OmrReader.exe missing.txt", "エラーが発生しました!!" + vbCr + "読み取りステータス＝1")>
    Public Sub ResetNotAcknowledgedOrReadStatusNotZeroIsShown(ByVal Address As String, ByVal Message As String)
        StartReader(Address)
        Show()
        Read(0)
        Assert.Equal({Message}, Messages)
        Assert.True(Window.Button_Read.Enabled)
    End Sub

End Class
