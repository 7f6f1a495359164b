''' <summary>
''' The functions frmSync shares: data folders, settings, job (JFL) lines and small file helpers.
''' </summary>
Module modShared
    ' A job line is one record such as {_CLASS:"PLOT",Name:"Oak, old"}: unquoted names, quoted values.
    ReadOnly rxJSONField As New Regex("[{,]\s*([^{},:""\s]+)\s*:\s*""([^""]*)""")

    Public Function isPC() As Boolean
        Return Environment.OSVersion.Platform <> PlatformID.WinCE
    End Function

    ''' <summary>
    ''' The data folder, Daldarix beside the executable. Its OutBox is made here, so it is there
    ''' before the first queue or upload.
    ''' </summary>
    Public Function GetMyDaldarixFolder() As String
        Dim sFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Daldarix")
        Directory.CreateDirectory(Path.Combine(sFolder, "OutBox"))
        Return sFolder
    End Function

    Public Function GetMyJobDataFolder() As String
        Return GetMyDaldarixFolder() & "\Jobs"
    End Function

    Public Function GetMyMappingMobileFolder() As String
        Return GetMyDaldarixFolder() & "\Maps"
    End Function

    Public Function GetTempFolder() As String
        Return GetMyDaldarixFolder() & "\Temp"
    End Function

    ''' <summary>
    ''' A native path, as Image.FromFile wants it.
    ''' </summary>
    Public Function GetMyMobileResourcesFile(ByVal sName As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", sName)
    End Function

    Private Function GetConfigFile() As String
        Return GetMyDaldarixFolder() & "\Config.txt"
    End Function

    Private Function ReadConfigLines() As List(Of String)
        Dim aLines As New List(Of String)
        If File.Exists(GetConfigFile()) Then aLines.AddRange(File.ReadAllLines(GetConfigFile()))
        Return aLines
    End Function

    ''' <summary>
    ''' Settings are KEY=VALUE lines of Config.txt in the data folder. Unset reads "".
    ''' </summary>
    Public Function GetConfigSetting(ByVal sKey As String) As String
        Dim sLine As String = ReadConfigLines().Find(Function(s) s.StartsWith(sKey & "="))
        If sLine Is Nothing Then Return ""
        Return sLine.Substring(sKey.Length + 1)
    End Function

    Public Sub SetConfigSetting(ByVal sKey As String, ByVal sValue As String)
        Dim aLines As List(Of String) = ReadConfigLines()
        aLines.RemoveAll(Function(s) s.StartsWith(sKey & "="))
        aLines.Add(sKey & "=" & sValue)
        File.WriteAllLines(GetConfigFile(), aLines)
    End Sub

    Public Function ExtractJSONfield(ByVal sName As String, ByVal sLine As String) As String
        For Each m As Match In rxJSONField.Matches(sLine)
            If m.Groups(1).Value = sName Then Return m.Groups(2).Value
        Next
        Return ""
    End Function

    Public Function ExtractJSONFieldNames(ByVal sLine As String) As List(Of String)
        Dim aNames As New List(Of String)
        For Each m As Match In rxJSONField.Matches(sLine)
            aNames.Add(m.Groups(1).Value)
        Next
        Return aNames
    End Function

    ''' <summary>
    ''' Job files are CR/LF, so the line ends in CR/LF whatever the platform.
    ''' </summary>
    Public Sub AppendToFile(ByVal sFile As String, ByVal sText As String)
        File.AppendAllText(sFile, sText & vbCrLf)
    End Sub

    Public Function StandardDate(ByVal dDate As Date, ByVal bWithTime As Boolean) As String
        If bWithTime Then Return dDate.ToString("yyyy-MM-dd HH:mm:ss")
        Return dDate.ToString("yyyy-MM-dd")
    End Function

    Public Function GetFileCount(ByVal sFolder As String, ByVal sPattern As String) As Integer
        If Not Directory.Exists(sFolder) Then Return 0
        Return Directory.GetFiles(sFolder, sPattern).Length
    End Function

    Public Sub DeleteFiles(ByVal sFolder As String, ByVal sPattern As String)
        If Not Directory.Exists(sFolder) Then Exit Sub
        For Each sFile As String In Directory.GetFiles(sFolder, sPattern)
            File.Delete(sFile)
        Next
    End Sub

    ''' <summary>
    ''' Waits while the window keeps taking clicks, such as Abort and MapSync.
    ''' </summary>
    Public Sub pauseForSecs(ByVal dSecs As Double)
        Dim dEnd As Date = Date.Now.AddSeconds(dSecs)
        Do While Date.Now < dEnd
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Public Function ReadCompleteFile(ByVal sFile As String) As String
        If Not File.Exists(sFile) Then Return ""
        Return File.ReadAllText(sFile)
    End Function

    Public Function getCSVField(ByVal i As Integer, ByVal s As String, ByVal sSep As String) As String
        Return Split(s, sSep)(i)
    End Function

    Public Function getCSVFieldI(ByVal i As Integer, ByVal s As String, ByVal sSep As String) As Integer
        Return CInt(getCSVField(i, s, sSep))
    End Function

    ''' <summary>
    ''' -1 for a missing file, a size no server file has, so the file is fetched.
    ''' </summary>
    Public Function GetFileLength(ByVal sFile As String) As Long
        If Not File.Exists(sFile) Then Return -1
        Return New FileInfo(sFile).Length
    End Function
End Module
