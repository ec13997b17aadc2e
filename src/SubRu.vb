Imports System.IO
Imports System.Text
Imports System.Net.Mail
Module SubRu
    Public Const Ver As String = "名番 3.0.0"
    ''' <summary>
    ''' Module-wide state shared with Popcontrpl: DfEnc decodes POP replies, Gml selects the
    ''' messages to fetch, and NowMIndex reports the current message number.
    ''' </summary>
    Public DfEnc As Encoding = Encoding.GetEncoding("SHIFT-JIS")
    Public Cmds() As String, Tags() As String
    ''' <summary>
    ''' ISO-2022-JP is used both for outgoing mail and for the byte form of both settings files.
    ''' </summary>
    Private Enc As Encoding = Encoding.GetEncoding("ISO-2022-JP")
    Public Enc2 As Encoding = Encoding.ASCII
    Private SfD As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Bx")
    Private FileN As String = Path.Combine(SfD, "Set.dat")
    Public Msv As String = Path.Combine(SfD, "Ml")
    Private FileN2 As String = Path.Combine(SfD, "Setb.dat")
    Public Gml() As Integer, CmdMem() As String, NowMIndex As Integer, Setting() As String
    Public AdsA() As String, AdsB() As String

    ''' <summary>
    ''' Setting(5) is the sender, Setting(6) the recipient and Setting(2) the SMTP host. These must
    ''' be filled in, normally by LoadData, before sending.
    ''' </summary>
    Public Sub SendMail(ByVal Data As String, Optional ByVal M_Title As String = "名番レポート")
        Try
            Dim Mm As New MailMessage, Sm As New SmtpClient()
            With Mm
                .BodyEncoding = Enc
                .From = New MailAddress(Setting(5), "", Enc)
                .To.Add(New MailAddress(Setting(6), "", Enc))
                ' Builds an RFC 2047 encoded-word by hand, Base64 of the ISO-2022-JP bytes, so the
                ' title is sent as an encoded header.
                .Subject = "=?iso-2022-jp?B?" + Convert.ToBase64String(Enc.GetBytes(M_Title)) + "?="
                .Body = Data
            End With
            With Sm
                .Host = Setting(2)
                .Send(Mm)
            End With
        Catch ex As Exception
            ' The exception is rethrown unchanged, so callers handle send failures.
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Writes Setting as tab-joined text, XORed byte by byte with a mask from Random seeded 1416.
    ''' The same seed on load regenerates the same mask, and XOR undoes it. The mask array is one
    ''' byte longer than the data, and the last byte is unused.
    ''' </summary>
    Public Sub SaveData()
        Try
            Dim I As Integer
            Dim Random As New Random(1416)
            If Not Directory.Exists(SfD) Then Directory.CreateDirectory(SfD)
            Using Fs As New FileStream(FileN, FileMode.Create, FileAccess.Write)
                Dim Sv As String = Join(Setting, Chr(9))
                Dim B() As Byte = Enc.GetBytes(Sv)
                Dim C(B.Length) As Byte
                Random.NextBytes(C)
                For I = 0 To B.Length - 1
                    B(I) = B(I) Xor C(I)
                Next
                Fs.Write(B, 0, B.Length)
            End Using
        Catch ex As Exception
            Throw

        Finally
            ' Runs in Finally, so the address file is written even if the settings write fails.
            SaveData2()
        End Try
    End Sub

    ''' <summary>
    ''' Always leaves Setting with 11 entries, index 0 to 10, cleared first. Missing fields stay
    ''' empty, extra fields are ignored, and read or decode errors are swallowed. LoadData2 runs in
    ''' Finally, even when the file does not exist.
    ''' </summary>
    Public Sub LoadData()
        Try
            Dim I As Integer
            Dim Random As New Random(1416)
            ReDim Setting(10)
            For I = 0 To Setting.Length - 1
                Setting(I) = ""
            Next

            If Not File.Exists(FileN) Then Exit Sub
            Dim Fs As New FileStream(FileN, FileMode.Open, FileAccess.Read)
            ' Fs.Length - 1 is the upper bound, so B holds exactly the file's bytes. An empty file
            ' gives an empty array.
            Dim B(Fs.Length - 1) As Byte
            Fs.Read(B, 0, B.Length)
            Fs.Close()

            Dim C(B.Length) As Byte
            Random.NextBytes(C)
            For I = 0 To B.Length - 1
                B(I) = B(I) Xor C(I)
            Next

            Dim Sr As String = Enc.GetChars(B)
            Dim St() As String
            St = Sr.Split(Chr(9))
            For I = 0 To Setting.Length - 1
                ' Stops when the file held fewer tab-separated fields than Setting has slots.
                If St.Length = I Then Exit Sub
                Setting(I) = St(I)
            Next
        Catch ex As Exception

        Finally
            LoadData2()
        End Try
    End Sub
    ''' <summary>
    ''' AdsA and AdsB are saved as two tab-joined lines separated by CR and masked with seed 8767. A
    ''' tab or CR inside an entry would shift the split on load.
    ''' </summary>
    Public Sub SaveData2()
        Try
            Dim I As Integer
            Dim Random As New Random(8767)
            If Not Directory.Exists(SfD) Then Directory.CreateDirectory(SfD)
            Using Fs As New FileStream(FileN2, FileMode.Create, FileAccess.Write)

                Dim Sv As String = Join(AdsA, Chr(9)) & vbCr & Join(AdsB, Chr(9))
                Dim B() As Byte = Enc.GetBytes(Sv)
                Dim C(B.Length) As Byte
                Random.NextBytes(C)
                For I = 0 To B.Length - 1
                    B(I) = B(I) Xor C(I)
                Next
                Fs.Write(B, 0, B.Length)
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub LoadData2()
        Try
            Dim I As Integer
            Dim Random As New Random(8767)
            If Not File.Exists(FileN2) Then
                ReDim AdsA(-1)
                ReDim AdsB(-1)
                Exit Sub
            End If
            Dim Fs As New FileStream(FileN2, FileMode.Open, FileAccess.Read)
            Dim B(Fs.Length - 1) As Byte
            Fs.Read(B, 0, B.Length)
            Fs.Close()

            Dim C(B.Length) As Byte
            Random.NextBytes(C)
            For I = 0 To B.Length - 1
                B(I) = B(I) Xor C(I)
            Next

            Dim Sr As String = Enc.GetChars(B)
            Dim St() As String
            ' If no CR is found, St(1) throws, and the Catch leaves both lists empty.
            St = Sr.Split(CChar(vbCr))
            AdsA = St(0).Split(Chr(9))
            AdsB = St(1).Split(Chr(9))
        Catch ex As Exception
            ReDim AdsA(-1)
            ReDim AdsB(-1)
        End Try
    End Sub
    Public Ct1 As Integer, Ct2 As Integer, Ct3 As Integer
    Public McA As ArrayList, Mcb() As String


End Module
