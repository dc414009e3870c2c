' Stand-in for the optical mark reader on COM3: a console program for the other end of the line
' (socat's EXEC), reading commands up to CR from standard input and answering on standard output.
' The sheet is the text file named on the command line: one line per timing mark, one character
' per bubble, '1' marked and '0' blank, up to 12 bubbles. The transfer formats are this stand-in's
' own plain ones.
Module OmrReader

    Private Const ACK As Byte = &H6
    Private Const ENQ As String = ChrW(&H5)
    Private Const DLE As String = ChrW(&H10)
    Private Const CAN As String = ChrW(&H18)

    Private Output As IO.Stream
    Private Sheet() As String

    Sub Main(ByVal Args() As String)
        Dim Input As IO.Stream = Console.OpenStandardInput()
        Dim Command As String = ""
        Dim Received As Integer

        Output = Console.OpenStandardOutput()
        Do
            Received = Input.ReadByte()
            If Received < 0 Then Exit Do
            If Received = 13 Then
                Answer(Command, Args(0))
                Command = ""
            Else
                Command = Command + ChrW(Received)
            End If
        Loop
    End Sub

    Private Sub Answer(ByVal Command As String, ByVal SheetFile As String)
        Dim Mode As String
        Dim Rows As Integer
        Dim Reply As String = ""

        If Command = CAN Then
            Output.WriteByte(ACK)
        ElseIf Command = "?" Then
            ' The sheet is read when the read command comes; no file means no sheet in the hopper.
            If IO.File.Exists(SheetFile) Then
                Sheet = IO.File.ReadAllLines(SheetFile)
                Send("0")
            Else
                Sheet = Nothing
                Send("1")
            End If
        ElseIf Command = ENQ + "T" AndAlso Sheet IsNot Nothing Then
            Send(Format(Sheet.Length, "000"))
        ElseIf Command.StartsWith(DLE) AndAlso Command.Length > 7 AndAlso Sheet IsNot Nothing Then
            ' DLE mode "001" nnn: rows 1 to nnn in that mode.
            Mode = Mid(Command, 2, Command.Length - 7)
            Rows = Math.Min(Val(Right(Command, 3)), Sheet.Length)
            For Row As Integer = 0 To Rows - 1
                Reply = Reply + Transfer(Mode, Sheet(Row).Trim().PadRight(12, "0"c))
            Next
            Send(Reply)
        End If
        Output.Flush()
    End Sub

    Private Function Transfer(ByVal Mode As String, ByVal Bubbles As String) As String
        Dim Marked As New Collections.Generic.List(Of Integer)

        For Bubble As Integer = 1 To 12
            If Mid(Bubbles, Bubble, 1) = "1" Then Marked.Add(Bubble)
        Next
        Select Case Mode
            Case "C"
                Return Convert.ToInt32(Bubbles, 2).ToString("X3")
            Case "E"
                Return Bubbles + ControlChars.Cr
            Case "EA"
                Return String.Join("", Marked.ConvertAll(Function(Bubble) ChrW(AscW("A") + Bubble - 1))) + ControlChars.Cr
            Case "ED"
                Return String.Join(",", Marked) + ControlChars.Cr
            Case "ES"
                Return Left(Bubbles, 6) + ControlChars.Cr + Mid(Bubbles, 7) + ControlChars.Cr
        End Select
        Return ""
    End Function

    Private Sub Send(ByVal Text As String)
        Dim Bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(Text)
        Output.Write(Bytes, 0, Bytes.Length)
    End Sub

End Module
