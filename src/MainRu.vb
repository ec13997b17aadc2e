''' <summary>
''' Runs a console mail tool whose mode is chosen by the first argument. "set" prompts for each
''' stored setting and saves them, and "send" mails standard input through SendMail. Anything else
''' starts a POP session on a Popcontrpl whose event handlers print the server's messages and turn
''' console answers into PStop values. LoadData must run first, because every prompt default and the
''' POP credentials come from Setting.
''' </summary>
Module MainRu
    Private WithEvents Pop As Popcontrpl

    Sub Main(ByVal Args() As String)
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Console.WriteLine(Ver)
        LoadData()
        If Args.Length > 0 AndAlso Args(0) = "set" Then
            Dim N() As String = {"", "POPサーバ", "SMTPサーバ", "ユーザー名", "パスワード", "メールアドレス", "レポート送信先"}
            For I As Integer = 1 To 6
                Setting(I) = Ask(N(I), Setting(I))
            Next
            AdsA = Split(Ask("アドレスA", Join(AdsA, ",")), ",")
            AdsB = Split(Ask("アドレスB", Join(AdsB, ",")), ",")
            SaveData()
            Exit Sub
        End If
        If Args.Length > 0 AndAlso Args(0) = "send" Then
            If Args.Length > 1 Then SendMail(Console.In.ReadToEnd, Args(1)) Else SendMail(Console.In.ReadToEnd)
            Exit Sub
        End If
        ' With no arguments this becomes ReDim Gml(-1), an empty array, which later makes
        ' SendMsgTop print each header block.
        ReDim Gml(Args.Length - 1)
        For I As Integer = 0 To Args.Length - 1
            Gml(I) = Val(Args(I))
        Next
        Pop = New Popcontrpl
        With Pop
            .PopServer = Setting(1)
            .UserName = Setting(3)
            .PassWard = Setting(4)
            .PopStart = True
            .ReadStart()
        End With
    End Sub

    Private Function Ask(ByVal Msg As String, ByVal Now As String) As String
        Console.Write(Msg & " [" & Now & "]: ")
        Dim A As String = Answer()
        ' An empty reply keeps the current value, so pressing Enter leaves a setting unchanged.
        If A = "" Then Return Now
        Return A
    End Function

    Private Function Answer() As String
        Return Trim(Console.ReadLine())
    End Function

    Private Sub Pop_PopMsg(ByVal Data As String) Handles Pop.PopMsg, Pop.PopError, Pop.PopEnd, Pop.SendMsg
        Console.WriteLine(Data)
    End Sub

    Private Sub Pop_SendMsgCnt(ByVal Data As String) Handles Pop.SendMsgCnt
        Console.Write(Data & "通 受信しますか (Enter/n): ")
        Pop.PStop = If(Answer() = "n", 1, -1)
    End Sub

    Private Sub Pop_SendMsgTop(ByVal Data As String) Handles Pop.SendMsgTop
        If Gml.Length = 0 Then Console.WriteLine(Split(Data, vbCrLf & vbCrLf)(0))
        Console.Write(NowMIndex & " r 読む / d 削除 / q 中止 / Enter 次: ")
        Select Case Answer()
            Case "r" : Pop.PStop = 2
            Case "d" : Pop.PStop = 9
            Case "q" : Pop.PStop = 100
            Case Else : Pop.PStop = -1
        End Select
    End Sub
End Module
