Imports System.Net.Sockets
Imports System.Text
Imports System.Diagnostics
Imports System.IO


Public Class Popcontrpl
    Private TcpCl As TcpClient
    Private Strm As NetworkStream
    Private Enc As Encoding = Encoding.ASCII
    ''' <summary>
    ''' PopStart must be True before ReadStart runs, because ReadData fails at once when it is
    ''' False, and clearing it from another thread cancels any pending read. PStop is the reply
    ''' channel from event handlers: ReadStart spins until it becomes nonzero, where 1 skips all
    ''' messages, 2 fetches the full message, 9 deletes it, 100 stops the loop, and other nonzero
    ''' values move on.
    ''' </summary>
    Public PopStart As Boolean, PStop As Integer
    Public PopServer As String, StmpServer As String
    Public UserName As String, PassWard As String, MailAdress As String
    Public Delegate Sub PopEvent(ByVal Data As String)
    Public Event PopMsg As PopEvent
    Public Event PopError As PopEvent
    Public Event PopEnd As PopEvent
    Public Event SendMsgCnt As PopEvent
    Public Event SendMsgTop As PopEvent
    Public Event SendMsg As PopEvent

    ''' <summary>
    ''' Runs a whole POP3 session on port 110 and blocks the calling thread throughout. Every
    ''' failure ends through EndRu, which closes the connection and raises PopError; a normal QUIT
    ''' ends through EndRu2.
    ''' </summary>
    Public Sub ReadStart()
        Try
            Dim Redata As String = ""
            If Trim(PopServer) = "" Then EndRu("サーバがありません") : Exit Sub
            TcpCl = New TcpClient()
            With TcpCl
                .Connect(PopServer, 110)
                Strm = .GetStream()
            End With
            Threading.Thread.Sleep(30)
            RaiseEvent PopMsg("接続開始")
            ' Reads the server greeting before any command is sent. It must end in CRLF and
            ' contain "+OK".
            If Not ReadData(Redata, 10000, vbCrLf) Then EndRu("接続失敗") : Exit Sub
            RaiseEvent PopMsg("ユーザー認証中")

            Dim buf() As Byte
            buf = Enc.GetBytes("USER " & UserName & vbCrLf)
            Strm.Write(buf, 0, buf.Length)
            If Not ReadData(Redata, 10000, vbCrLf) Then EndRu("ユーザー認証失敗") : Exit Sub
            RaiseEvent PopMsg("パスワード認証中")

            buf = Enc.GetBytes("PASS " & PassWard & vbCrLf)
            Strm.Write(buf, 0, buf.Length)
            If Not ReadData(Redata, 10000, vbCrLf) Then EndRu("パスワード認証失敗") : Exit Sub
            RaiseEvent PopMsg("ログイン成功")

            buf = Enc.GetBytes("STAT" & vbCrLf)
            Strm.Write(buf, 0, buf.Length)
            If Not ReadData(Redata, 10000, vbCrLf) Then EndRu("メールが取得できません") : Exit Sub
            Dim M() As String = Split(Redata, " ")
            ' A STAT reply such as "+OK 3 1200" splits into three parts, so M(1) is "3". A reply
            ' without a space gives one part and is rejected.
            If M.Length = 0 Or M.Length = 1 Then EndRu("メールカウント異常") : Exit Sub
            Dim Count As Long = Val(M(1)), I As Long
            PStop = 0
            RaiseEvent SendMsgCnt(M(1))
            ' Busy-waits until a SendMsgCnt handler sets PStop, so that handler or another thread
            ' must set it or this thread never returns.
            Do
            Loop Until PStop

            If PStop <> 1 Then
                For I = 1 To Count
                    SubRu.NowMIndex = I
                    RaiseEvent PopMsg(I.ToString & " / " & Count.ToString & "受信中")
                    Dim OKm As Boolean = False
                    ' Gml holds the message numbers to fetch in full. A 0 entry matches the last
                    ' message, so with Count = 5 and Gml = {0}, only message 5 is marked.
                    For D As Long = 0 To SubRu.Gml.Length - 1
                        If Count = I AndAlso SubRu.Gml(D) = 0 Then OKm = True
                        If I = SubRu.Gml(D) Then OKm = True
                    Next

                    ' If Gml is empty, every message gets "TOP n 1", which returns the headers
                    ' plus one body line. If Gml is not empty, unmarked messages are skipped with
                    ' no request or event.
                    If OKm OrElse SubRu.Gml.Length = 0 Then
                        If OKm Then
                            buf = Enc.GetBytes("RETR " & I.ToString & vbCrLf)
                        Else
                            buf = Enc.GetBytes("TOP " & I.ToString & " 1" & vbCrLf)
                        End If
                        Strm.Write(buf, 0, buf.Length)
                        ' Multi-line replies end with a line holding only ".", so the read waits
                        ' for CRLF "." CRLF.
                        If Not ReadData(Redata, 10000, vbCrLf & "." & vbCrLf) Then EndRu("受信失敗") : Exit Sub
                        ' PStop is cleared before the events are raised so that the handlers' new
                        ' choice is what ends the wait below.
                        PStop = 0
                        If OKm Then RaiseEvent SendMsg(Redata)
                        RaiseEvent SendMsgTop(Redata)
                        Do
                        Loop Until PStop
                        Select Case PStop
                            Case 2
                                RaiseEvent PopMsg(I.ToString & "読み込み中")
                                buf = Enc.GetBytes("RETR " & I.ToString & vbCrLf)
                                Strm.Write(buf, 0, buf.Length)
                                If Not ReadData(Redata, 10000, vbCrLf & "." & vbCrLf) Then EndRu("読み込み失敗") : Exit Sub
                                RaiseEvent SendMsg(Redata)
                            Case 9
                                RaiseEvent PopMsg(I.ToString & "削除中")
                                buf = Enc.GetBytes("DELE " & I.ToString & vbCrLf)
                                Strm.Write(buf, 0, buf.Length)
                                If Not ReadData(Redata, 10000, vbCrLf) Then EndRu("削除失敗") : Exit Sub
                            Case 100
                                Exit For
                        End Select
                    End If
                Next
            End If
            RaiseEvent PopMsg("切断中")
            buf = Enc.GetBytes("QUIT" & vbCrLf)
            Strm.Write(buf, 0, buf.Length)
            If Not ReadData(Redata, 10000, vbCrLf) Then EndRu("終了失敗") : Exit Sub
            EndRu2()
        Catch ex As Exception
            EndRu("例外エラー")
        End Try
    End Sub

    ''' <summary>
    ''' Both Close calls are wrapped separately so that a failure or a Nothing stream cannot stop
    ''' the socket from closing or the event from being raised.
    ''' </summary>
    Private Sub EndRu(ByVal Msg As String)
        Try
            Strm.Close()
        Catch ex As Exception
        End Try
        Try
            TcpCl.Close()
        Catch ex As Exception
        End Try
        PopStart = False
        RaiseEvent PopError(Msg)
    End Sub
    Private Sub EndRu2()
        Try
            Strm.Close()
        Catch ex As Exception
        End Try
        Try
            TcpCl.Close()
        Catch ex As Exception
        End Try
        PopStart = False
        RaiseEvent PopEnd("終了")
    End Sub

    ''' <summary>
    ''' Accumulates every chunk read and re-decodes the whole buffer each time until E_Code appears.
    ''' The timeout counts only continuous silence, because Waiting resets after each read. For
    ''' example, with R_Time = 10000, a server that sends a line every 5 s never times out. It
    ''' returns True only if "+OK" appears somewhere in the text.
    ''' </summary>
    Private Function ReadData(ByRef Redata As String, ByVal R_Time As Long, ByVal E_Code As String) As Boolean
        Try
            Dim Buf(4096) As Byte, Len1 As Integer, Waiting As Boolean
            Dim Me2 As New MemoryStream, Mt As New Stopwatch()
            Redata = ""
            Dim StrD As String
            Do
                If Not PopStart Then Redata = "-ERR Cyancel" : Return False
                ' DataAvailable is polled without sleeping, so waiting keeps a core busy.
                If Not Strm.DataAvailable Then
                    If Not Waiting Then
                        Mt.Reset()
                        Mt.Start()
                        Waiting = True
                    ElseIf Mt.ElapsedMilliseconds > R_Time Then
                        Redata = "-ERR TimeOver"
                        Return False
                    End If
                    Continue Do
                End If
                Waiting = False
                Len1 = Strm.Read(Buf, 0, 4096)
                Me2.Write(Buf, 0, Len1)
                ' Decodes as Shift-JIS while commands are encoded as ASCII. The terminator is
                ' found only after decoding.
                StrD = SubRu.DfEnc.GetChars(Me2.ToArray)
                If InStr(StrD, E_Code) Then Exit Do
            Loop
            Redata = StrD
            Me2.Close()
            If InStr(Redata, "+OK") = 0 Then Return False
        Catch ex As Exception
            Redata = "-ERR UnKnounError"
            Return False
        End Try
        Return True
    End Function

End Class
