Public Class cFTP
    Implements System.IDisposable
    Private mClient As System.Net.Sockets.TcpClient
    Private mReader As System.IO.StreamReader
    Private mWriter As System.IO.StreamWriter

    Public Sub New(ByVal Server As String, ByVal Port As Integer)
        '----------open the control connection and read the greeting--------
        mClient = New System.Net.Sockets.TcpClient(Server, Port)
        mReader = New System.IO.StreamReader(mClient.GetStream, System.Text.Encoding.ASCII)
        mWriter = New System.IO.StreamWriter(mClient.GetStream, System.Text.Encoding.ASCII)
        mWriter.NewLine = vbCrLf
        mWriter.AutoFlush = True
        Reply("2*")
    End Sub

    Public Sub IdVerify(ByVal UserName As String, ByVal Password As String)
        '------a 3xx reply to USER asks for the password--------
        If Command("USER " & UserName, "[23]*") Like "3*" Then
            Command("PASS " & Password, "2*")
        End If
    End Sub

    Public Sub FtpPutFile(ByVal LocalPath As String, ByVal RemotePath As String, ByVal Length As Integer)
        Command("TYPE I", "2*")

        '------227 Entering Passive Mode (h1,h2,h3,h4,p1,p2)--------
        Dim oMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(Command("PASV", "227*"), "(\d+),(\d+),(\d+),(\d+),(\d+),(\d+)")
        Dim sHost As String = oMatch.Groups(1).Value & "." & oMatch.Groups(2).Value & "." & oMatch.Groups(3).Value & "." & oMatch.Groups(4).Value
        Dim oData As New System.Net.Sockets.TcpClient(sHost, CInt(oMatch.Groups(5).Value) * 256 + CInt(oMatch.Groups(6).Value))

        '-----------send the file's bytes, then wait for the transfer to complete----------
        Try
            Command("STOR " & RemotePath, "1*")
            oData.GetStream.Write(System.IO.File.ReadAllBytes(LocalPath), 0, Length)
        Finally
            oData.Close()
        End Try
        Reply("2*")
    End Sub

    Public Sub Close()
        Command("QUIT", "2*")
        mClient.Close()
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        '------release the connection when a step has thrown before Close--------
        mClient.Close()
    End Sub

    Private Function Command(ByVal Line As String, ByVal Expected As String) As String
        mWriter.WriteLine(Line)
        Return Reply(Expected)
    End Function

    Private Function Reply(ByVal Expected As String) As String
        '------a reply ends on the line with a space after its code; throw unless that code is expected--------
        Dim sReply As String
        Do
            sReply = mReader.ReadLine()
            If IsNothing(sReply) Then Throw New System.IO.IOException("FTP server closed the connection")
        Loop Until sReply Like "### *"
        If Not sReply Like Expected Then Throw New System.Exception("FTP server answered: " & sReply)
        Return sReply
    End Function
End Class
