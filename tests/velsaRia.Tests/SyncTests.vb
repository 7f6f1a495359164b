''' <summary>
''' Each test writes the settings and files a job reads, runs a new frmSync as the program does,
''' against a real pyftpdlib server where the job syncs, then reads both sides.
''' </summary>
Public Class SyncTests
    Implements IDisposable

    ''' <summary>
    ''' This is the same folder that GetMyDaldarixFolder builds beside the executable, so the form
    ''' under test reads and writes here. It is Shared, and the constructor wipes it before every
    ''' test, so two tests using it at once would spoil each other's files.
    ''' </summary>
    Shared ReadOnly sData As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Daldarix")
    ''' <summary>
    ''' Each test instance gets its own server root, because the Guid in "N" format adds 32 hex
    ''' digits with no dashes. Dispose deletes it.
    ''' </summary>
    ReadOnly sRoot As String = Path.Combine(Path.GetTempPath(), "velsaRiaFTP" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' This value is stored as CURRENTJOB. The "/" separators work because the tests run on Linux,
    ''' where they use /usr/bin/python3 and /proc.
    ''' </summary>
    ReadOnly sJob As String = sData & "/Jobs/A12/A12.JFL"
    ''' <summary>
    ''' Holds every text the status and summary labels take, in order. Tests can then check messages
    ''' that a later stage overwrites.
    ''' </summary>
    ReadOnly aSeen As New List(Of String)
    Dim oServer As Diagnostics.Process
    Dim iPort As Integer
    ''' <summary>
    ''' Counts the extra windows that the timer in Start closed.
    ''' </summary>
    Dim iBoxes As Integer

    ''' <summary>
    ''' xUnit makes a new instance for every test, so this runs first each time. MobileSends must
    ''' exist on the server before an upload writes into it.
    ''' </summary>
    Sub New()
        If Directory.Exists(sData) Then Directory.Delete(sData, True)
        Directory.CreateDirectory(sRoot & "/MobileSends")
    End Sub

    ''' <summary>
    ''' Forms close first so no sync stage is still talking to the server when it is killed. The
    ''' server is stopped only if the test started one.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        CloseAll()
        ' WaitForExit makes sure the process no longer holds files in sRoot before that folder is
        ' deleted.
        If oServer IsNot Nothing Then oServer.Kill() : oServer.WaitForExit()
        Directory.Delete(sRoot, True)
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the OS pick a free port. The listener is stopped again so the server
    ''' can bind that number.
    ''' </summary>
    Private Sub StartServer()
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start() : iPort = CType(oListener.LocalEndpoint, Net.IPEndPoint).Port : oListener.Stop()
        ' -w gives write access, -d sets sRoot as the root, and -u/-P match the FTPUSER and
        ' FTPPASSWORD that Settings writes.
        oServer = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("/usr/bin/python3",
            String.Format("-m pyftpdlib -i 127.0.0.1 -p {0} -w -d ""{1}"" -u u -P p", iPort, sRoot)) With {.UseShellExecute = False, .RedirectStandardError = True})
        ' Reading the redirected stderr keeps the server from stalling on a full pipe.
        oServer.BeginErrorReadLine()
        ' Polls for up to about 10 seconds (100 tries, 100 ms apart). If the port never answers,
        ' the method returns quietly and the test fails at its own asserts.
        For i As Integer = 1 To 100
            Try
                Using oClient As New Net.Sockets.TcpClient("127.0.0.1", iPort)
                    Exit Sub
                End Using
            Catch
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Writes the settings file: the pairs given, then the test server's keys (the first wins).
    ''' </summary>
    Private Sub Settings(ParamArray aPairs() As String)
        ' GetConfigSetting uses List.Find, which returns the first match. So
        ' Settings("FTPPASSWORD=wrong") puts that line before FTPPASSWORD=p, and "wrong" is used.
        ' The port is read here, so StartServer must run before Settings.
        Put(sData, "Config.txt", String.Join(vbLf, aPairs.Concat({"FTPSERVER=127.0.0.1", "FTPPORT=" & iPort, "FTPUSER=u", "FTPPASSWORD=p", "USERNAME=user1", "CURRENTJOB=" & sJob})))
    End Sub

    Private Sub Put(sFolder As String, sFile As String, sText As String)
        ' Creates the parent folders, so nested names such as "Jobs/A12/A12.JFL" can be written in
        ' one call.
        Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(sFolder, sFile)))
        File.WriteAllText(Path.Combine(sFolder, sFile), sText)
    End Sub

    Private Function Read(sFolder As String, sFile As String) As String
        Return File.ReadAllText(Path.Combine(sFolder, sFile))
    End Function

    Private Sub CloseAll()
        ' ToList takes a snapshot first, because closing a form removes it from OpenForms while
        ' the loop is still running.
        For Each oForm As Form In Application.OpenForms.Cast(Of Form).ToList()
            oForm.Close()
        Next
    End Sub

    ''' <summary>
    ''' Shows a new frmSync that records every status and summary text, with a timer that closes
    ''' any message box it opens.
    ''' </summary>
    Private Function Start() As velsaRia.frmSync
        ' Closes any frmSync left from an earlier Start in the same test.
        CloseAll()
        Dim f As New velsaRia.frmSync
        ' Controls(name) finds a direct child of the form by its Name. Every text change is added
        ' to aSeen.
        AddHandler f.Controls("lblStatus").TextChanged, Sub(s, e) aSeen.Add(CType(s, Control).Text)
        AddHandler f.Controls("lblSummary").TextChanged, Sub(s, e) aSeen.Add(CType(s, Control).Text)
        ' This Windows Forms timer ticks only while messages are pumped, that is, inside WaitFor
        ' or the form's own DoEvents waits.
        Dim oCloser As New Timer With {.Interval = 200}
        AddHandler oCloser.Tick, Sub()
                                     ' Any open form other than f is taken to be a message box. It
                                     ' is closed and counted in iBoxes.
                                     For Each oBox As Form In Application.OpenForms.Cast(Of Form).Where(Function(o) o IsNot f).ToList()
                                         oBox.Close() : iBoxes += 1
                                     Next
                                 End Sub
        ' Without this, the timer would keep running after f closes and would close the next
        ' frmSync that Start creates.
        AddHandler f.FormClosed, Sub() oCloser.Dispose()
        oCloser.Start()
        ' Show returns at once, unlike ShowDialog, so the test can pump messages and inspect the
        ' form while it syncs.
        f.Show()
        Return f
    End Function

    ''' <summary>
    ''' DoEvents lets the form's timer and stages run on this thread. When time runs out the method
    ''' just returns, so callers must assert afterwards.
    ''' </summary>
    Private Sub WaitFor(fDone As Func(Of Boolean), Optional iSecs As Integer = 90)
        Dim dEnd As Date = Date.Now.AddSeconds(iSecs)
        Do Until fDone() OrElse Date.Now > dEnd
            Application.DoEvents() : Threading.Thread.Sleep(20)
        Loop
    End Sub

    Private Function Finished(f As Form) As Func(Of Boolean)
        ' OrElse checks IsDisposed first, so Controls is never read on a disposed form. The tests
        ' treat the abort link reading "OK" as the end of a sync.
        Return Function() f.IsDisposed OrElse f.Controls("lnkAbort").Text = "OK"
    End Function

    Private Function Sync() As velsaRia.frmSync
        Dim f As velsaRia.frmSync = Start()
        WaitFor(Finished(f))
        Return f
    End Function

    Private Sub Click(f As Form, sName As String)
        ' OnClick is protected, so reflection calls it. This raises Click as a user click would.
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(f.Controls(sName), {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Established TCP connections to the test server, read from /proc/net/tcp.
    ''' </summary>
    Private Function ServerConnections() As Integer
        ' /proc/net/tcp shows ports as four uppercase hex digits. For example, port 2121 becomes
        ' ":0849".
        Dim sPort As String = ":" & iPort.ToString("X4")
        ' Column 1 is the local address, column 2 the remote one, and column 3 the state, where
        ' "01" means established. The header row's state column reads "st", so it is never
        ' counted. A loopback connection can count at both ends, so callers only compare the
        ' result with 0.
        Return File.ReadAllLines("/proc/net/tcp").Select(Function(s) s.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).Count(Function(a) a(3) = "01" AndAlso (a(1).EndsWith(sPort) Or a(2).EndsWith(sPort)))
    End Function

    ''' <summary>
    ''' Renders the control off-screen and reads its middle pixel. For a 200×100 control, that is
    ''' pixel (100, 50).
    ''' </summary>
    Private Function CentreColour(c As Control) As Integer
        Using oBitmap As New Bitmap(c.Width, c.Height)
            c.DrawToBitmap(oBitmap, New Rectangle(0, 0, c.Width, c.Height))
            Return oBitmap.GetPixel(c.Width \ 2, c.Height \ 2).ToArgb()
        End Using
    End Function

    <Fact>
    Sub StartOpensTheWindowAndItsTimerRunsTheStages()
        Settings("SYNC=")
        Dim f As velsaRia.frmSync = Start()
        Assert.Equal(New Size(400, 500), f.Size)
        ' The progress control paints its full image from the bottom up. Its centre changes only
        ' once at least half the height is full, so it must differ here and match orange at the
        ' end.
        Assert.NotEqual(Color.Orange.ToArgb(), CentreColour(f.Controls("pelritoProgressBar")))
        WaitFor(Finished(f))
        Assert.Equal("Copied to Outbox", f.Controls("lblStatus").Text)
        Assert.Equal(Color.Orange.ToArgb(), CentreColour(f.Controls("pelritoProgressBar")))
        ' No job file was written, so nothing is copied even though the status reports the copy.
        Assert.Empty(Directory.GetFiles(sData & "/OutBox"))
    End Sub

    <Fact>
    Sub QueueCopiesTheJobAndItsLogToTheOutbox()
        Put(sData, "Jobs/A12/A12.JFL", "{_CLASS:""PLOT"",_FOID:""P1""}" & vbCrLf)
        Put(sData, "Jobs/A12/A12.LOG", "log")
        ' With OUTBOXFORMAT=Device, outbox names take the DEVICE prefix: A12.JFL becomes
        ' D1A12.JFL.
        Settings("SYNC=", "OUTBOXFORMAT=Device", "DEVICE=D1")
        Dim f As velsaRia.frmSync = Sync()
        Assert.Equal(Read(sData, "Jobs/A12/A12.JFL"), Read(sData, "OutBox/D1A12.JFL"))
        Assert.Equal("log", Read(sData, "OutBox/D1A12.LOG"))
        Assert.Equal("Copied to Outbox", f.Controls("lblStatus").Text)
    End Sub

    <Fact>
    Sub ChangesOnlySendsTheEditsAfterTheLastMarker()
        ' Only P3 is both edited and after the last "Job Sent" marker, so it alone is sent. Its
        ' comma inside quotes must not split the field. The trailing "" makes the text end in
        ' CR/LF.
        Dim sOld As String = String.Join(vbCrLf, "{_CLASS:""PLOT"",_FOID:""P1"",Name:""北海道札幌市中央区"",_EDITTED:""Yes""}", "{Comment:""Job Sent @ 2026-01-01"",}",
            "{_CLASS:""PLOT"",_FOID:""P2""}", "{_CLASS:""PLOT"",_FOID:""P3"",Name:""Oak, old"",_EDITTED:""Yes""}", "")
        Put(sData, "Jobs/A12/A12.JFL", sOld)
        Settings("SYNC=Change")
        Sync()
        Dim aSent As String() = Directory.GetFiles(sData & "/OutBox")
        Assert.Single(aSent)
        ' A partial send goes out as the job name with four digits in brackets.
        Assert.Matches("A12\(\d{4}\)\.JFL$", aSent(0))
        Assert.Equal({"{_CLASS:""PLOT"",_FOID:""P3"",Name:""Oak, old"",_EDITTED:""Yes""}"}, File.ReadAllLines(aSent(0)))
        ' The job must keep its old text byte for byte, including the non-ASCII value, and gain
        ' exactly one new marker line ending in CR/LF. Escape makes braces and quotes match
        ' literally, and \z anchors the very end.
        Assert.Matches("^" & Text.RegularExpressions.Regex.Escape(sOld) & "\{Comment:""Job Sent @ [^\r\n]+"",\}\r\n\z", File.ReadAllText(sJob))
    End Sub

    <Fact>
    Sub ChangesOnlyRulesNothingToSendAndForceAllSend()
        Dim sPlain As String = "{_CLASS:""PLOT"",_FOID:""P1""}" & vbCrLf
        Put(sData, "Jobs/A12/A12.JFL", sPlain)
        Settings("SYNC=Change")
        Sync()
        ' With no _EDITTED line, nothing is sent and the job is left as it was. One message box is
        ' shown instead.
        Assert.Empty(Directory.GetFiles(sData & "/OutBox"))
        Assert.Equal(sPlain, Read(sData, "Jobs/A12/A12.JFL"))
        Assert.Equal(1, iBoxes)

        ' A ForceAllSend line sends the whole job under its plain name, with no bracketed number.
        Put(sData, "Jobs/A12/A12.JFL", "{ForceAllSend:""Yes""}" & vbCrLf & sPlain)
        Sync()
        Assert.Equal(Read(sData, "Jobs/A12/A12.JFL"), Read(sData, "OutBox/A12.JFL"))
    End Sub

    <Fact>
    Sub CsvExportWritesAHeaderWhereverTheClassChanges()
        ' The expected header row is "_CLASS" plus the field names, repeated whenever _CLASS
        ' differs from the row before. So the return to A after B gets its own header. The value
        ' "2, b" is quoted because it holds a comma.
        Put(sData, "Jobs/A12/A12.JFL", String.Join(vbCrLf, "{_CLASS:""A"",N:""1""}", "{_CLASS:""A"",N:""2, b""}", "{_CLASS:""B"",M:""3""}", "{_CLASS:""A"",N:""4""}", ""))
        Put(sData, "Jobs/A12/A12.CSV", "")
        Settings("SYNC=")
        Sync()
        Assert.Equal({"_CLASS,N", "A,1", "A,""2, b""", "_CLASS,M", "B,3", "_CLASS,N", "A,4"}, File.ReadAllLines(sData & "/OutBox/A12.CSV"))
    End Sub

    <Fact>
    Sub UploadSendsTheOutboxJpgsFirstAndEmptiesIt()
        ' StartServer comes before Settings because Settings writes iPort.
        StartServer()
        Put(sData, "OutBox/A1.JFL", "job")
        Put(sData, "OutBox/Z9.JPG", "jpg")
        Settings("SYNC=Cloud")
        Sync()
        Assert.Equal("job", Read(sRoot, "MobileSends/A1.JFL"))
        ' The server's write times show that the JPG arrived before the JFL.
        Assert.True(File.GetLastWriteTime(sRoot & "/MobileSends/Z9.JPG") < File.GetLastWriteTime(sRoot & "/MobileSends/A1.JFL"))
        Assert.Empty(Directory.GetFiles(sData & "/OutBox"))
        Assert.Contains("2 File(s) sent" & Environment.NewLine & "0 Job(s) retrieved", aSeen)
        ' The server has no user1 or Forms folder, so those stages report that they found nothing.
        Assert.Contains("No Assignments", aSeen)
        Assert.Contains("No Forms Folder", aSeen)
    End Sub

    <Fact>
    Sub RefusedLoginStaysInTheStatusLineUntilAbortClosesTheWindow()
        StartServer()
        Settings("SYNC=Cloud", "FTPPASSWORD=wrong")
        Dim f As velsaRia.frmSync = Start()
        ' "Authentication failed." is the server's own reply to a wrong password. The 2 seconds
        ' that follow only pump messages, to show the text and the Abort link stay as they are.
        WaitFor(Function() f.Controls("lblStatus").Text = "Authentication failed.", 30)
        WaitFor(Function() False, 2)
        Assert.Equal("Authentication failed.", f.Controls("lblStatus").Text)
        Assert.Equal("Abort", f.Controls("lnkAbort").Text)
        Click(f, "lnkAbort")
        WaitFor(Function() f.IsDisposed, 5)
        Assert.True(f.IsDisposed)
    End Sub

    <Fact>
    Sub AssignmentsComeDownIntoJobFoldersAndLeaveTheServer()
        StartServer()
        ' Files come from the folder named by USERNAME, and each is deleted from the server once
        ' fetched.
        Put(sRoot, "user1/A1.JFL", "{_FOID:""A""}")
        Put(sRoot, "user1/B2.CSV", "FOID,Name" & vbCrLf & "P7,Oak" & vbCrLf)
        Put(sRoot, "user1/notes.txt", "n")
        Settings("SYNC=Cloud")
        Sync()
        Assert.Equal("{_FOID:""A""}", Read(sData, "Jobs/A1/A1.JFL"))
        ' A CSV row becomes a PLOT line: FOID becomes _FOID, a default _GEOM and _STYLE are added,
        ' the other columns keep their names, and the line ends in "},".
        Assert.Equal({"{_CLASS:""PLOT"",_FOID:""P7"",_GEOM:""POINT(0 0)"",_STYLE:""Green,112"",Name:""Oak""},"}, File.ReadAllLines(sData & "/Jobs/B2/B2.JFL"))
        ' A file that is neither JFL nor CSV lands in inbox, and it still counts among the 3 jobs
        ' retrieved.
        Assert.Equal("n", Read(sData, "inbox/notes.txt"))
        Assert.Empty(Directory.GetFiles(sRoot & "/user1"))
        Assert.Contains("0 File(s) sent" & Environment.NewLine & "3 Job(s) retrieved", aSeen)
    End Sub

    <Fact>
    Sub LanvivanCsvMergesConsecutiveRowsOfOneFoid()
        StartServer()
        ' With COMPANY=LANVIVAN, the second F1 row is folded into the first as EXTRA1: its last
        ' three columns joined by spaces, then its T value in brackets. Its Name "x" is dropped.
        ' The later F1 row is not next to the first, so it stays separate.
        Put(sRoot, "user1/B2.CSV", String.Join(vbCrLf, "FOID,T,Name,C3,C4,C5", "F1,t1,Oak,a,b,c", "F1,t2,x,y,z,w", "F2,t3,Ash,d,e,f", "F1,t4,Elm,g,h,i", ""))
        Settings("SYNC=Cloud", "COMPANY=LANVIVAN")
        Sync()
        Dim sHead As String = "{{_CLASS:""PLOT"",_FOID:""{0}"",_GEOM:""POINT(0 0)"",_STYLE:""Green,112"",T:""{1}"",Name:""{2}"",C3:""{3}"",C4:""{4}"",C5:""{5}"""
        Assert.Equal({String.Format(sHead, "F1", "t1", "Oak", "a", "b", "c") & ",EXTRA1:""y z w (t2)""},",
                      String.Format(sHead, "F2", "t3", "Ash", "d", "e", "f") & "},",
                      String.Format(sHead, "F1", "t4", "Elm", "g", "h", "i") & "},"}, File.ReadAllLines(sData & "/Jobs/B2/B2.JFL"))
    End Sub

    <Fact>
    Sub FormsComeDownOnlyWhenTheServerAuditDiffers()
        StartServer()
        ' With no local Audit.txt, the first sync fetches the forms and the audit but leaves them
        ' on the server.
        Put(sRoot, "Forms/Audit.txt", "v2")
        Put(sRoot, "Forms/F1.xml", "form")
        Settings("SYNC=Cloud")
        Sync()
        Assert.Equal("form", Read(sData, "Forms/F1.xml"))
        Assert.Equal("v2", Read(sData, "Forms/Audit.txt"))
        Assert.Equal("form", Read(sRoot, "Forms/F1.xml"))

        ' The server audit still reads v2, so the changed form is not fetched.
        Put(sRoot, "Forms/F1.xml", "form2")
        Sync()
        Assert.Contains("All forms OK", aSeen)
        Assert.Equal("form", Read(sData, "Forms/F1.xml"))
    End Sub

    <Fact>
    Sub MapsFetchWhatDiffersInSizeAndSkipParentNames()
        StartServer()
        ' t.jpg is missing locally, so it is fetched (its local length of -1 never matches).
        ' same.txt is 3 bytes on both sides, so it is skipped even though the content differs. The
        ' "..." name is skipped by name.
        Put(sRoot, "OS DATA/North/a/t.jpg", "12345")
        Put(sRoot, "OS DATA/same.txt", "abc")
        Put(sRoot, "OS DATA/North/...", "zz")
        Put(sData, "Maps/same.txt", "xyz")
        ' These Temp files under Vector and K-Maps are expected to be removed by the map stage.
        Put(sData, "Temp/Vector/c.PMM", "")
        Put(sData, "Temp/K-Maps/c.JPG", "")
        Settings("SYNC=Cloud", "MapSync=On")
        Sync()
        Assert.Equal("12345", Read(sData, "Maps/North/a/t.jpg"))
        Assert.Equal("xyz", Read(sData, "Maps/same.txt"))
        Assert.Contains("Skipping ...", aSeen)
        Assert.False(File.Exists(sData & "/Maps/North/..."))
        Assert.Empty(Directory.GetFiles(sData & "/Temp", "c.*", SearchOption.AllDirectories))
        Assert.True(File.Exists(sRoot & "/OS DATA/North/a/t.jpg"))
    End Sub

    <Fact>
    Sub MapSyncFolderFetchesEveryFileAndEmptiesTheDrop()
        StartServer()
        Put(sRoot, "OS DATA/North/a/t.jpg", "12345")
        Put(sData, "Maps/a/t.jpg", "54321")
        ' MAPSYNCFOLDER=North fetches from OS DATA/North into Maps without the North level. The
        ' file is fetched even though both sides are 5 bytes, and it is deleted from the server.
        Settings("SYNC=Cloud", "MapSync=On", "MAPSYNCFOLDER=North")
        Sync()
        Assert.Equal("12345", Read(sData, "Maps/a/t.jpg"))
        Assert.False(File.Exists(sRoot & "/OS DATA/North/a/t.jpg"))
    End Sub

    <Fact>
    Sub MapSyncLinkTogglesAndTheNextStartReadsIt()
        Settings("SYNC=", "COMPANY=LANVIVAN")
        Dim f As velsaRia.frmSync = Start()
        Assert.True(f.Controls("lnkMapSync").Visible)
        ' The link shows only with COMPANY=LANVIVAN. Each click flips it, and the next Start reads
        ' back the stored state.
        Click(f, "lnkMapSync")
        Assert.Equal("MapSync: Active", f.Controls("lnkMapSync").Text)
        ' Lets the first sync end before the second window starts.
        WaitFor(Finished(f))
        f = Start()
        Assert.Equal("MapSync: Active", f.Controls("lnkMapSync").Text)
        Click(f, "lnkMapSync")
        Assert.Equal("MapSync: Off", f.Controls("lnkMapSync").Text)
    End Sub

    <Fact>
    Sub OkClosesTheWindowAndAbortEndsASync()
        Settings("SYNC=")
        Dim f As velsaRia.frmSync = Sync()
        Click(f, "lnkAbort")
        WaitFor(Function() f.IsDisposed, 5)
        Assert.True(f.IsDisposed)

        StartServer()
        Settings("SYNC=Cloud")
        f = Start()
        ' Waiting for "Sending updates" makes sure the upload stage, with its open server
        ' connection, is running when Abort is clicked.
        WaitFor(Function() aSeen.Contains("Sending updates"), 30)
        Assert.NotEqual(0, ServerConnections())
        Click(f, "lnkAbort")
        ' Abort must both close the window and drop the connection. "Sync Complete" must never
        ' appear.
        WaitFor(Function() f.IsDisposed AndAlso ServerConnections() = 0, 5)
        Assert.True(f.IsDisposed)
        Assert.Equal(0, ServerConnections())
        Assert.DoesNotContain("Sync Complete", aSeen)
    End Sub
End Class
