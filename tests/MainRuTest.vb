' MainRu.Main を dovecot (POP3) と aiosmtpd (SMTP) に対して動かす。MAILDIR はその Maildir。
Public Class MainRuTest
    Private ReadOnly Md As String = Environment.GetEnvironmentVariable("MAILDIR")

    Private Function Run(ByVal Inp As String, ParamArray Args() As String) As String
        Return Run(New StringReader(Inp), Args)
    End Function

    ''' <summary>
    ''' Redirects console input and output, then calls Main synchronously, so the returned text is
    ''' everything Main wrote and each input line answers the next prompt in order.
    ''' </summary>
    Private Function Run(ByVal Inp As TextReader, ParamArray Args() As String) As String
        Dim W As New StringWriter
        Console.SetIn(Inp)
        Console.SetOut(W)
        MainRu.Main(Args)
        Return W.ToString
    End Function

    ''' <summary>
    ''' Covers both Maildir folders, because mail may sit in either new or cur.
    ''' </summary>
    Private Function Files() As String()
        Return Directory.GetFiles(Path.Combine(Md, "cur")).Concat(Directory.GetFiles(Path.Combine(Md, "new"))).ToArray
    End Function

    Private Function Mails() As String()
        Return Files.Select(AddressOf File.ReadAllText).ToArray
    End Function

    ' 設定を書き、受信箱を空にしてからメールを入れる
    Private Sub Ready(ByVal Pass As String, ParamArray Subjects() As String)
        ' Seven lines answer the six setting prompts and the address A prompt. The address B
        ' prompt then reads end of input and keeps its current value.
        Run(Join({"127.0.0.1", "127.0.0.1", "mlt", Pass, "me@mlt.test", "mlt@localhost", ""}, vbLf), "set")
        Array.ForEach(Files, AddressOf File.Delete)
        For I As Integer = 0 To Subjects.Length - 1
            File.WriteAllText(Path.Combine(Md, "new", (1000 + I) & ".M" & Now.Ticks & ".mlt"), "Subject: " & Subjects(I) & vbCrLf & vbCrLf & "body-" & Subjects(I) & vbCrLf)
        Next
    End Sub

    <Fact>
    Public Sub SetSavesSettingsAndListsHidden()
        Run(Join({"pop.test", "smtp.test", "u1", "pw123", "me@t", "to@t", "a@t,b@t", "c@t"}, vbLf), "set")
        ' A second run with no input must keep every value, since each empty answer returns the
        ' stored default.
        Run("", "set")
        LoadData()
        Assert.Equal({"pop.test", "smtp.test", "u1", "pw123", "me@t", "to@t"}, Setting.Skip(1).Take(6))
        Assert.Equal({"a@t", "b@t"}, AdsA)
        Assert.Equal({"c@t"}, AdsB)
        Dim Dat As Byte() = File.ReadAllBytes(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Bx", "Set.dat"))
        ' Latin1 maps each byte to one character, so the raw file can be searched for the plain
        ' password.
        Assert.DoesNotContain("pw123", Encoding.Latin1.GetString(Dat))
    End Sub

    <Fact>
    Public Sub ReceiveListsReadsDeletesAndStops()
        Ready("mltpass", "S1", "S2", "S3", "S4")
        ' The answers go in order: Enter at the count prompt, r reads S1, d deletes S2, and q
        ' stops at S3, so S4 is never offered.
        Dim O As String = Run(Join({"", "r", "d", "q"}, vbLf))
        Assert.Contains("Subject: S3", O)
        Assert.DoesNotContain("S4", O)
        Assert.Contains("body-S1", O)
        Assert.DoesNotContain("body-S2", O)
        Assert.EndsWith("終了", O.TrimEnd)
        Assert.Equal(3, Mails.Length)
        Assert.DoesNotContain(Mails, Function(M) M.Contains("S2"))
    End Sub

    <Fact>
    Public Sub ReceiveZeroReadsTheLastOnly()
        Ready("mltpass", "S1", "S2", "S3")
        ' A numeric argument makes Gml non-empty, so no header list is printed and only S3
        ' appears.
        Dim O As String = Run("", "0")
        Assert.Contains("Subject: S3" & vbCrLf & vbCrLf & "body-S3", O)
        Assert.DoesNotContain("S1", O)
        Assert.DoesNotContain("S2", O)
    End Sub

    <Fact>
    Public Sub NoAfterCountListsNothing()
        Ready("mltpass", "S1")
        ' Answering n at the count prompt sets PStop to 1, and no message is listed.
        Dim O As String = Run("n")
        Assert.DoesNotContain("S1", O)
        Assert.EndsWith("終了", O.TrimEnd)
    End Sub

    <Fact>
    Public Sub ErrorsEndTheRun()
        Ready("wrong")
        Assert.Contains("パスワード認証失敗", Run(""))
        ' A blank POP server name is saved so that the next run reports the missing server.
        Setting(1) = ""
        SaveData()
        Assert.Contains("サーバがありません", Run(""))
        ' 途中でメールが消えると RETR/TOP が失敗し、そこで終わる
        Ready("mltpass", "S1", "S2")
        ' The single line r answers the count prompt, so the mailbox empties before any message is
        ' listed.
        Assert.EndsWith("受信失敗", Run(New Cutting("r", Me)).TrimEnd)
        Ready("mltpass", "S1", "S2")
        ' Here Enter passes the count prompt, and r at the first message empties the mailbox just
        ' before that message is read.
        Assert.EndsWith("読み込み失敗", Run(New Cutting(vbLf & "r", Me)).TrimEnd)
    End Sub

    ' "r" を読んだとき Maildir を空にする入力
    Private Class Cutting : Inherits StringReader
        Private ReadOnly T As MainRuTest
        Public Sub New(ByVal Inp As String, ByVal T As MainRuTest)
            MyBase.New(Inp) : Me.T = T
        End Sub
        Public Overrides Function ReadLine() As String
            Dim L As String = MyBase.ReadLine()
            If L = "r" Then Array.ForEach(T.Files, AddressOf File.Delete)
            Return L
        End Function
    End Class

    <Fact>
    Public Sub SendDeliversTheReport()
        Ready("mltpass")
        Run("本文です" & vbLf & "二行目", "send", "件名")
        Dim M As String = Mails.Single
        Assert.Matches("(?m)^From: me@mlt\.test\r?$", M)
        Assert.Matches("(?m)^To: mlt@localhost\r?$", M)
        Assert.Matches("(?m)^Content-Transfer-Encoding: quoted-printable\r?$", M)
        ' Takes the body after the first blank line and removes quoted-printable soft line breaks.
        Dim Q As String = Regex.Replace(M.Substring(M.IndexOf(vbLf & vbLf) + 2).TrimEnd, "=\r?\n", "")
        Dim B As New List(Of Byte), I As Integer = 0
        Do While I < Q.Length
            ' Each =XX becomes one byte from its two hex digits, and any other character is taken
            ' as its own byte.
            If Q(I) = "=" Then B.Add(Convert.ToByte(Q.Substring(I + 1, 2), 16)) : I += 3 Else B.Add(AscW(Q(I))) : I += 1
        Loop
        Assert.Equal("本文です" & vbLf & "二行目", Encoding.GetEncoding("iso-2022-jp").GetString(B.ToArray))
    End Sub
End Class
