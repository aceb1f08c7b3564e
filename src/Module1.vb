''' <summary>
''' Copies a locally generated ping page, and a graph image stored beside it with ".jpg" appended,
''' to a web location, using settings read from machines.xml in the program folder. Main first
''' empties the log, then loads the settings into the module fields, then uses the upload method
''' string to pick a plain file copy or an FTP upload through cFTP. OutputErr writes timestamped
''' progress lines only when devmode is set. Decrypt turns the stored FTP user name and password
''' from Base64 back into text.
''' </summary>
Module Module1
    Dim oFTP As cFTP

    Private WebMonitorFilePath As String = ""
    Private WebMonitorUploadMethod As String = ""
    ''' <summary>
    ''' Source page for both upload modes; the graph is looked for at this same path plus ".jpg",
    ''' e.g. "ping.htm.jpg".
    ''' </summary>
    Private WebMonitorInternalFilePath As String = System.AppDomain.CurrentDomain.BaseDirectory & "ping.htm"
    Private WebMonitorFTPServer As String = ""
    ''' <summary>
    ''' Kept as text because it comes straight from the XML; CInt converts it only when the FTP
    ''' connection is made, so a non-numeric port throws there and is caught by the FTP handler.
    ''' </summary>
    Private WebMonitorFTPPort As String = "21"
    Private WebMonitorFTPUserName As String = ""
    Private WebMonitorFTPPassword As String = ""
    Private WebMonitorFTPFilePath As String = ""

    Private devmode As Boolean = False
    ''' <summary>
    ''' Only the FTP branch checks this flag; file mode copies the graph whenever the image exists.
    ''' </summary>
    Private WebMonitorGraph As Boolean = False

    Private mConnected As Boolean = False

    Sub Main()
        Try
            ' A StreamWriter opened without append truncates the file, so opening and closing it
            ' at once gives each run an empty log.
            Dim LogWriter As System.IO.TextWriter = New System.IO.StreamWriter(System.AppDomain.CurrentDomain.BaseDirectory & "LLPMWElog.txt")
            LogWriter.Close()

            ' Element names are matched wherever they appear, and ReadString returns the element's
            ' text, so a repeated element overwrites the earlier value.
            Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(System.AppDomain.CurrentDomain.BaseDirectory & "machines.xml")
                While reader.Read()
                    Select Case reader.Name
                        Case "devmode"
                            ' Only the exact lowercase text "true" turns logging on; "True" or "1"
                            ' leave it off.
                            If reader.ReadString = "true" Then
                                devmode = True
                            Else
                                devmode = False
                            End If
                        Case "webmonitoruploadmethod"
                            WebMonitorUploadMethod = reader.ReadString
                        Case "webmonitorfilepath"
                            WebMonitorFilePath = reader.ReadString
                        Case "webmonitorftpserver"
                            WebMonitorFTPServer = reader.ReadString
                        Case "webmonitorftpport"
                            WebMonitorFTPPort = reader.ReadString
                        Case "webmonitorftpusername"
                            ' Invalid Base64 makes Decrypt throw, which ends the read loop early
                            ' and leaves any later settings at their defaults.
                            WebMonitorFTPUserName = Decrypt(reader.ReadString)
                        Case "webmonitorftppassword"
                            WebMonitorFTPPassword = Decrypt(reader.ReadString)
                        Case "webmonitorftpfilepath"
                            WebMonitorFTPFilePath = reader.ReadString
                        Case "webmonitorgraph"
                            If reader.ReadString = "true" Then
                                WebMonitorGraph = True
                            Else
                                WebMonitorGraph = False
                            End If
                    End Select
                End While
            End Using


            OutputErr("Main - XML Read Complete")
        Catch
            ' This is logged only if devmode had already been read as true before the failure.
            OutputErr("Main - XML Read Error: " & Err.GetException.Message)
        End Try

        ' The comparison is case-sensitive, and an empty or unrecognised method skips both
        ' uploads.
        If WebMonitorUploadMethod = "file" Then
            OutputErr("Main - Export Mode is 'File'")
            Try
                '-------test that the web ping file exists---------
                If System.IO.File.Exists(WebMonitorInternalFilePath) Then
                    ' Overwrite is allowed, and the local file is deleted only after the copy
                    ' succeeds, so a failed copy leaves the page in place for the next run.
                    System.IO.File.Copy(WebMonitorInternalFilePath, WebMonitorFilePath, True)
                    System.IO.File.Delete(WebMonitorInternalFilePath)
                    OutputErr("Main - Export Mode is 'File' - Wrote HTML to remote site")
                End If
                If System.IO.File.Exists(WebMonitorInternalFilePath & ".jpg") Then
                    System.IO.File.Copy(WebMonitorInternalFilePath & ".jpg", WebMonitorFilePath & ".jpg", True)
                    System.IO.File.Delete(WebMonitorInternalFilePath & ".jpg")
                    OutputErr("Main - Export Mode is 'File' - Wrote graph to remote site")
                End If

            Catch
                OutputErr("Main - Export Mode is 'File' Error: " & Err.GetException.Message)
            End Try
        ElseIf WebMonitorUploadMethod = "ftp" Then
            OutputErr("Main - Export Mode is 'FTP'")
            Dim fBytes() As Byte
            Try

                '-------test that the web ping file exists---------
                If System.IO.File.Exists(WebMonitorInternalFilePath) Then
                    '----------establish a connection to the FTP server--------
                    oFTP = New cFTP(WebMonitorFTPServer, CInt(WebMonitorFTPPort))

                    If Not IsNothing(oFTP) Then
                        ' Logging in has to come before any FtpPutFile call on the same
                        ' connection.
                        oFTP.IdVerify(WebMonitorFTPUserName, WebMonitorFTPPassword)


                        '------read the compiled ping.html file into memory------
                        fBytes = System.IO.File.ReadAllBytes(WebMonitorInternalFilePath)


                        '-----------upload the file----------
                        oFTP.FtpPutFile(WebMonitorInternalFilePath, WebMonitorFTPFilePath, fBytes.Length)
                        OutputErr("Main - Export Mode is 'FTP' - Wrote HTML to remote site")

                        '-------upload the jpeg image file------------
                        If System.IO.File.Exists(WebMonitorInternalFilePath & ".jpg") And WebMonitorGraph = True Then
                            '------read the graph image file into memory------
                            fBytes = System.IO.File.ReadAllBytes(WebMonitorInternalFilePath & ".jpg")


                            '-----------upload the file----------
                            oFTP.FtpPutFile(WebMonitorInternalFilePath & ".jpg", WebMonitorFTPFilePath & ".jpg", fBytes.Length)
                            OutputErr("Main - Export Mode is 'FTP' - Wrote graph to remote site")
                        End If


                        '----------close the connection to the FTP server--------
                        oFTP.Close()
                    End If
                End If

            Catch
                OutputErr("Main - Export Mode is 'FTP' Error: " & Err.GetException.Message)
                ' Dispose is called only on this error path; a successful run ends with Close
                ' instead.
                If Not IsNothing(oFTP) Then oFTP.Dispose()
            End Try
        End If

        OutputErr("Main - Complete")
    End Sub

    Private Sub OutputErr(ByVal ErrString As String)
        If devmode Then
            ' Opening in append mode and closing after each message writes every line to disk at
            ' once, so the log stays complete even if a later step throws.
            Dim sw As System.IO.StreamWriter = System.IO.File.AppendText(System.AppDomain.CurrentDomain.BaseDirectory & "LLPMWElog.txt")
            sw.WriteLine(Now().ToString & " " & ErrString)
            sw.Flush()
            sw.Close()
            sw = Nothing
        End If

    End Sub


    ''' <summary>
    ''' With no declared return type, the decoded String comes back typed as Object.
    ''' </summary>
    Public Function Decrypt(ByVal CypherText As String)

        '------decode the stored ftp credential--------
        Dim utf8 As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
        ' The Base64 text is turned into bytes and then read as UTF-8; for example, "YWJj" gives
        ' the bytes 97, 98 and 99, which read as "abc".
        Return utf8.GetString(System.Convert.FromBase64String(CypherText))

    End Function
End Module
