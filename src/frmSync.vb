' Runs a device's sync as a sequence of steps on a timer: it copies the current job's edits, or
' the whole job, into the OutBox folder, then, when the SYNC setting contains "Cloud", connects
' over FTP, uploads the outbox, downloads assigned jobs and forms, and optionally map files. Each
' TimerProgress tick performs exactly one stage of the _iStage state machine and re-arms the timer
' only if that stage did not fail, so a failing step leaves the form stopped at that stage until
' the user clicks lnkAbort. The counters _iStage, _iUploadCount, _iDownloadCount and
' _iMapsDownloadCount are summed to drive the progress bar, whose maximum grows as each stage
' learns how many files it will handle. Downloaded CSV files are converted to JFL lines, and
' outbox jobs with a sibling CSV get a CSV companion.
Imports System.IO

Public Class frmSync
    ''' <summary>
    ''' Current step of the sync: 0 to 6 are work stages, 999 shows the result and stops the timer,
    ''' and anything above 999 closes the form on the next tick.
    ''' </summary>
    Dim _iStage As Integer = 0
    ''' <summary>
    ''' Set to 50 on load and replaced by the outbox file count in stage 0; if there is no current
    ''' job file it stays 50 in every later progress maximum.
    ''' </summary>
    Dim _FilesToSend As Integer
    Dim _FilesToDownload As Integer = 0
    Dim _iDownloadCount As Integer = 0
    Dim _MapsToDownload As Integer = 0
    Dim _iMapsDownloadCount As Integer = 0
    Dim _iUploadCount As Integer = 0
    ''' <summary>
    ''' Created by SetupFTP only when syncing via FTP; stays Nothing otherwise, which stage 999 and
    ''' lnkAbort check before disconnecting.
    ''' </summary>
    Dim myFTP As pelritoFTP
    Dim _bViaFTP As Boolean = False
    ''' <summary>
    ''' Set from the persisted MapSync setting on load and toggled by lnkMapSync; stage 5 runs the
    ''' map stage only when this and _bViaFTP are both True.
    ''' </summary>
    Dim _bGetMaps As Boolean = False

    Private Sub frmSync_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' The first tick runs stage 0, so the sync starts as soon as the form loads.
        TimerProgress.Enabled = True

        _FilesToSend = 50

        If isPC() = True Then
            Me.Width = 400
            Me.Height = 500
            pelritoProgressBar.Width = pelritoProgressBar.Width * 2
            pelritoProgressBar.Height = pelritoProgressBar.Height * 2
        End If
        pelritoProgressBar.SetImages(GetMyMobileResourcesFile("Cloud.png"), GetMyMobileResourcesFile("CloudOrange.png"))
        ' Five fixed stages; the maximum is raised later as file counts become known.
        pelritoProgressBar.SetMax(5)
        ' Places lnkDummy at the form's right edge, outside its client area.
        lnkDummy.Left = Me.Width

        lblSummary.Text = ""

        If GetConfigSetting("SYNC").Contains("Cloud") Then
            _bViaFTP = True
        End If

        ResetLastMapSyncEnabled()
    End Sub

    Private Sub UpdateStatus(sMsg As String)
        ' The bar value counts finished stages plus every file sent, job downloaded and map
        ' handled, matching the 5 + files maximum set elsewhere.
        pelritoProgressBar.SetVal(_iStage + _iUploadCount + _iDownloadCount + _iMapsDownloadCount)
        ' A leading "#" routes the text to the summary label with the "#" removed, for example
        ' "#Retrieving a.jpg" shows "Retrieving a.jpg"; any other text goes to the status label.
        If sMsg.StartsWith("#") Then
            lblSummary.Text = sMsg.Substring(1)
            lblSummary.Refresh()
        Else
            lblStatus.Text = sMsg
            lblStatus.Refresh()
        End If
    End Sub

    Private Sub UpdateProgressBar()

    End Sub

    Private Function PartialSuffix() As String
        Dim oRnd As New Random()
        ' Gives a four-digit suffix for the partial file name: NextDouble of 0.0042 gives 41.9958,
        ' formatted as "0042".
        Return (oRnd.NextDouble * 9999).ToString("0000")

    End Function
    ''' <summary>
    ''' Writes the edited lines since the last send into sPartialJOB and stamps the job with a new
    ''' "Job Sent" marker so the next call starts after it. The first pass finds the start byte
    ''' offset: the first edited line sets it only if unset, but every "Job Sent" marker overwrites
    ''' it, so the start is the last marker or, with no marker, the first edited line. Returns False
    ''' without a marker line when no edited line follows the start.
    ''' </summary>
    Private Function BuildChangesFile(ByVal sJOB As String, ByVal sPartialJOB As String) As Boolean
        Dim sr As StreamReader
        Dim iLen As Integer
        Dim iStart As Integer
        Dim iChangeCount As Integer = 0
        Dim iLineCount As Integer = 0
        Dim sWrite As StreamWriter
        Dim sLine As String

        sr = New StreamReader(sJOB)
        iLen = 0
        iStart = -1
        iChangeCount = 0
        iLineCount = 0

        Do
            sLine = sr.ReadLine
            If sLine Is Nothing Then Exit Do
            If iStart = -1 Then
                If ExtractJSONfield("_EDITTED", sLine) <> "" Then iStart = iLen

            End If
            If sLine.StartsWith("{Comment:""Job Sent") Then
                iStart = iLen
            End If
            ' Counts the line's bytes in the file's encoding plus two for a CR/LF ending. The offset
            ' matches the byte position only when every line ends in CR/LF.
            iLen = iLen + (sr.CurrentEncoding.GetByteCount(sLine) + 2)

        Loop

        sr.Close()
        ' No edited line and no marker anywhere in the job.
        If iStart = -1 Then
            MessageBox.Show("Nothing To Send")
            Return False
        End If

        sr = New StreamReader(sJOB)
        ' Seeking the new reader's stream before its first read makes reading begin at the start
        ' line.
        sr.BaseStream.Position = iStart
        sWrite = New StreamWriter(sPartialJOB)

        Do
            sLine = sr.ReadLine
            If sLine Is Nothing Then Exit Do

            If ExtractJSONfield("_EDITTED", sLine) <> "" Then
                sWrite.WriteLine(sLine)
                iChangeCount = iChangeCount + 1
            End If
            iLineCount = iLineCount + 1
        Loop

        sWrite.Close()
        sr.Close()

        ' Nothing edited after the last marker: the empty partial file is removed and no marker is
        ' added.
        If iChangeCount = 0 Then
            File.Delete(sPartialJOB)
            Return False
        End If
        ' The marker is appended only after the partial file is written, so a failed build leaves
        ' the next run's start offset unchanged.
        AppendToFile(sJOB, "{Comment:""Job Sent @ " & StandardDate(Date.Now, True) & """,}")
        Return True
    End Function

    ''' <summary>
    ''' For folder "C:\D\OutBox", job "C:\j\Site1.JFL", a DEVICE setting "T7" with OUTBOXFORMAT
    ''' containing "Device", and suffix "0042", the result is "C:\D\OutBox\T7Site1(0042).JFL"; with
    ''' no device format and an empty suffix it is "C:\D\OutBox\Site1.JFL".
    ''' </summary>
    Private Function mkOutboxFileName(ByVal sOutboxFolder As String, ByVal sJob As String, ByVal sPartialSuffix As String)
        Dim sOutboxFile As String = ""
        Dim sFileName As String = Path.GetFileNameWithoutExtension(sJob)
        Dim sDevice As String = ""
        If GetConfigSetting("OUTBOXFORMAT").Contains("Device") Then sDevice = GetConfigSetting("DEVICE")
        sOutboxFile = sOutboxFolder & "\" & sDevice & sFileName
        If sPartialSuffix <> "" Then
            sOutboxFile = sOutboxFile & "(" & sPartialSuffix & ")"
        End If
        sOutboxFile = sOutboxFile & ".JFL"
        Return sOutboxFile
    End Function


    ''' <summary>
    ''' Only the job's first line is checked; an empty file counts as not forced.
    ''' </summary>
    Private Function isForceSendAll(sJob As String) As Boolean
        Dim sFirstLine As String
        Dim sr As StreamReader

        sr = New StreamReader(sJob)
        sFirstLine = sr.ReadLine
        sr.Close()
        If sFirstLine Is Nothing Then Return False
        If ExtractJSONfield("ForceAllSend", sFirstLine) = "Yes" Then Return True
        Return False

    End Function
    ''' <summary>
    ''' Copies the job's .LOG sibling, if present, beside the outbox file under the same base name,
    ''' overwriting any earlier copy.
    ''' </summary>
    Private Sub CopyAnyVideoLogs(ByVal sJob As String, ByVal sOutBoxFile As String)
        Dim sLogFile As String
        sLogFile = Path.ChangeExtension(sJob, ".LOG")
        If File.Exists(sLogFile) = False Then Exit Sub
        sOutBoxFile = Path.ChangeExtension(sOutBoxFile, ".LOG")
        File.Copy(sLogFile, sOutBoxFile, True)
    End Sub
    ''' <summary>
    ''' Stage 0. Chooses between a change-only partial file, when SYNC contains "Change" and the job
    ''' is not marked ForceAllSend, and a full copy of the job plus its log. Then it counts every
    ''' file in the OutBox, including any left there before, to size the progress bar.
    ''' </summary>
    Private Sub ExtractChangesFromCurrentJob()

        Dim sJOB As String = GetConfigSetting("CURRENTJOB")

        If File.Exists(sJOB) = False Then Exit Sub

        Dim sOutboxFolder As String
        Dim sOutBoxFile As String

        Dim sPartialSuffix As String
        sOutboxFolder = GetMyDaldarixFolder() & "\OutBox"

        sOutBoxFile = ""
        If GetConfigSetting("SYNC").Contains("Change") And isForceSendAll(sJOB) = False Then
            sPartialSuffix = PartialSuffix()
            sOutBoxFile = mkOutboxFileName(sOutboxFolder, sJOB, sPartialSuffix)

            ' The outbox name differs on every send because of the random suffix; the True/False
            ' result is not checked here.
            BuildChangesFile(sJOB, sOutBoxFile)
        Else
            sOutBoxFile = mkOutboxFileName(sOutboxFolder, sJOB, "")
            File.Copy(sJOB, sOutBoxFile, True)
            CopyAnyVideoLogs(sJOB, sOutBoxFile)
        End If

        ' If the job has a sibling .CSV, the outbox file also gets a CSV copy made by
        ' ConvertJFLtoCSV.
        If File.Exists(Path.ChangeExtension(sJOB, ".CSV")) Then
            ConvertJFLtoCSV(sOutBoxFile)
        End If

        _FilesToSend = GetFileCount(sOutboxFolder, "*.*")

        pelritoProgressBar.SetMax(5 + _FilesToSend)

    End Sub

    ''' <summary>
    ''' Uploads every OutBox file to /MobileSends in two passes, JPG files first and all others
    ''' second, pausing a second after each. The first failed upload returns False, which halts the
    ''' timer at stage 2.
    ''' </summary>
    Private Function SendOutboxToFTP() As Boolean
        Dim sOutboxFolder As String
        Dim sInboxFolder As String
        Dim sOutBoxFiles As String()
        Dim i As Integer

        Dim sRemoteTarget As String

        sOutboxFolder = GetMyDaldarixFolder() & "\OutBox"
        sInboxFolder = "/MobileSends"

        sOutBoxFiles = Directory.GetFiles(sOutboxFolder)

        For i = 1 To 2
            For Each sFile As String In sOutBoxFiles

                ' And binds tighter than Or, so this reads (pass 1 and JPG) or (pass 2 and not
                ' JPG); each file is sent in exactly one pass.
                If i = 1 And Path.GetExtension(sFile).ToUpper = ".JPG" Or i = 2 And Path.GetExtension(sFile).ToUpper <> ".JPG" Then
                    sRemoteTarget = sInboxFolder & "/" & Path.GetFileName(sFile)
                    If Not myFTP.RetryedSend(sFile, sRemoteTarget, True) Then Return False
                    _iUploadCount = _iUploadCount + 1
                    pauseForSecs(1)

                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Strips dots and then spaces and adds a "K-" prefix: "Map v1.2 A" becomes "K-Mapv12A".
    ''' </summary>
    Private Function mkFTPSafe(s As String) As String
        s = s.Replace(".", "")
        s = "K-" & s.Replace(" ", "")
        Return s
    End Function

    ''' <summary>
    ''' Stage 4. A missing forms folder or server audit file counts as success so the sync can
    ''' continue. When the server's Audit.txt text differs from the local copy, every listed form is
    ''' downloaded, and only after all succeed is the server audit copied over the local one; a
    ''' partial download therefore leaves the audits different and is retried on the next sync.
    ''' </summary>
    Private Function RetreiveFormsFromFTP() As Boolean
        Dim sFormList As List(Of String)
        Dim sFormAuditRemote As String
        Dim sFormAuditLocal As String
        Dim sOnBoardAuditLocal As String
        Dim sFormOnServeAudit As String
        Dim sFormOnBoardAudit As String
        Dim sLocalFormsFolder As String


        Dim sFormsFolder As String = "\Forms"
        sFormList = myFTP.GetFileList(sFormsFolder)
        If sFormList Is Nothing Then
            UpdateStatus("No Forms Folder")
            pauseForSecs(3)
            Return True
        End If

        sFormAuditLocal = GetMyDaldarixFolder() & "\Forms\ServerAudit.txt"
        sFormAuditRemote = "\Forms\Audit.txt"
        If myFTP.RetrieveFromFTP(sFormAuditRemote, sFormAuditLocal, False) = False Then
            UpdateStatus("No Audit File")
            pauseForSecs(3)
            Return True
        End If

        sFormOnServeAudit = ReadCompleteFile(sFormAuditLocal)

        sOnBoardAuditLocal = GetMyDaldarixFolder() & "\Forms\Audit.txt"
        sFormOnBoardAudit = ReadCompleteFile(sOnBoardAuditLocal)

        If sFormOnServeAudit = sFormOnBoardAudit Then
            UpdateStatus("All forms OK")
            pauseForSecs(3)
            Return True
        End If

        sLocalFormsFolder = GetMyDaldarixFolder() & "\Forms"
        For Each sFormFile As String In sFormList
            If Not myFTP.RetryedRetrieve(sFormFile, sLocalFormsFolder & "\" & Path.GetFileName(sFormFile), False) Then Return False

        Next

        File.Copy(sFormAuditLocal, sOnBoardAuditLocal, True)
        Return True
    End Function

    ''' <summary>
    ''' Turns a CSV whose first line holds column names into JFL records like ConvertCSVtoJFL, but
    ''' consecutive rows with the same first column merge into one record. Each repeat row adds
    ''' EXTRAn built from columns 3, 4, 5 and 1: rows "F1,a,b,c,d,e" then "F1,x,y,z,w,v" give one
    ''' record ending with EXTRA1:"z w v (x)". A record is written only when a new first-column
    ''' value starts or input ends; non-adjacent repeats start separate records.
    ''' </summary>
    Private Function ConvertLANVIVANCSVtoJFL(sCSV As String) As Boolean
        UpdateStatus("From Lanvivan CSV")
        pauseForSecs(1)
        Dim sJFL As String = Path.ChangeExtension(sCSV, ".JFL")
        Dim sR As StreamReader
        Dim sW As StreamWriter
        Dim sLine As String
        Dim aHeader() As String
        Dim i As Integer
        Dim sExtra As String
        Dim sOldFOID As String
        Dim sOldJSON As String
        Dim iPlotCount As Integer


        sR = New StreamReader(sCSV)
        sW = New StreamWriter(sJFL)
        aHeader = Nothing
        sOldFOID = ""
        sOldJSON = ""
        iPlotCount = 0

        Do
            sLine = sR.ReadLine()
            If sLine Is Nothing Then
                Exit Do
            End If

            If aHeader Is Nothing Then
                ' Splitting on every comma does not honour quoted fields, so a quoted comma shifts
                ' the columns.
                aHeader = sLine.Split(",")
            Else
                Dim aD() As String = sLine.Split(",")
                ' Repeat rows must have at least six columns, as columns 1 to 5 are read.
                If aD(0) = sOldFOID Then
                    sExtra = ""
                    iPlotCount = iPlotCount + 1

                    sExtra = aD(3) & " " & aD(4) & " " & aD(5) & " (" & aD(1) & ")"

                    If sExtra <> "" Then
                        sOldJSON = sOldJSON & ",EXTRA" & iPlotCount & ":""" & sExtra & """"
                    End If
                Else
                    ' Flushes the previous identifier's record before starting the new one.
                    If sOldJSON <> "" Then
                        sW.WriteLine("{" & sOldJSON & "},")
                    End If

                    sOldJSON = "_CLASS:""PLOT"",_FOID:""" & aD(0) & """,_GEOM:""POINT(0 0)"",_STYLE:""Green,112"""

                    For i = 1 To Math.Min(aD.Length, aHeader.Length) - 1
                        Try
                            sOldJSON = sOldJSON & "," & aHeader(i) & ":""" & aD(i) & """"
                        Catch
                            ' An exception empties the record so no line is written for this
                            ' identifier.
                            sOldJSON = ""

                            Exit For
                        End Try

                    Next
                    sOldFOID = aD(0)
                    ' EXTRA numbering restarts at 1 for each new identifier.
                    iPlotCount = 0
                End If

            End If
        Loop
        ' Writes the last record, which the loop never flushes.
        If sOldJSON <> "" Then
            sW.WriteLine("{" & sOldJSON & "},")
        End If
        sR.Close()
        sW.Close()

        MessageBox.Show("Done")
    End Function
    ''' <summary>
    ''' The first line supplies column names; each later row becomes one line with fixed _CLASS,
    ''' point geometry and style, column 0 as _FOID, and the other columns named by the header, up
    ''' to the shorter of row and header. Header "ID,Name,Area" and row "P1,Oak,3" give
    ''' {_CLASS:"PLOT",_FOID:"P1",_GEOM:"POINT(0 0)",_STYLE:"Green,112",Name:"Oak",Area:"3"},.
    ''' </summary>
    Private Function ConvertCSVtoJFL(ByVal sCSV As String) As Boolean
        UpdateStatus("From CSV")
        pauseForSecs(1)
        Dim sJFL As String = Path.ChangeExtension(sCSV, ".JFL")
        Dim sR As StreamReader
        Dim sW As StreamWriter
        Dim sLine As String
        Dim aHeader() As String
        Dim s As String
        Dim i As Integer

        sR = New StreamReader(sCSV)
        sW = New StreamWriter(sJFL)
        aHeader = Nothing

        Do
            sLine = sR.ReadLine()
            If sLine Is Nothing Then
                Exit Do
            End If

            If aHeader Is Nothing Then
                aHeader = sLine.Split(",")
            Else
                Dim aD() As String = sLine.Split(",")

                s = "{_CLASS:""PLOT"",_FOID:""" & aD(0) & """,_GEOM:""POINT(0 0)"",_STYLE:""Green,112"""

                For i = 1 To Math.Min(aD.Length, aHeader.Length) - 1
                    Try
                        s = s & "," & aHeader(i) & ":""" & aD(i) & """"
                    Catch
                        ' An exception drops the whole row instead of writing a partial record.
                        s = ""
                        Exit For
                    End Try

                Next
                If s <> "" Then
                    s = s & "},"
                    sW.WriteLine(s)
                End If
            End If

        Loop

        sR.Close()
        sW.Close()

        MessageBox.Show("Done")
    End Function
    ''' <summary>
    ''' Writes one JSON line as a CSV row, optionally preceded by its field names. For fields _CLASS
    ''' and A with values PLOT and 1,2 the header is "_CLASS,A" and the row is PLOT,"1,2"; values
    ''' with commas are quoted, but embedded quotes are not escaped.
    ''' </summary>
    Private Sub OutputCSVline(sw As StreamWriter, sJSON As String, bIncludeHeader As Boolean)
        Dim sFields As String = ""
        Dim sValues As String = ""
        Dim aFields As List(Of String)
        Dim s As String
        Dim v As String

        aFields = ExtractJSONFieldNames(sJSON)
        For Each s In aFields
            sFields = sFields & s & ","
            v = ExtractJSONfield(s, sJSON)
            If v.Contains(",") Then v = """" & v & """"
            sValues = sValues & v & ","
        Next
        If bIncludeHeader Then sw.WriteLine(sFields.Trim(","))
        ' Drops the trailing comma; Math.Max keeps the length at zero when there are no fields.
        sw.WriteLine(sValues.Substring(0, Math.Max(sValues.Length - 1, 0)))
    End Sub

    ''' <summary>
    ''' Writes a CSV beside the JFL, one row per line, emitting a header whenever _CLASS differs
    ''' from the previous line's. Lines grouped by class get one header each, while alternating
    ''' classes repeat headers; a first line with an empty _CLASS gets no header because oldClass
    ''' starts empty.
    ''' </summary>
    Private Function ConvertJFLtoCSV(ByVal sJFL As String) As Boolean
        UpdateStatus("To CSV")
        pauseForSecs(1)
        If File.Exists(sJFL) = False Then Return False
        Dim sCSV As String = Path.ChangeExtension(sJFL, ".CSV")
        Dim sR As StreamReader
        Dim sW As StreamWriter
        Dim sLine As String
        Dim sClass As String
        Dim oldClass As String

        Dim bHeader As Boolean


        sR = New StreamReader(sJFL)
        sW = New StreamWriter(sCSV)

        oldClass = ""

        Do
            sLine = sR.ReadLine
            If sLine Is Nothing Then
                Exit Do
            End If

            sClass = ExtractJSONfield("_CLASS", sLine)

            bHeader = False
            If oldClass <> sClass Then
                bHeader = True
            End If

            OutputCSVline(sW, sLine, bHeader)

            oldClass = sClass

        Loop

        sR.Close()
        sW.Close()

        MessageBox.Show("Done")
    End Function

    Private Function RemoveTopLevelFolder(ByVal sFile As String) As String

        Dim i As Integer

        ' Searching from index 1 skips a leading backslash: "\OS DATA\Area1\t.jpg" becomes
        ' "\Area1\t.jpg"; a path with no later backslash is returned unchanged.
        i = sFile.IndexOf("\", 1)
        If i > 0 Then sFile = sFile.Substring(i)
        Return sFile
    End Function

    ''' <summary>
    ''' True when any segment, split on either slash, contains ".." and has only dots and spaces:
    ''' "\a\..\b" and "\a\ ...\b" match, but "\a..b\c" and "\.\c" do not.
    ''' </summary>
    Private Function HasParentSegment(ByVal sRelative As String) As Boolean
        For Each sPart As String In sRelative.Split(New Char() {"\"c, "/"c})
            If sPart.Contains("..") AndAlso sPart.Trim(New Char() {" "c, "."c}) = "" Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Removes cached vector and K-Maps tiles from the temp folder before maps are refreshed.
    ''' </summary>
    Private Sub ClearTempCache()
        DeleteFiles(GetTempFolder() & "\Vector", "*.PMM")
        DeleteFiles(GetTempFolder() & "\K-Maps", "*.JPG")
    End Sub

    ''' <summary>
    ''' Stage 6. Lists the remote map tree recursively, either all of "\OS DATA" or only its
    ''' MAPSYNCFOLDER subfolder, and mirrors it into the mobile mapping folder. Files are fetched
    ''' when their local length differs from the listed size, or always when a subfolder is
    ''' configured; a failed retrieval returns False and halts the sync.
    ''' </summary>
    Private Function RetreiveMapsFromFTP() As Boolean
        Dim sList As List(Of String)
        Dim sRemoteFolder As String = "\OS DATA"
        Dim sMappingSync As String = GetConfigSetting("MAPSYNCFOLDER")
        Dim bAlwaysGet As Boolean = False

        If sMappingSync <> "" Then
            sRemoteFolder = sRemoteFolder & "\" & sMappingSync
            bAlwaysGet = True
        End If
        ClearTempCache()

        Dim sMappingFolder As String
        Dim sFile As String

        sMappingFolder = GetMyMappingMobileFolder()
        sList = New List(Of String)
        pauseForSecs(1)
        If Not myFTP.GetRecursiveFileList(sRemoteFolder, sList) Then Return False

        If sList Is Nothing Then
            UpdateStatus("No Maps")
            pauseForSecs(1)
            Return True
        End If
        _MapsToDownload = sList.Count
        If _MapsToDownload = 0 Then
            UpdateStatus("0 Mapping Files")
            pauseForSecs(1)
            Return True
        End If

        pelritoProgressBar.SetMax(5 + _FilesToSend + _FilesToDownload + _MapsToDownload)

        For Each sFileSize As String In sList

            ' Each list entry is "path=size", for example "\OS DATA\T\t1.jpg=2048".
            Dim sFTPFile As String = getCSVField(0, sFileSize, "=")
            Dim iRemoteSize As Integer = getCSVFieldI(1, sFileSize, "=")

            sFile = RemoveTopLevelFolder(sFTPFile)
            ' With a configured subfolder two leading folders are removed, so "\OS
            ' DATA\Area1\T\t1.jpg" maps to "\T\t1.jpg" under the mapping folder; otherwise only
            ' "\OS DATA" is removed.
            If sMappingSync = "" Then
            Else
                sFile = RemoveTopLevelFolder(sFile)
            End If
            ' Paths containing a parent segment are never written, but they still count toward
            ' progress.
            If HasParentSegment(sFile) Then
                UpdateStatus("#Skipping " & Path.GetFileName(sFile))
                _iMapsDownloadCount = _iMapsDownloadCount + 1
                Continue For
            End If
            sFile = sMappingFolder & sFile
            Directory.CreateDirectory(Path.GetDirectoryName(sFile))

            If bAlwaysGet Or GetFileLength(sFile) <> iRemoteSize Then
                UpdateStatus("#Retrieving " & Path.GetFileName(sFile))
                If Not myFTP.RetryedRetrieve(sFTPFile, sFile, bAlwaysGet) Then Return False
            Else
                UpdateStatus("#Skipping " & Path.GetFileName(sFile))

            End If
            _iMapsDownloadCount = _iMapsDownloadCount + 1
            pauseForSecs(0.1)
        Next


        Return True
    End Function

    ''' <summary>
    ''' Stage 3. Downloads every file in the remote folder named by the USERNAME setting. JFL and
    ''' CSV files go into a job data subfolder named after the file, others into the local inbox,
    ''' and each CSV is then converted to a JFL in the same folder. The first failed download
    ''' returns False and halts the sync.
    ''' </summary>
    Private Function RetreiveMyInboxFromFTP() As Boolean
        Dim sList As List(Of String)
        Dim sInboxFolder As String = GetConfigSetting("USERNAME")
        Dim sSaveTo As String
        Dim sSaveFolder As String

        sList = myFTP.GetFileList(sInboxFolder)

        If sList Is Nothing Then
            UpdateStatus("No Assignments")
            pauseForSecs(1)
            Return True
        End If

        _FilesToDownload = sList.Count
        If _FilesToDownload = 0 Then
            UpdateStatus("0 Assignments")
            pauseForSecs(1)
            Return True
        End If

        pelritoProgressBar.SetMax(5 + _FilesToSend + _FilesToDownload)

        For Each sFtpFile As String In sList


            sSaveTo = ""
            If Path.GetExtension(sFtpFile).ToUpper = ".JFL" Or Path.GetExtension(sFtpFile).ToUpper = ".CSV" Then
                sSaveFolder = GetMyJobDataFolder() & "\" & Path.GetFileNameWithoutExtension(sFtpFile)
                Directory.CreateDirectory(sSaveFolder)
                sSaveTo = sSaveFolder & "\" & Path.GetFileName(sFtpFile)
            Else
                sSaveFolder = GetMyDaldarixFolder() & "\inbox"
                Directory.CreateDirectory(sSaveFolder)
                sSaveTo = sSaveFolder & "\" & Path.GetFileName(sFtpFile)
            End If

            If Not myFTP.RetrieveFromFTP(sFtpFile, sSaveTo, True) Then Return False
            _iDownloadCount = _iDownloadCount + 1

            If Path.GetExtension(sFtpFile).ToUpper = ".CSV" Then
                ' The COMPANY setting chooses the merging CSV layout over the plain one.
                If GetConfigSetting("COMPANY").ToUpper = "LANVIVAN" Then
                    ConvertLANVIVANCSVtoJFL(sSaveTo)
                Else
                    ConvertCSVtoJFL(sSaveTo)
                End If

            End If
        Next


        Return True
    End Function

    Private Sub eFTPProgrss(ByVal s As String)
        UpdateStatus(s)
    End Sub

    Private Sub eFTPError(ByVal s As String)
        UpdateStatus(s)
    End Sub

    ''' <summary>
    ''' Called on each stage 1 run; the handlers send FTP progress and error text to the status
    ''' label through UpdateStatus.
    ''' </summary>
    Private Sub SetupFTP()

        myFTP = New pelritoFTP
        myFTP.ReadConfigFromSettings()

        AddHandler myFTP.eProgressMessage, AddressOf eFTPProgrss
        AddHandler myFTP.eErrorMessage, AddressOf eFTPError

    End Sub

    Private Sub TimerProgress_Tick(sender As System.Object, e As System.EventArgs) Handles TimerProgress.Tick
        ' Disarming first means each tick runs one stage; only a stage that completes re-arms the
        ' timer at the end, so an early Exit Sub leaves the form waiting for lnkAbort.
        TimerProgress.Enabled = False

        If _iStage = 0 Then
            UpdateStatus("Compiling Queue")
            ExtractChangesFromCurrentJob()  'determine if this is an Append or a PRI etc, and depending on config
            _iStage = 1

        ElseIf _iStage = 1 Then
            If _bViaFTP Then
                SetupFTP()


                ' A failed connection leaves _iStage at 1 and the timer off.
                If myFTP.connect(True) = False Then
                    Exit Sub
                End If
            End If
            _iStage = 2
        ElseIf _iStage = 2 Then

            If _bViaFTP Then
                UpdateStatus("Sending updates")
                If SendOutboxToFTP() = False Then Exit Sub
                lblSummary.Text = ""
            End If

            _iStage = 3
        ElseIf _iStage = 3 Then

            If _bViaFTP Then
                UpdateStatus("Downloading jobs")
                If RetreiveMyInboxFromFTP() = False Then Exit Sub
                lblSummary.Text = ""
            End If

            _iStage = 4

        ElseIf _iStage = 4 Then

            If _bViaFTP Then
                UpdateStatus("Checking Forms")
                If RetreiveFormsFromFTP() = False Then Exit Sub
                lblSummary.Text = ""
            End If


            _iStage = 5
        ElseIf _iStage = 5 Then

            ' Maps need both an FTP sync and the MapSync toggle; otherwise the result stage
            ' follows directly.
            If _bViaFTP And _bGetMaps Then
                _iStage = 6
            Else
                _iStage = 999
            End If

        ElseIf _iStage = 6 Then

            UpdateStatus("Checking Maps")
            If RetreiveMapsFromFTP() = False Then Exit Sub
            _iStage = 999

        ElseIf _iStage = 999 Then
            ' Disconnects only when an FTP session was created; a local-only sync never makes one.
            If Not myFTP Is Nothing Then
                myFTP.connect(False)
            End If

            If _bViaFTP Then
                lblSummary.Text = _iUploadCount & " File(s) sent" & System.Environment.NewLine & _iDownloadCount & " Job(s) retrieved"
                UpdateStatus("Sync Complete")
            Else
                UpdateStatus("Copied to Outbox")
            End If

            ' The same link now acts as the OK button; its click moves to stage 9999, which closes
            ' the form.
            lnkAbort.Text = "OK"
            TimerProgress.Enabled = False
            Exit Sub
        ElseIf _iStage > 999 Then

            Me.Close()
            Exit Sub
        Else
        End If
        TimerProgress.Enabled = True

    End Sub

    ''' <summary>
    ''' Disconnects any open FTP session, then moves past 999 and re-arms the timer so the next tick
    ''' closes the form, whether the sync had stopped, finished or was still running.
    ''' </summary>
    Private Sub lnkAbort_Click(sender As System.Object, e As System.EventArgs) Handles lnkAbort.Click

        If _bViaFTP Then
            If Not myFTP Is Nothing Then
                If myFTP.isConnected Then
                    myFTP.connect(False)
                End If

            End If
        End If
        _iStage = 9999
        TimerProgress.Enabled = True
    End Sub

    Private Sub pelritoProgressBar_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Flips map syncing and saves the choice in the MapSync setting, which ResetLastMapSyncEnabled
    ''' reads on the next load.
    ''' </summary>
    Private Sub lnkMapSync_Click(sender As System.Object, e As System.EventArgs) Handles lnkMapSync.Click
        _bGetMaps = Not _bGetMaps
        If Not _bGetMaps Then
            lnkMapSync.Text = "MapSync: Off"
            SetConfigSetting("MapSync", "Off")
            Exit Sub
        Else
            SetConfigSetting("MapSync", "On")
            lnkMapSync.Text = "MapSync: Active"
        End If

    End Sub

    ''' <summary>
    ''' The map link is shown for the LANVIVAN company or when a map sync folder is configured; map
    ''' syncing starts enabled only when the saved MapSync setting is "On".
    ''' </summary>
    Private Sub ResetLastMapSyncEnabled()
        If GetConfigSetting("COMPANY").ToUpper = "LANVIVAN" Then
            lnkMapSync.Visible = True
        End If
        If GetConfigSetting("MAPSYNCFOLDER") <> "" Then
            lnkMapSync.Visible = True
        End If
        If GetConfigSetting("MapSync") = "On" Then
            _bGetMaps = True
            lnkMapSync.Text = "MapSync: Active"
        End If
    End Sub

    Private Sub pelritoProgressBar_Click_1(sender As Object, e As EventArgs) Handles pelritoProgressBar.Click

    End Sub
End Class
