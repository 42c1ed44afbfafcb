' One test a job of StaticElletra, then its error paths. Run by run.sh, which sets MONO_IOMAP,
' MONO_EVENTLOG_TYPE and the stand-ins of stubs/.
Public Class StaticElletraTests

    ''' <summary>
    ''' Each call makes a new empty folder under the temp path, named by a GUID in "N" format (32
    ''' hex digits, no hyphens), so tests never share files; the folder is left in place afterwards.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(sPath)
        Return sPath
    End Function

    ''' <summary>
    ''' Returns the newest entry of the Application log. Callers write an entry just before calling;
    ''' on an empty log the index would be -1 and the lookup would fail.
    ''' </summary>
    Private Shared Function LastEvent() As Diagnostics.EventLogEntry
        Dim log As New Diagnostics.EventLog("Application")
        Return log.Entries(log.Entries.Count - 1)
    End Function

    <Fact>
    Public Sub XmlValuesEscapeAndComeBack()
        ' The raw text holds all five XML special characters, a CR LF pair and two non-ASCII
        ' characters, so every escaping rule is exercised at once.
        Dim sRaw As String = "a<b> & 'c' """ & vbCrLf & ChrW(233) & "x" & ChrW(233)
        Dim sXml As String = StaticElletra.CheckXML(sRaw)
        ' Control and non-ASCII characters are expected as four-digit decimal character
        ' references, while the five specials use named entities.
        Assert.Equal("a&lt;b&gt; &amp; &apos;c&apos; &quot;&#0013;&#0010;&#0233;x&#0233;", sXml)
        Assert.Equal(sRaw, StaticElletra.ConvertXMLValue(sXml))
        Assert.Equal("<Name>" & sXml & "</Name>" & vbCrLf, StaticElletra.DoNodeVal("Name", sXml))
        ' Malformed entity text is converted on a separate task so the test fails after five
        ' seconds instead of hanging if the call never returns; the text must come back unchanged.
        Dim converting As Threading.Tasks.Task(Of String) = Threading.Tasks.Task.Run(Function() StaticElletra.ConvertXMLValue("a&#b"))
        Assert.True(converting.Wait(5000))
        Assert.Equal("a&#b", converting.Result)
    End Sub

    <Fact>
    Public Sub KeysEncryptAndDecrypt()
        Dim sKey As String = "Pass~word<&>z"
        Dim sPlain As String = StaticElletra.Encrypt(sKey, "")
        Dim sCtl As String = StaticElletra.Encrypt(sKey, "2008 CTL")
        ' Only the empty-second-argument form is checked against the input; the other form is
        ' checked only by round trip.
        Assert.NotEqual(sKey, sPlain)
        Assert.Equal(sKey, StaticElletra.Decrypt(sPlain, ""))
        Assert.Equal(sKey, StaticElletra.Decrypt(sCtl, "2008 CTL"))
        ' Loading the DoNodeVal output as a document proves the encrypted key is valid inside an
        ' XML element, even though the plain key holds <, & and >.
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml(StaticElletra.DoNodeVal("Key", sCtl))
        Assert.Equal("", StaticElletra.Decrypt("", ""))
    End Sub

    <Fact>
    Public Sub CheckFolderMakesThePathsFolders()
        ' Slashes are turned into backslashes so the calls see Windows-style paths, which
        ' MONO_IOMAP maps back for the asserts.
        Dim sRoot As String = NewFolder().Replace("/", "\")
        StaticElletra.CheckFolder(sRoot & "\a\b\f.txt")
        Assert.True(IO.Directory.Exists(sRoot & "\a\b"))
        ' The last path segment is treated as a file name, so only its parent folders are created.
        Assert.False(IO.Directory.Exists(sRoot & "\a\b\f.txt"))
        ' With two paths joined by "|", the test expects the folder of the first path not to be
        ' created.
        StaticElletra.CheckFolder(sRoot & "\c\f.txt|" & sRoot & "\d\f.txt")
        Assert.False(IO.Directory.Exists(sRoot & "\c"))
        ' An empty path must return without throwing.
        StaticElletra.CheckFolder("")
    End Sub

    <Fact>
    Public Sub CreateEmptyFolderDeletesPatternAndSubfolders()
        Dim sRoot As String = NewFolder()
        IO.Directory.CreateDirectory(sRoot & "/sub")
        For Each sName As String In {"/a.txt", "/b.txt", "/keep.dat", "/sub/c.txt", "/sub/d.dat"}
            IO.File.WriteAllText(sRoot & sName, "x")
        Next
        ' The folder comes from the file path passed in. Of the five files only keep.dat survives:
        ' both *.txt files at the top go, and the subfolder goes with both its files whatever
        ' their pattern, giving the expected count of 4.
        Assert.Equal(4, StaticElletra.CreateEmptyFolder(sRoot & "\report.htm", "*.txt"))
        Assert.False(IO.Directory.Exists(sRoot & "/sub"))
        Assert.Equal({sRoot & "/keep.dat"}, IO.Directory.GetFiles(sRoot))
        ' A folder that does not exist yields 0 rather than an error.
        Assert.Equal(0, StaticElletra.CreateEmptyFolder(sRoot & "/missing/x.htm", ""))
    End Sub

    <Fact>
    Public Sub FixHTMLImagesPublishesReportAndPictures()
        Dim sHtml As String = NewFolder(), sOut As String = NewFolder()
        IO.Directory.CreateDirectory(sHtml & "/images")
        IO.File.WriteAllText(sHtml & "/images/chart.png", "png")
        IO.File.WriteAllText(sHtml & "/r.htm", "<img src=""images/chart.png"">")
        ' The report is copied next to the output file's path; the output file itself is not
        ' checked.
        StaticElletra.FixHTMLImages(sHtml, sOut & "\index.htm")
        ' The image reference is rewritten to a flat generated name, and the copied report gains a
        ' trailing CR LF.
        Assert.Equal("<img src=""CVS000000.png"">" & vbCrLf, IO.File.ReadAllText(sOut & "/r.htm"))
        Assert.Equal("png", IO.File.ReadAllText(sOut & "/CVS000000.png"))
    End Sub

    <Fact>
    Public Sub EventLogTakesEntriesAndErrors()
        StaticElletra.WriteEventLog("ElletraTests", "information entry")
        Assert.Equal("information entry", LastEvent().Message)
        StaticElletra.WriteEventError("ElletraTests", "error entry")
        Assert.Equal(Diagnostics.EventLogEntryType.Error, LastEvent().EntryType)
        Assert.Equal("ElletraTests", LastEvent().Source)
    End Sub

    ''' <summary>
    ''' An empty source cannot be written to the event log, so the failure text is expected in
    ''' EventError.log in the current folder. The file is deleted first so the assert reads only
    ''' this call's output.
    ''' </summary>
    <Fact>
    Public Sub EventLogRefusalGoesToEventErrorLog()
        IO.File.Delete("EventError.log")
        StaticElletra.WriteEventLog("", "lost entry")
        Assert.Contains("Source property was not set", IO.File.ReadAllText("EventError.log"))
    End Sub

    <Fact>
    Public Sub WriteLogMessageAddsDatedLine()
        Dim sFile As String = NewFolder() & "/run.log"
        Dim sLog As String = StaticElletra.WriteLogMessage(sFile, "start", "done", True)
        ' The returned log is the earlier text, CR LF, then a dd-MMM-yyyy HH:mm stamp, a space and
        ' the message.
        Assert.Matches("^start\r\n\d\d-\w\w\w-\d{4} \d\d:\d\d done$", sLog)
        Assert.Equal(sLog & vbCrLf, IO.File.ReadAllText(sFile))
        ' With the flag False nothing is written and the returned text still starts with the
        ' earlier text.
        Assert.Equal("x", StaticElletra.WriteLogMessage(sFile & ".no", "x", "y", False).Substring(0, 1))
        Assert.False(IO.File.Exists(sFile & ".no"))
    End Sub

    <Fact>
    Public Sub UserRegistryKeepsValues()
        StaticElletra.SetUserReg("Software\ElletraTests", "Colour", "blue")
        Assert.Equal("blue", StaticElletra.GetUserReg("Software\ElletraTests", "Colour"))
        StaticElletra.SaveAppKey("Reports", "reports.exe")
        Assert.Equal("reports.exe", StaticElletra.GetAppkey("Reports"))
        ' A missing key reads as an empty string, not an error.
        Assert.Equal("", StaticElletra.GetUserReg("Software\ElletraTests\NoSuchKey", "Colour"))
    End Sub

    <Fact>
    Public Sub FileNamesAndWildCards()
        Assert.Equal("f.txt", StaticElletra.GetFileName("C:\data\f.txt"))
        Assert.Equal("f.txt", StaticElletra.GetFileName("f.txt"))
        Dim sRoot As String = NewFolder()
        IO.File.WriteAllText(sRoot & "/a.txt", "")
        IO.File.WriteAllText(sRoot & "/b.csv", "")
        Dim sWin As String = sRoot.Replace("/", "\")
        ' Blanks around "|" are ignored. Each pattern's matches come back in pattern order with
        ' "/" separators, joined by "|" with no blanks.
        Assert.Equal(sRoot & "/a.txt|" & sRoot & "/b.csv", StaticElletra.FileWildCardNames(sWin & "\*.txt | " & sWin & "\*.csv"))
        ' One pattern with no match makes the whole result empty, even though the other pattern
        ' matches.
        Assert.Equal("", StaticElletra.FileWildCardNames(sWin & "\*.txt|" & sWin & "\*.xml"))
    End Sub

    <Fact>
    Public Sub FileContentsWriteAndRead()
        Dim sFile As String = NewFolder() & "/f.txt"
        StaticElletra.PutFileString(sFile, "one" & vbCrLf & "two")
        ' PutFileString ends the text with CR LF, so splitting the file into lines gives a
        ' trailing empty element.
        Assert.Equal("one" & vbCrLf & "two" & vbCrLf, StaticElletra.GetFileString(sFile))
        Assert.Equal({"one", "two", ""}, StaticElletra.GetFileArray(sFile))
        Assert.Equal("", StaticElletra.GetFileString(sFile & ".no"))
        ' A missing file gives an empty string from one call and a one-element array holding
        ' Nothing from the other.
        Assert.Equal({Nothing}, StaticElletra.GetFileArray(sFile & ".no"))
    End Sub

    <Fact>
    Public Sub FileWriteErrorGoesToEventLog()
        Dim sFile As String = NewFolder() & "/missing/f.txt"
        StaticElletra.PutFileString(sFile, "x")
        Assert.StartsWith("Error writing file=" & sFile, LastEvent().Message)
        ' Write failures are logged under a fixed source name, not one given by the caller.
        Assert.Equal("cViewSERVER", LastEvent().Source)
        ' the event log refuses as well, and EventError.log cannot be written: the call still returns
        Dim sLogType As String = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE")
        ' Pointing the local event log store below an ordinary file leaves no folder to create,
        ' and a directory named EventError.log cannot be opened as a file, so both failure paths
        ' are blocked. The test passes as long as no exception escapes.
        Dim sBlocked As String = NewFolder() & "/file"
        IO.File.WriteAllText(sBlocked, "")
        IO.File.Delete("EventError.log")
        IO.Directory.CreateDirectory("EventError.log")
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & sBlocked & "/log")
        Try
            StaticElletra.PutFileString(sFile, "x")
        Finally
            ' The saved log type is restored and the directory removed so later event log tests
            ' can write normally.
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", sLogType)
            IO.Directory.Delete("EventError.log")
        End Try
    End Sub

    <Fact>
    Public Sub MultiRunNames()
        ' Text outside the {..} groups becomes the names, joined by ", ".
        Assert.Equal("one, two", StaticElletra.GetMultiRunName("{a=1}one{b=2}two"))
        Assert.Equal("plain", StaticElletra.GetMultiRunName("""plain"""))
        Assert.Equal("?", StaticElletra.GetMultiRunName(""))
        ' Empty input and an unclosed brace both give "?".
        Assert.Equal("?", StaticElletra.GetMultiRunName("{a=1"))
    End Sub

    <Fact>
    Public Sub Int16ToStringGivesTwoCharacters()
        ' The expected text shows each byte of the value as one character, high byte first, in
        ' quotes and brackets.
        Assert.Equal(" ('AB') ", StaticElletra.Int16ToString(&H4142S))
    End Sub

    <Fact>
    Public Sub ServicesHereStartAndStop()
        Dim sRoot As String = NewFolder()
        Environment.SetEnvironmentVariable("ELLETRA_SERVICES", sRoot)
        ' The service controller reads services as files in the ELLETRA_SERVICES folder, each
        ' file's text being its status.
        IO.File.WriteAllText(sRoot & "/Spooler", "Stopped")
        ' The lower-case lookup finds the file named Spooler, so service names are matched
        ' regardless of case.
        Assert.Equal("Stopped", StaticElletra.ServiceStatus("spooler"))
        Assert.StartsWith("Starting spooler", StaticElletra.ServiceStart("spooler"))
        Assert.Equal("Running", StaticElletra.ServiceStatus("Spooler"))
        ' A second start finds the status Running rather than Stopped, so the controller throws,
        ' and the result text starts with "Error: ".
        Assert.StartsWith("Error: ", StaticElletra.ServiceStart("Spooler"))
        Assert.StartsWith("Stopping Spooler", StaticElletra.ServiceStop("Spooler"))
        Assert.Equal("Stopped", IO.File.ReadAllText(sRoot & "/Spooler"))
        ' An unknown name yields "Not Installed" from ServiceStatus and a different "not
        ' installed" message from ServiceStop.
        Assert.Equal("Not Installed", StaticElletra.ServiceStatus("nothing"))
        Assert.Equal("nothing not installed on this PC", StaticElletra.ServiceStop("nothing"))
    End Sub

    <Fact>
    Public Sub ServicesOnAnotherMachine()
        Dim sRoot As String = NewFolder()
        Environment.SetEnvironmentVariable("ELLETRA_SERVICES", sRoot)
        ' A machine's services sit in a subfolder named after the machine.
        IO.Directory.CreateDirectory(sRoot & "/fs1")
        IO.File.WriteAllText(sRoot & "/fs1/Backup", "Running")
        Assert.Equal("Running", StaticElletra.ServiceStatusRemote("backup", "fs1"))
        Assert.StartsWith("Stopping backup", StaticElletra.ServiceStopRemote("backup", "fs1"))
        Assert.Equal("Stopped", StaticElletra.ServiceStatusRemote("Backup", "fs1"))
        Assert.StartsWith("Starting Backup", StaticElletra.ServiceStartRemote("Backup", "fs1"))
        Assert.Equal("Running", IO.File.ReadAllText(sRoot & "/fs1/Backup"))
        ' For "." the root folder is searched; it holds only the fs1 subfolder and no files, so
        ' Backup is not found.
        Assert.Equal("Not Installed", StaticElletra.ServiceStatusRemote("Backup", "."))
        Assert.Equal("x not installed on this PC", StaticElletra.ServiceStartRemote("x", "fs1"))
    End Sub

    <Fact>
    Public Sub NetworkDriveNames()
        ' MPR_Z maps drive Z; MPR_Y is cleared so drive Y has no mapping.
        Environment.SetEnvironmentVariable("MPR_Z", "\\fs\data")
        Environment.SetEnvironmentVariable("MPR_Y", Nothing)
        ' "Z:" is replaced by the mapped root: \\fs\data plus \data\f.txt gives
        ' \\fs\data\data\f.txt.
        Assert.Equal("\\fs\data\data\f.txt", StaticElletra.GetUNCName("Z:\data\f.txt"))
        Assert.Equal("Y:\data\f.txt", StaticElletra.GetUNCName("Y:\data\f.txt"))
        ' A path without a drive letter comes back unchanged.
        Assert.Equal("data\f.txt", StaticElletra.GetUNCName("data\f.txt"))
    End Sub

    <Fact>
    Public Sub SearchStringFindsAnyPart()
        ' The search text is split at ";" and a match of any one part is enough.
        Assert.True(StaticElletra.SearchString("hello world", "xyz;wor"))
        Assert.False(StaticElletra.SearchString("hello world", "xyz;abc"))
        Assert.False(StaticElletra.SearchString("", "abc"))
        Assert.False(StaticElletra.SearchString("abc", ""))
    End Sub

    <Fact>
    Public Sub XmlChildLookup()
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml("<Run><Name>daily</Name><Opt><Mode>full</Mode></Opt></Run>")
        Assert.Equal("daily", StaticElletra.SearchForTag(doc.DocumentElement, "Name"))
        ' Only direct children are searched, so Mode, which is nested inside Opt, gives an empty
        ' string here and Nothing below.
        Assert.Equal("", StaticElletra.SearchForTag(doc.DocumentElement, "Mode"))
        Assert.Equal("full", StaticElletra.SearchForNode(doc.DocumentElement, "Opt").InnerText)
        Assert.Null(StaticElletra.SearchForNode(doc.DocumentElement, "Mode"))
    End Sub

    <Fact>
    Public Sub TimeIntervals()
        Assert.Equal("00:00:00", StaticElletra.DisplayTimeInterval(0))
        Assert.Equal("00:00:45", StaticElletra.DisplayTimeInterval(45))
        Assert.Equal("00:02:05", StaticElletra.DisplayTimeInterval(125))
        ' 3725 seconds is 3600 + 120 + 5, so one hour, two minutes and five seconds.
        Assert.Equal("01:02:05", StaticElletra.DisplayTimeInterval(3725))
    End Sub

    <Fact>
    Public Sub DayNumbers()
        Assert.Equal(1, StaticElletra.DayNumber("Sunday"))
        ' A name that is not a weekday gives 0.
        Assert.Equal(0, StaticElletra.DayNumber("Someday"))
    End Sub

    <Fact>
    Public Sub CheckDigitsWeighCharacters()
        ' The expected values pin the current weighting; the separator character counts as well.
        Assert.Equal(10, StaticElletra.CalcCheckDigits("1234", 0))
        Assert.Equal(2, StaticElletra.CalcCheckDigits("123", 2))
        Assert.Equal(10, StaticElletra.CalcCheckDigits("a-", 0))
    End Sub

    <Fact>
    Public Sub DatesFormat()
        Assert.Equal("05-Mar-2024", StaticElletra.DateFormat(New DateTime(2024, 3, 5)))
        ' Seconds are dropped and the hour uses two-digit 24-hour form.
        Assert.Equal("31-Dec-2024 07:09", StaticElletra.DateTimeFormat(New DateTime(2024, 12, 31, 7, 9, 30)))
    End Sub

    <Fact>
    Public Sub RangesReadAndSet()
        Assert.Equal("3", StaticElletra.GetStartRange("3~6"))
        Assert.Equal("6", StaticElletra.GetEndRange("3~6"))
        ' Range text is start~end; a missing side reads as empty, and text without "~" has no end.
        Assert.Equal("", StaticElletra.GetStartRange("~6"))
        Assert.Equal("", StaticElletra.GetEndRange("36"))
        Assert.Equal("1~6", StaticElletra.SetStartRange("3~6", "1"))
        Assert.Equal("3~9", StaticElletra.SetEndRange("3~6", "9"))
        ' Setting a side on text without "~" builds the range around an empty other side.
        Assert.Equal("1~", StaticElletra.SetStartRange("", "1"))
        Assert.Equal("~9", StaticElletra.SetEndRange("36", "9"))
    End Sub

    <Fact>
    Public Sub ParameterNames()
        ' The name sits between "{?" and "}", and the range follows the blank.
        Assert.Equal("Region", StaticElletra.GetParmName("{?Region} A~F"))
        Assert.Equal("A~F", StaticElletra.GetParmRange("{?Region} A~F"))
        Assert.Equal("Region", StaticElletra.GetParmName("Region"))
        Assert.Equal("", StaticElletra.GetParmRange("Region"))
    End Sub

    <Fact>
    Public Sub ElletraDates()
        Assert.True(StaticElletra.IsElletraDate("2017.03.05"))
        Assert.True(StaticElletra.IsElletraDate("2017-03-05"))
        ' Both "." and "-" are accepted as separators, but the text must hold year, month and day.
        Assert.False(StaticElletra.IsElletraDate("2017.30"))
        Assert.False(StaticElletra.IsElletraDate("soon"))
    End Sub

    <Fact>
    Public Sub ConfigTagsSaveReplaceAndRead()
        Dim sFile As String = NewFolder() & "/app.cfg"
        ' A config file that does not exist yet reads as empty for any tag.
        Assert.Equal("", StaticElletra.GetConfigFile(sFile, "Server"))
        StaticElletra.SaveConfigTag(sFile, "Server", "alpha")
        StaticElletra.SaveConfigTag(sFile, "Port", "80")
        ' Saving a tag again replaces its value instead of adding a second line, and other tags
        ' are kept.
        StaticElletra.SaveConfigTag(sFile, "Server", "beta")
        Assert.Equal("beta", StaticElletra.GetConfigFile(sFile, "Server"))
        Assert.Equal("80", StaticElletra.GetConfigFile(sFile, "Port"))
        Assert.Equal("", StaticElletra.GetConfigFile(sFile, "User"))
        ' The value is everything after the first "=", so later "=" signs stay in it.
        Assert.Equal("a=b", StaticElletra.GetConfigTagValue("Url=a=b"))
        Assert.Equal("", StaticElletra.GetConfigTag("no tag"))
    End Sub

    <Fact>
    Public Sub WebFilesTravelOverHttp()
        ' Listening on port 0 makes the system choose a free port; the probe is stopped at once so
        ' the HTTP listener can take it.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim sUrl As String = "http://127.0.0.1:" & CType(probe.LocalEndpoint, Net.IPEndPoint).Port & "/"
        probe.Stop()
        Dim server As New Net.HttpListener()
        server.Prefixes.Add(sUrl)
        server.Start()
        Dim sPosted As String = Nothing
        Dim serving As Threading.Tasks.Task = Threading.Tasks.Task.Run(
            Sub()
                ' The server answers exactly three requests (the good GET, the 404 GET and the
                ' POST), so the task ends only after all three have been made.
                For i As Integer = 1 To 3
                    Dim ctx As Net.HttpListenerContext = server.GetContext()
                    If ctx.Request.HttpMethod = "POST" Then
                        sPosted = New IO.StreamReader(ctx.Request.InputStream).ReadToEnd()
                    ElseIf ctx.Request.Url.AbsolutePath = "/report.txt" Then
                        Dim b() As Byte = Text.Encoding.ASCII.GetBytes("served text")
                        ctx.Response.OutputStream.Write(b, 0, b.Length)
                    Else
                        ' The 404 makes GetWebFile return its error text, and it must not leave a
                        ' file behind.
                        ctx.Response.StatusCode = 404
                    End If
                    ctx.Response.Close()
                Next
            End Sub)
        Try
            Dim sFile As String = NewFolder() & "/report.txt"
            Assert.Equal("", StaticElletra.GetWebFile(sUrl & "report.txt", sFile))
            Assert.Equal("served text", IO.File.ReadAllText(sFile))
            Assert.StartsWith("Error during GetWebFile: ", StaticElletra.GetWebFile(sUrl & "none.txt", sFile & ".no"))
            Assert.False(IO.File.Exists(sFile & ".no"))
            IO.File.WriteAllText(sFile, "upload")
            Assert.Equal("", StaticElletra.SendWebFile(sUrl & "in", sFile))
            ' Waiting for the serving task makes its write to sPosted visible before the assert
            ' reads it.
            Assert.True(serving.Wait(10000))
            ' Rewriting the file checks it can be changed once the upload has returned.
            IO.File.WriteAllText(sFile, "closed")
            Assert.Equal("upload", sPosted)
            Assert.StartsWith("Error during SendWebFile: ", StaticElletra.SendWebFile(sUrl & "in", sFile & ".no"))
        Finally
            ' Closing the listener in Finally frees the port even when an assert fails.
            server.Close()
        End Try
    End Sub

End Class
