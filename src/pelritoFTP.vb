''' <summary>
''' The FTP client of the sync, over FluentFTP. Remote paths may use "\" as frmSync builds them.
''' </summary>
Public Class pelritoFTP
    Public Event eProgressMessage(ByVal s As String)
    Public Event eErrorMessage(ByVal s As String)

    Dim _sServer As String
    Dim _iPort As Integer
    Dim _sUser As String
    Dim _sPassword As String
    Dim _ftp As FtpClient

    Public Sub ReadConfigFromSettings()
        _sServer = GetConfigSetting("FTPSERVER")
        _iPort = CInt(Val(GetConfigSetting("FTPPORT")))
        _sUser = GetConfigSetting("FTPUSER")
        _sPassword = GetConfigSetting("FTPPASSWORD")
    End Sub

    ''' <summary>
    ''' Example: "\OS DATA\North" gives "/OS DATA/North", and a bare "user1" gives "/user1".
    ''' </summary>
    Private Function ToFTP(ByVal s As String) As String
        Return "/" & s.Replace("\", "/").TrimStart("/"c)
    End Function

    ''' <summary>
    ''' True logs in, False logs out. Returns whether that worked.
    ''' </summary>
    Public Function connect(ByVal bConnect As Boolean) As Boolean
        Try
            If bConnect Then
                RaiseEvent eProgressMessage("Connecting to " & _sServer)
                _ftp = New FtpClient(_sServer, _sUser, _sPassword, _iPort)
                _ftp.Connect()
            ElseIf _ftp IsNot Nothing Then
                _ftp.Disconnect()
            End If
            Return True
        Catch ex As Exception
            ReportError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A refused command shows the server's own reply, such as "Authentication failed.", which
    ''' fits the status line.
    ''' </summary>
    Private Sub ReportError(ByVal ex As Exception)
        If TypeOf ex Is FtpCommandException Then
            RaiseEvent eErrorMessage(_ftp.LastReply.Message)
        Else
            RaiseEvent eErrorMessage(ex.Message)
        End If
    End Sub

    Public ReadOnly Property isConnected As Boolean
        Get
            Return _ftp IsNot Nothing AndAlso _ftp.IsConnected
        End Get
    End Property

    ''' <summary>
    ''' The files in the folder as full remote paths; Nothing when the folder does not exist.
    ''' </summary>
    Public Function GetFileList(ByVal sFolder As String) As List(Of String)
        If Not _ftp.DirectoryExists(ToFTP(sFolder)) Then Return Nothing
        Dim sList As New List(Of String)
        For Each oItem As FtpListItem In _ftp.GetListing(ToFTP(sFolder))
            If oItem.Type = FtpObjectType.File Then sList.Add(oItem.FullName)
        Next
        Return sList
    End Function

    ''' <summary>
    ''' Adds "path=size" for every file below the folder, such as "\OS DATA\North\t.jpg=1234".
    ''' sList becomes Nothing when the folder does not exist. False when the listing fails.
    ''' </summary>
    Public Function GetRecursiveFileList(ByVal sFolder As String, ByRef sList As List(Of String)) As Boolean
        Try
            If Not _ftp.DirectoryExists(ToFTP(sFolder)) Then
                sList = Nothing
                Return True
            End If
            For Each oItem As FtpListItem In _ftp.GetListing(ToFTP(sFolder), FtpListOption.Recursive)
                If oItem.Type = FtpObjectType.File Then sList.Add(oItem.FullName.Replace("/", "\") & "=" & oItem.Size)
            Next
            Return True
        Catch ex As Exception
            ReportError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' One download. bRemove deletes the server file once it is fetched.
    ''' </summary>
    Public Function RetrieveFromFTP(ByVal sRemote As String, ByVal sLocal As String, ByVal bRemove As Boolean) As Boolean
        Try
            RaiseEvent eProgressMessage("Fetching " & Path.GetFileName(sLocal))
            If _ftp.DownloadFile(sLocal, ToFTP(sRemote)) <> FtpStatus.Success Then
                RaiseEvent eErrorMessage("Could not fetch " & sRemote)
                Return False
            End If
            If bRemove Then _ftp.DeleteFile(ToFTP(sRemote))
            Return True
        Catch ex As Exception
            ReportError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' One upload. bRemove deletes the local file once it is sent.
    ''' </summary>
    Private Function SendToFTP(ByVal sLocal As String, ByVal sRemote As String, ByVal bRemove As Boolean) As Boolean
        Try
            RaiseEvent eProgressMessage("Sending " & Path.GetFileName(sLocal))
            If _ftp.UploadFile(sLocal, ToFTP(sRemote), FtpRemoteExists.Overwrite, True) <> FtpStatus.Success Then
                RaiseEvent eErrorMessage("Could not send " & sLocal)
                Return False
            End If
            If bRemove Then File.Delete(sLocal)
            Return True
        Catch ex As Exception
            ReportError(ex)
            Return False
        End Try
    End Function

    Private Function Retryed(ByVal fTransfer As Func(Of Boolean), ByVal sFile As String) As Boolean
        For i As Integer = 1 To 3
            If fTransfer() Then Return True
            RaiseEvent eProgressMessage("Retry " & i & ": " & Path.GetFileName(sFile))
        Next
        RaiseEvent eErrorMessage("Gave up on " & Path.GetFileName(sFile))
        Return False
    End Function

    Public Function RetryedRetrieve(ByVal sRemote As String, ByVal sLocal As String, ByVal bRemove As Boolean) As Boolean
        Return Retryed(Function() RetrieveFromFTP(sRemote, sLocal, bRemove), sRemote)
    End Function

    Public Function RetryedSend(ByVal sLocal As String, ByVal sRemote As String, ByVal bRemove As Boolean) As Boolean
        Return Retryed(Function() SendToFTP(sLocal, sRemote, bRemove), sLocal)
    End Function
End Class
