''' <summary>
''' Runs the built exporter program end to end and checks what it leaves behind. Lay copies the
''' program into a fresh temp folder with a machines.xml holding the given settings and a page and
''' graph beside it. Run then starts it there with dotnet and returns its log. FtpServer is created
''' once for FtpExportTests through the xUnit class fixture, so its tests share one server and
''' folder, and each test writes under its own remote name so they don't collide.
''' </summary>
Public Module Exporter
    Public ReadOnly Page As Byte() = System.Text.Encoding.ASCII.GetBytes("<html>all up</html>")
    Public ReadOnly Graph As Byte() = {255, 216, 13, 10, 0, 10, 13, 255, 217}

    Public Function NewFolder() As String
        ' The trailing slash lets callers build paths by plain concatenation, and each call makes
        ' a new unique folder, so runs never see each other's files.
        Return System.IO.Directory.CreateTempSubdirectory().FullName & "/"
    End Function

    '------the built program in a fresh folder, with its machines.xml and the monitor's page and graph beside it------
    Public Function Lay(ByVal Settings As String) As String
        Dim sFolder As String = NewFolder()
        ' Copies the program's own assemblies plus the System.* assemblies from the test output,
        ' so dotnet can load the program from the new folder.
        For Each sFile In System.IO.Directory.GetFiles(AppContext.BaseDirectory, "LifelinePingWebExporter.*").Concat(System.IO.Directory.GetFiles(AppContext.BaseDirectory, "System.*"))
            System.IO.File.Copy(sFile, sFolder & System.IO.Path.GetFileName(sFile))
        Next
        ' Settings is spliced raw inside the root element, so callers pass ready-made XML
        ' elements.
        System.IO.File.WriteAllText(sFolder & "machines.xml", "<machines><devmode>true</devmode>" & Settings & "</machines>")
        System.IO.File.WriteAllBytes(sFolder & "ping.htm", Page)
        System.IO.File.WriteAllBytes(sFolder & "ping.htm.jpg", Graph)
        Return sFolder
    End Function

    '------runs it there as a user does, and hands back its log------
    Public Function Run(ByVal Folder As String) As String
        Dim oInfo As New ProcessStartInfo("dotnet", "LifelinePingWebExporter.dll") With {.WorkingDirectory = Folder}
        Using oProcess As Process = Process.Start(oInfo)
            ' Waiting for exit makes the log complete before it is read; the exit code is ignored,
            ' so a failed run shows only through the log and the assertions.
            oProcess.WaitForExit()
        End Using
        Return System.IO.File.ReadAllText(Folder & "LLPMWElog.txt")
    End Function
End Module

Public Class FileExportTests
    <Fact>
    Public Sub CopiesPageAndGraphToTheWebFolderAndLogsEachRunAlone()
        Dim sWeb As String = NewFolder() & "ping.htm"
        Dim sFolder As String = Lay("<webmonitoruploadmethod>file</webmonitoruploadmethod><webmonitorfilepath>" & sWeb & "</webmonitorfilepath>")

        Dim sLog As String = Run(sFolder)
        Assert.Equal(Page, System.IO.File.ReadAllBytes(sWeb))
        Assert.Equal(Graph, System.IO.File.ReadAllBytes(sWeb & ".jpg"))
        ' After a file export, the page and graph must no longer sit beside the program.
        Assert.False(System.IO.File.Exists(sFolder & "ping.htm") Or System.IO.File.Exists(sFolder & "ping.htm.jpg"))
        Assert.Contains("Main - Export Mode is 'File' - Wrote HTML to remote site", sLog)
        Assert.Contains("Main - Export Mode is 'File' - Wrote graph to remote site", sLog)

        '------nothing left to export: the log holds only this run's three lines------
        Assert.Equal(3, Run(sFolder).Split(vbLf, StringSplitOptions.RemoveEmptyEntries).Length)
    End Sub
End Class

'------a real FTP server, Debian's pyftpdlib, on a free port of 127.0.0.1 with a folder of its own------
Public Class FtpServer
    Implements IDisposable
    Public ReadOnly Folder As String = NewFolder()
    Public ReadOnly Port As Integer
    Private ReadOnly mProcess As Process

    Public Sub New()
        ' Port 0 lets the operating system pick a free port, which is read back and released so
        ' the server process can bind it.
        Dim oListener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        oListener.Start()
        Port = CType(oListener.LocalEndpoint, System.Net.IPEndPoint).Port
        oListener.Stop()
        mProcess = Process.Start("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & Port & " -w -u user -P password -d " & Folder)
        ' Polls up to 100 times, 100 ms apart, for about ten seconds in all; if no connection ever
        ' succeeds, the constructor still returns and the tests fail at export.
        For i As Integer = 1 To 100
            Try
                Using oClient As New System.Net.Sockets.TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Waits after the kill so the server process is gone before the fixture is released.
        mProcess.Kill()
        mProcess.WaitForExit()
    End Sub
End Class

Public Class FtpExportTests
    Implements IClassFixture(Of FtpServer)
    Private ReadOnly mServer As FtpServer

    Public Sub New(ByVal Server As FtpServer)
        mServer = Server
    End Sub

    Private Function Export(ByVal RemoteName As String, ByVal Password As String, ByVal Graph As String) As String
        ' The password is written as base64 of its UTF-8 bytes, the same encoded form given for
        ' the username, and the port comes from the shared server.
        Return Run(Lay("<webmonitoruploadmethod>ftp</webmonitoruploadmethod><webmonitorftpserver>127.0.0.1</webmonitorftpserver><webmonitorftpport>" & mServer.Port &
                       "</webmonitorftpport><webmonitorftpusername>dXNlcg==</webmonitorftpusername><webmonitorftppassword>" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Password)) &
                       "</webmonitorftppassword><webmonitorftpfilepath>" & RemoteName & "</webmonitorftpfilepath><webmonitorgraph>" & Graph & "</webmonitorgraph>"))
    End Function

    <Theory>
    <InlineData("true")>
    <InlineData("false")>
    Public Sub UploadsPageAndGraphOnlyWhenAsked(ByVal Graph As String)
        ' The remote name embeds the Graph value, so the two theory cases write different files on
        ' the shared server.
        Export("graph" & Graph & ".htm", "password", Graph)
        Assert.Equal(Page, System.IO.File.ReadAllBytes(mServer.Folder & "graph" & Graph & ".htm"))
        If Graph = "true" Then
            Assert.Equal(Exporter.Graph, System.IO.File.ReadAllBytes(mServer.Folder & "graphtrue.htm.jpg"))
        Else
            Assert.False(System.IO.File.Exists(mServer.Folder & "graphfalse.htm.jpg"))
        End If
    End Sub

    <Fact>
    Public Sub WrongPasswordUploadsNothingAndLogsTheError()
        ' "wrong" is not the password the server was started with, so login fails: nothing may be
        ' stored, and the log must carry the error line.
        Dim sLog As String = Export("refused.htm", "wrong", "true")
        Assert.False(System.IO.File.Exists(mServer.Folder & "refused.htm"))
        Assert.Contains("Main - Export Mode is 'FTP' Error: ", sLog)
    End Sub
End Class
