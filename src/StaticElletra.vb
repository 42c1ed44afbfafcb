Imports System.Xml
Imports System.IO
Imports Microsoft.Win32

Public Class StaticElletra
    Private Const SQL_SUCCESS As Long = 0
    Private Const SQL_FETCH_NEXT As Long = 1

    Private Declare Function SQLAllocEnv Lib "ODBC32.DLL" (ByVal env As Long) As Integer
    Private Declare Function SQLDataSources Lib "ODBC32.DLL" (ByVal henv As Long, ByVal fDirection As Integer, ByVal szDSN As String, ByVal cbDSNMax As Integer, ByVal pcbDSN As Integer, ByVal szDescription As String, ByVal cbDescriptionMax As Integer, ByVal pcbDescription As Integer) As Integer
    ''' <summary>
    ''' Uses the ANSI entry point; on return the remote name of the local device is written into the
    ''' supplied buffer, and cbRemoteName carries the buffer size in characters.
    ''' </summary>
    Public Declare Function WNetGetConnection Lib "mpr.dll" Alias "WNetGetConnectionA" (ByVal lpszLocalName As String, ByVal lpszRemoteName As String, ByRef cbRemoteName As Integer) As Integer


    ''' <summary>
    ''' Set once when the class's shared fields are initialised, so it keeps the year from first use
    ''' for the life of the process rather than following the clock.
    ''' </summary>
    Public Shared AppYear As String = Now.Year.ToString

    ''' <summary>
    ''' NodeVal is inserted unchanged, so text containing markup characters must be passed through
    ''' CheckXML first if the result is to stay well-formed; each element ends with CRLF so
    ''' consecutive calls build one element per line.
    ''' </summary>
    Public Shared Function DoNodeVal(ByVal NodeName As String, ByVal NodeVal As String) As String

        Return "<" & NodeName & ">" & NodeVal & "</" & NodeName & ">" & vbCrLf
    End Function

    ''' <summary>
    ''' Output is one marker character followed by two characters per input character: the input
    ''' shifted up by a random offset, then a random filler. For "AB" with offset 3 the result is
    ''' "C", "D", filler, "E", filler, so its length is always 1 + 2 × Len(sKey).
    ''' </summary>
    Public Shared Function Encrypt(ByVal sKey As String, ByVal EncryptionMethod As String) As String
        Dim i As Integer
        Dim pValue As Integer
        Dim sNewKey As String = ""

        Randomize()
        ' CInt rounds, so the offset is 0 to 12 and the marker Chr(64 + offset) is in the range 64
        ' to 76; Decrypt recovers the offset from this first character.
        pValue = CInt(Rnd() * 12) : sNewKey = Chr(64 + pValue)
        For i = 1 To Len(sKey)
            ' Filler characters fall in 32 to 96, which includes quote, ampersand and angle
            ' brackets; that is why the "2008 CTL" form must be escaped before it goes into XML.
            sNewKey = sNewKey & Chr(Asc(Mid(sKey, i, 1)) + pValue) & Chr(32 + CInt(Rnd() * 64))
        Next i
        ' Only the exact method string "2008 CTL" adds XML escaping; Decrypt must be called with
        ' the same method string so that ConvertXMLValue undoes it.
        If EncryptionMethod = "2008 CTL" Then
            Return CheckXML(sNewKey)
        Else
            Return sNewKey
        End If
    End Function

    ''' <summary>
    ''' Reverses Encrypt. The marker character gives the offset, every even position (2, 4, …) holds
    ''' a shifted character, and the odd positions are skipped as filler; an empty source returns ""
    ''' before Left is called on it.
    ''' </summary>
    Public Shared Function Decrypt(ByVal Source As String, ByVal EncryptionMethod As String) As String
        Dim i, pValue As Integer
        Dim sNewKey, sConvXML As String

        If Source = "" Then Return ""

        If EncryptionMethod = "2008 CTL" Then
            sConvXML = ConvertXMLValue(Source)
        Else
            sConvXML = Source
        End If

        ' Tracing the "AB" example: Asc("C") − 64 gives 3, then positions 2 and 4 hold "D" and
        ' "E", which shift back to "A" and "B".
        pValue = Asc(Left(sConvXML, 1)) - 64
        i = 2

        sNewKey = ""
        ' Stopping below Len excludes the final filler character, which sits at position 1 + 2n
        ' for an n-character key.
        Do While i < Len(sConvXML)
            sNewKey = sNewKey & Chr(Asc(Mid(sConvXML, i, 1)) - pValue)
            i = i + 2
        Loop

        Return sNewKey
    End Function

    ''' <summary>
    ''' Produces text safe for XML content or attributes; ConvertXMLValue is its inverse and is used
    ''' by Decrypt for the "2008 CTL" form.
    ''' </summary>
    Public Shared Function CheckXML(ByVal sVal As String) As String
        Dim i, iAsc, iLen As Integer

        Dim newStr As String = sVal
        ' Ampersands are escaped first; otherwise the ampersands of the entities added on the
        ' following lines would themselves be escaped again.
        If newStr.IndexOf("&") >= 0 Then newStr = newStr.Replace("&", "&amp;")
        ' CRLF pairs become two numeric references so line breaks survive in attribute values;
        ' ConvertXMLValue maps this exact pair back to CRLF.
        If newStr.IndexOf(vbCrLf) >= 0 Then newStr = newStr.Replace(vbCrLf, "&#0013;&#0010;")
        If newStr.IndexOf(">") >= 0 Then newStr = newStr.Replace(">", "&gt;")
        If newStr.IndexOf("<") >= 0 Then newStr = newStr.Replace("<", "&lt;")
        If newStr.IndexOf("'") >= 0 Then newStr = newStr.Replace("'", "&apos;")
        If newStr.IndexOf(Chr(34)) >= 0 Then newStr = newStr.Replace(Chr(34), "&quot;")

        iLen = Len(newStr)
        i = 1
        ' Any character with code above 126 is replaced in place by a four-digit numeric reference
        ' such as "&#0200;". iLen is recomputed after each replacement, and the inserted
        ' characters are all below 127, so the scan moves over them without changing them again.
        Do While i <= iLen
            iAsc = Asc(Mid(newStr, i, 1))
            If iAsc > 126 Then
                newStr = Left(newStr, i - 1) & "&#" & Format(iAsc, "0000") & ";" & Mid(newStr, i + 1)
                iLen = Len(newStr)
            End If
            i = i + 1
        Loop

        Return newStr
    End Function

    ''' <summary>
    ''' Creates every missing folder on the path except the final segment, which is never created,
    ''' so a full file path yields just its folders. Names containing "|" are left alone, and
    ''' creation errors are ignored, so callers cannot tell whether the folders exist afterwards.
    ''' </summary>
    Public Shared Sub CheckFolder(ByVal sName As String)
        Dim iPos, iPos1 As Integer
        If sName = "" Then Exit Sub
        If sName.IndexOf("|") >= 0 Then Exit Sub ' do nothing

        Dim sCURRENT, sPARTS() As String

        ' For "\\srv\share\a\b\f.txt": iPos is 5, iPos1 is 11, splitting from index 10 gives "e",
        ' "a", "b", "f.txt", and the prefix up to index 10 plus "e" rebuilds "\\srv\share". The
        ' loop then creates "\\srv\share\a" and "\\srv\share\a\b", so the server and share are
        ' never passed to CreateDirectory.
        If sName.Substring(0, 2) = "\\" Then
            ' deal with UNC...
            iPos = sName.IndexOf("\", 3)
            iPos1 = sName.IndexOf("\", iPos + 1)
            sPARTS = Split(sName.Substring(iPos1 - 1), "\")
            sCURRENT = sName.Substring(0, iPos1 - 1) & sPARTS(0)
        Else
            ' A local path such as "C:\a\b\f.txt" splits into "C:", "a", "b", "f.txt", with the
            ' drive as the starting root.
            sPARTS = Split(sName, "\")
            sCURRENT = sPARTS(0)
        End If


        Dim i As Integer
        ' Starting at 1 skips the root already held in sCURRENT, and ending at UBound − 1 leaves
        ' out the last segment.
        For i = 1 To UBound(sPARTS) - 1
            sCURRENT = sCURRENT & "\" & sPARTS(i)
            If Not Directory.Exists(sCURRENT) Then
                Try
                    Directory.CreateDirectory(sCURRENT)
                Catch ex As Exception
                    ' fail silently...
                End Try
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Undoes CheckXML. The order matters: line breaks first, then numeric references, then the
    ''' named entities, with "&amp;amp;" last, so that escaped text such as "&amp;amp;lt;" becomes
    ''' "&amp;lt;" and not "&lt;".
    ''' </summary>
    Public Shared Function ConvertXMLValue(ByVal sSource As String) As String
        ' this will convert back to original value
        ' will be needed once data is read...
        Dim i, iPoint As Integer
        Dim sNewStr As String = sSource

        ' A second line-break marker is accepted besides the numeric pair that CheckXML writes.
        If sNewStr.IndexOf("[[--CRLF--]]") >= 0 Then _
                sNewStr = sNewStr.Replace("[[--CRLF--]]", vbCrLf)

        If sNewStr.IndexOf("&#0013;&#0010;") >= 0 Then _
            sNewStr = sNewStr.Replace("&#0013;&#0010;", vbCrLf) ' put back the new line

        ' Each "&#digits;" is replaced by Chr of its decimal value, for example "A&#0200;" becomes
        ' "A" followed by Chr(200). The search restarts from the beginning after each replacement,
        ' and the loop ends when no "&#" remains or no ";" follows one.
        iPoint = sNewStr.IndexOf("&#")
        Do While iPoint >= 0
            i = sNewStr.IndexOf(";", iPoint)
            If i > 0 Then
                sNewStr = sNewStr.Substring(0, iPoint) & Chr(CInt(sNewStr.Substring(iPoint + 2, i - iPoint - 2))) & sNewStr.Substring(i + 1)
            Else
                Exit Do
            End If
            iPoint = sNewStr.IndexOf("&#")
        Loop
        If sNewStr.IndexOf("&gt;") >= 0 Then sNewStr = sNewStr.Replace("&gt;", ">")
        If sNewStr.IndexOf("&lt;") >= 0 Then sNewStr = sNewStr.Replace("&lt;", "<")
        If sNewStr.IndexOf("&apos;") >= 0 Then sNewStr = sNewStr.Replace("&apos;", "'")
        If sNewStr.IndexOf("&quot;") >= 0 Then sNewStr = sNewStr.Replace("&quot;", Chr(34))
        If sNewStr.IndexOf("&amp;") >= 0 Then sNewStr = sNewStr.Replace("&amp;", "&")
        Return sNewStr

    End Function

    ''' <summary>
    ''' Deletes files matching sPattern in the folder that contains sFile, and empties and removes
    ''' every subfolder of it. Returns the number of files deleted, counting those in subfolders; it
    ''' returns 0 when the folder does not exist. An empty pattern means "*.*".
    ''' </summary>
    Public Shared Function CreateEmptyFolder(ByVal sFile As String, ByVal sPattern As String) As Integer
        ' main feature is to DELETE files in a directory with a specific extension (html, jpg)
        ' why? there could be hundreds and it is slow to do in explorer 

        Dim sPath, cDIR(), sFILES() As String

        sPath = System.IO.Path.GetDirectoryName(sFile)
        CreateEmptyFolder = 0
        If sPattern = "" Then sPattern = "*.*"

        If Directory.Exists(sPath) Then
            cDIR = Directory.GetDirectories(sPath)
            If Not cDIR Is Nothing Then
                For Each sVal As String In cDIR
                    ' The dummy file name "a.txt" makes GetDirectoryName return the subfolder
                    ' itself for the recursive call. The subfolder is then removed, which requires
                    ' it to be empty, so the recursion must clear all its contents first. Inside
                    ' subfolders the "*.*" pattern is always used, whatever the caller passed.
                    CreateEmptyFolder = CreateEmptyFolder + CreateEmptyFolder(sVal & "\a.txt", "*.*") ' does delete of all files in subfolder
                    Directory.Delete(sVal)
                Next sVal
            End If

            sFILES = Directory.GetFiles(sPath, sPattern)
            If Not sFILES Is Nothing Then
                For Each sVal As String In sFILES
                    File.Delete(sVal)
                    CreateEmptyFolder = CreateEmptyFolder + 1
                Next sVal
            End If
        End If

    End Function
    ''' <summary>
    ''' Rewrites every .htm file in sHTMLPath so that references of the form "images/name.png"
    ''' become flat names CVS000000.png, CVS000001.png, …, writes the rewritten pages into the
    ''' folder of sFile, and copies the PNGs there under the same flat names.
    ''' </summary>
    Public Shared Sub FixHTMLImages(ByVal sHTMLPath As String, ByVal sFile As String)
        ' quick way to fix the code in the reports to be sensible on web...

        Dim sPath As String
        Dim sFILES() As String

        Dim sPICFILES() As String
        Dim sPicFile, sHTMLFile, sContents, sSRC, sDEST, sOldPic, sNewPic As String
        Dim i As Integer


        sPath = System.IO.Path.GetDirectoryName(sFile)
        sFILES = Directory.GetFiles(sHTMLPath, "*.htm")
        ' The images folder must exist, or GetFiles throws before any page is processed.
        sPICFILES = Directory.GetFiles(sHTMLPath & "\images", "*.png")

        For Each sHTMLFile In sFILES
            sContents = GetFileString(sHTMLFile)
            i = 0
            ' The counter is reset for each page and advances in the order of sPICFILES, so the
            ' n-th PNG gets the same number in every page and in the copy loop below; both loops
            ' rely on that same array order.
            For Each sPicFile In sPICFILES
                sOldPic = "images/" & Path.GetFileName(sPicFile)
                sNewPic = "CVS" & i.ToString("000000") & ".png"
                sContents = sContents.Replace(sOldPic, sNewPic)
                i = i + 1
            Next sPicFile

            ' Pages keep their original file names but are written to the folder of sFile, not
            ' back into sHTMLPath.
            PutFileString(sPath & "\" & Path.GetFileName(sHTMLFile), sContents)
        Next sHTMLFile

        i = 0
        ' File.Copy is called without overwrite, so a CVS png that already exists at the
        ' destination raises an exception and stops the remaining copies.
        For Each sPicFile In sPICFILES
            sSRC = sHTMLPath & "\images\" & Path.GetFileName(sPicFile)
            sDEST = sPath & "\CVS" & i.ToString("000000") & ".png"
            File.Copy(sSRC, sDEST)
            i = i + 1
        Next sPicFile


    End Sub

    ''' <summary>
    ''' Writes an information entry to the Application log under source sApp. If that fails, the
    ''' error goes to EventError.log in the current directory and is not rethrown.
    ''' </summary>
    Public Shared Sub WriteEventLog(ByVal sApp As String, ByVal sMessage As String)
        Dim Log As New System.Diagnostics.EventLog("Application")
        Log.Source = sApp
        Try
            Log.WriteEntry(sMessage)
        Catch ex As Exception
            ' PutFileString in turn skips reporting failures for this file name, which stops the
            ' two methods from calling each other without end.
            PutFileString("EventError.log", "Error writing to Windows Event log. " & ex.Message & vbCrLf & ex.StackTrace)
        End Try

    End Sub
    ''' <summary>
    ''' Same as WriteEventLog, but the entry is written with Error type; PutFileString uses it to
    ''' report its own write failures.
    ''' </summary>
    Public Shared Sub WriteEventError(ByVal sApp As String, ByVal sMessage As String)
        Dim Log As New System.Diagnostics.EventLog("Application")
        Log.Source = sApp
        Try
            Log.WriteEntry(sMessage, System.Diagnostics.EventLogEntryType.Error)
        Catch ex As Exception
            PutFileString("EventError.log", "Error writing to Windows Event log. " & ex.Message & vbCrLf & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Appends a line made of a timestamp from DateTimeFormat and sNew to sBody, and returns the
    ''' whole text. When bWrite is set, the complete accumulated text overwrites sFile, so callers
    ''' keep passing the returned value back in as sBody to grow the log.
    ''' </summary>
    Public Shared Function WriteLogMessage(ByVal sFile As String, ByVal sBody As String, ByVal sNew As String, ByVal bWrite As Boolean) As String


        WriteLogMessage = sBody & vbCrLf & DateTimeFormat(Now) & " " & sNew
        If bWrite Then PutFileString(sFile, WriteLogMessage)

    End Function


    ''' <summary>
    ''' Reads a value from under HKEY_CURRENT_USER as a string. A missing key leaves appkey Nothing
    ''' and a missing value returns Nothing; both make the ToString call throw, which is caught, so
    ''' either case yields "".
    ''' </summary>
    Public Shared Function GetUserReg(ByVal sKey As String, ByVal sName As String) As String
        Dim appkey As RegistryKey
        Dim sVal As String

        appkey = Registry.CurrentUser.OpenSubKey(sKey, False)
        Try
            sVal = appkey.GetValue(sName).ToString
        Catch ex As Exception
            sVal = ""
        End Try
        If Not appkey Is Nothing Then appkey.Close()

        Return sVal
    End Function
    ''' <summary>
    ''' Opens the key for writing and creates it when absent, so the value is always written, stored
    ''' as a string; the key is closed after the write.
    ''' </summary>
    Public Shared Sub SetUserReg(ByVal sKey As String, ByVal sName As String, ByVal sVal As String)
        Dim appkey As RegistryKey

        appkey = Registry.CurrentUser.OpenSubKey(sKey, True) ' try to open under elletra tech registry...
        If appkey Is Nothing Then ' we need to create it 
            appkey = Registry.CurrentUser.CreateSubKey(sKey)
        End If

        appkey.SetValue(sName, sVal)
        appkey.Close()

    End Sub

    ''' <summary>
    ''' Stores sAppEXE as a value named sApp under one fixed subkey of HKEY_CURRENT_USER; GetAppkey
    ''' below reads it back and returns "" when it is absent.
    ''' </summary>
    Public Shared Sub SaveAppKey(ByVal sApp As String, ByVal sAppEXE As String)
        SetUserReg("Software\Elletra Technologies\Applications", sApp, sAppEXE)
    End Sub

    Public Shared Function GetAppkey(ByVal sApp As String) As String
        Return GetUserReg("Software\Elletra Technologies\Applications", sApp)
    End Function

    ''' <summary>
    ''' Returns the text after the last backslash, or the whole string when there is none; forward
    ''' slashes are not treated as separators.
    ''' </summary>
    Public Shared Function GetFileName(ByVal sF As String) As String

        Dim iPos As Integer

        iPos = InStrRev(sF, "\")

        If iPos = 0 Then
            GetFileName = sF
        Else
            GetFileName = Mid(sF, iPos + 1)
        End If

    End Function

    ''' <summary>
    ''' Takes a "|"-separated list of path patterns and expands each one with Directory.GetFiles,
    ''' joining all matches with "|". For example, "C:\a\*.txt|C:\b\x.log" could give
    ''' "C:\a\1.txt|C:\a\2.txt|C:\b\x.log". Blank entries are skipped.
    ''' </summary>
    Public Shared Function FileWildCardNames(ByVal sFind As String) As String
        Dim sFILES() As String
        Dim sNAME, sPATH, sDIR() As String
        Dim sTemp As String
        FileWildCardNames = ""

        sDIR = Split(sFind, "|")
        For Each sTemp In sDIR
            sTemp = sTemp.Trim

            If sTemp <> "" Then

                sPATH = Path.GetDirectoryName(sTemp)
                sNAME = GetFileName(sTemp)
                sFILES = Directory.GetFiles(sPATH, sNAME) ' we expect files, but it could be a folder
                ' If any single pattern matches nothing, the whole result is reset to "" even when
                ' earlier patterns matched, so callers can treat "" as "some requested file is
                ' missing".
                If sFILES.Length = 0 Then
                    FileWildCardNames = ""
                    Exit Function
                Else
                    If FileWildCardNames = "" Then
                        FileWildCardNames = Join(sFILES, "|") ' if more than 1 file, split them by |
                    Else
                        FileWildCardNames = FileWildCardNames & "|" & Join(sFILES, "|")
                    End If
                End If
            End If
        Next sTemp

    End Function

    ''' <summary>
    ''' Returns "" for a missing file, so callers cannot tell a missing file from an empty one.
    ''' </summary>
    Public Shared Function GetFileString(ByVal sFile As String) As String
        Dim sr As StreamReader

        If Not File.Exists(sFile) Then Return "" ' file does not exst, return empty string

        sr = File.OpenText(sFile)
        GetFileString = sr.ReadToEnd()
        sr.Close()

    End Function
    ''' <summary>
    ''' Overwrites the file. WriteLine adds a trailing CRLF, which is why reading the file back with
    ''' GetFileArray yields a final empty element. Failures are not rethrown but reported to the
    ''' event log.
    ''' </summary>
    Public Shared Sub PutFileString(ByVal sFile As String, ByVal Contents As String)
        Dim sw As StreamWriter
        Try
            sw = New StreamWriter(sFile) With {.NewLine = vbCrLf}
            sw.WriteLine(Contents)
            sw.Close()
        Catch ex As Exception
            ' The EventError.log check prevents endless recursion with WriteEventLog and
            ' WriteEventError, which fall back to this method for that file name.
            If sFile <> "EventError.log" Then WriteEventError("cViewSERVER", "Error writing file=" & sFile & " Error=" & ex.Message)
        End Try

    End Sub

    Public Shared Function GetFileArray(ByVal sFile As String) As String()
        Dim sr As StreamReader
        Dim sCont As String


        If Not File.Exists(sFile) Then
            ' For a missing file this returns a one-element array whose element is Nothing, not an
            ' empty array.
            Dim emptyarray(0) As String
            Return emptyarray ' file does not exst, return empty string
        End If

        sr = File.OpenText(sFile)
        sCont = sr.ReadToEnd()
        sr.Close()
        ' Splitting on CRLF, a file written by PutFileString ends with an empty element;
        ' SaveConfigTag strips it before rewriting.
        GetFileArray = Split(sCont, vbCrLf)


    End Function

    ''' <summary>
    ''' A value that does not start with "{" is returned without its surrounding quotes, or as "?"
    ''' if that leaves nothing. Otherwise the text after each "}" up to the next "{" is collected
    ''' and joined with ", ": "{a}x{b}y" gives "x, y". When no "}" is present, the result is "?".
    ''' </summary>
    Public Shared Function GetMultiRunName(ByVal sVal As String) As String
        Dim i, iEnd As Integer

        If sVal.StartsWith("{") = False Then
            ' but remove any double quotes...
            Dim sName As String = StripQuotes(sVal)
            If sName = "" Then sName = "?"
            Return sName
        End If
        ' we have the parse the multi-run set
        ' use the elletra standard that we only look for the end of the entry (ie, beyond the want parameters)
        Dim sTemp As String = ""


        Dim sCrit As String = sVal
        iEnd = sCrit.IndexOf("}")
        Do While iEnd >= 0
            ' Searching from index 2 skips the "{" at the start of the current remainder, so the
            ' next "{" found begins the following entry; when none is found, everything after the
            ' "}" is the last piece.
            i = sCrit.IndexOf("{", 2)
            If i < 0 Then
                sTemp = sTemp & ", " & sCrit.Substring(iEnd + 1)
                iEnd = -1
            Else
                sTemp = sTemp & ", " & sCrit.Substring(iEnd + 1, i - iEnd - 1)
                sCrit = sCrit.Substring(i)
                iEnd = sCrit.IndexOf("}")
            End If
        Loop
        If sTemp = "" Then
            sTemp = "?"
        Else
            ' Removes the leading ", " that the loop puts before the first piece.
            sTemp = sTemp.Substring(2)
        End If
        Return sTemp
    End Function
    ''' <summary>
    ''' Removes at most one quote from each end, so the value "a" written with surrounding double
    ''' quotes becomes a but inner quotes remain.
    ''' </summary>
    Public Shared Function StripQuotes(ByVal sVal As String) As String
        Dim sNewStr As String = sVal
        If sNewStr.StartsWith(Chr(34)) Then sNewStr = sNewStr.Substring(1)
        If sNewStr.EndsWith(Chr(34)) Then sNewStr = sNewStr.Substring(0, sNewStr.Length - 1)
        Return sNewStr
    End Function
    ''' <summary>
    ''' Shows the two bytes of the value as characters, high byte first: 16706 is 65 × 256 + 66,
    ''' which gives " ('AB') ". Negative values give a negative remainder, and Chr rejects it, so
    ''' they produce " ('??') ".
    ''' </summary>
    Public Shared Function Int16ToString(ByVal vInt As Int16) As String
        Dim sLowChar, sHighChar As String

        Try
            sLowChar = Chr(vInt Mod 256)
            sHighChar = Chr(vInt \ 256)
            Return " ('" & sHighChar & sLowChar & "') "
        Catch ex As Exception
            Return " ('??') "
        End Try
    End Function
    ''' <summary>
    ''' Compares service names in lower case, so the match ignores case; returns the Status enum
    ''' name (for example "Running") of the first match on the named machine, or "Not Installed".
    ''' </summary>
    Public Shared Function ServiceStatusRemote(ByVal sService As String, ByVal Machine As String) As String
        ' we must make sure that the service name is in lower case (some samba clients/servers
        ' seem to make everything lower case
        Dim sCheck As String = sService.ToLower
        Dim ss As ServiceProcess.ServiceController
        Dim sServices() As ServiceProcess.ServiceController

        sServices = ServiceProcess.ServiceController.GetServices(Machine)
        For Each ss In sServices
            If ss.ServiceName.ToLower = sCheck Then Return ss.Status.ToString
        Next ss

        Return "Not Installed"
    End Function
    ''' <summary>
    ''' Start is only requested, not awaited, so success means only that the request was accepted,
    ''' hence the prompt to check the status. Errors are returned as text and not thrown.
    ''' </summary>
    Public Shared Function ServiceStartRemote(ByVal sService As String, ByVal Machine As String) As String
        Dim ss As ServiceProcess.ServiceController
        Dim sServices() As ServiceProcess.ServiceController
        Dim ex As Exception
        Dim sCheck As String = sService.ToLower

        sServices = ServiceProcess.ServiceController.GetServices(Machine)
        For Each ss In sServices
            If ss.ServiceName.ToLower = sCheck Then
                Try
                    ss.Start()
                    Return "Starting " & sService & vbCrLf & "Please confirm by viewing the service status"
                Catch ex
                    Return "Error: " & ex.Message & " at " & ex.StackTrace
                End Try
            End If
        Next ss

        Return sService & " not installed on this PC"
    End Function
    ''' <summary>
    ''' Mirrors ServiceStartRemote, asking the matched service to stop without waiting for it to do
    ''' so.
    ''' </summary>
    Public Shared Function ServiceStopRemote(ByVal sService As String, ByVal Machine As String) As String
        Dim ss As ServiceProcess.ServiceController
        Dim sServices() As ServiceProcess.ServiceController
        Dim ex As Exception
        Dim sCheck As String = sService.ToLower

        sServices = ServiceProcess.ServiceController.GetServices(Machine)
        For Each ss In sServices
            If ss.ServiceName.ToLower = sCheck Then
                Try
                    ss.Stop()
                    Return "Stopping " & sService & vbCrLf & "Please confirm by viewing the service status"
                Catch ex
                    Return "Error: " & ex.Message & " at " & ex.StackTrace
                End Try
            End If
        Next ss

        Return sService & " not installed on this PC"

    End Function
    ''' <summary>
    ''' Local-machine version of ServiceStatusRemote, with the same case-insensitive match.
    ''' </summary>
    Public Shared Function ServiceStatus(ByVal sService As String) As String
        ' we must make sure that the service name is in lower case (some samba clients/servers
        ' seem to make everything lower case
        Dim sCheck As String = sService.ToLower
        Dim ss As ServiceProcess.ServiceController
        Dim sServices() As ServiceProcess.ServiceController

        sServices = ServiceProcess.ServiceController.GetServices()
        For Each ss In sServices
            If ss.ServiceName.ToLower = sCheck Then Return ss.Status.ToString
        Next ss

        Return "Not Installed"
    End Function
    ''' <summary>
    ''' Local-machine version of ServiceStartRemote; the returned text only confirms that the start
    ''' request was made.
    ''' </summary>
    Public Shared Function ServiceStart(ByVal sService As String) As String
        Dim ss As ServiceProcess.ServiceController
        Dim sServices() As ServiceProcess.ServiceController
        Dim ex As Exception
        Dim sCheck As String = sService.ToLower

        sServices = ServiceProcess.ServiceController.GetServices()
        For Each ss In sServices
            If ss.ServiceName.ToLower = sCheck Then
                Try
                    ss.Start()
                    Return "Starting " & sService & vbCrLf & "Please confirm by viewing the service status"
                Catch ex
                    Return "Error: " & ex.Message & " at " & ex.StackTrace
                End Try
            End If
        Next ss

        Return sService & " not installed on this PC"
    End Function
    ''' <summary>
    ''' Local-machine version of ServiceStopRemote.
    ''' </summary>
    Public Shared Function ServiceStop(ByVal sService As String) As String
        Dim ss As ServiceProcess.ServiceController
        Dim sServices() As ServiceProcess.ServiceController
        Dim ex As Exception
        Dim sCheck As String = sService.ToLower

        sServices = ServiceProcess.ServiceController.GetServices()
        For Each ss In sServices
            If ss.ServiceName.ToLower = sCheck Then
                Try
                    ss.Stop()
                    Return "Stopping " & sService & vbCrLf & "Please confirm by viewing the service status"
                Catch ex
                    Return "Error: " & ex.Message & " at " & ex.StackTrace
                End Try
            End If
        Next ss

        Return sService & " not installed on this PC"

    End Function
    ''' <summary>
    ''' The buffer is pre-filled with spaces, and the API's result code is not checked. On failure
    ''' the buffer stays all spaces and trims to "", which GetUNCName treats as "not a mapped
    ''' drive".
    ''' </summary>
    Public Shared Function GetUNCDrive(ByVal strDrvLetter As String) As String
        ''''''''''''''''''''''''''''''''''''
        'Purpose: converts UNC drives to network path names
        'Inputs:  char drive
        'Outputs: UNC name of drive
        '         or empty string
        Dim lnBufferSize As Integer = 260
        Dim strBuf As String = New String(" "c, lnBufferSize)

        ' this call returns the network path name
        WNetGetConnection(strDrvLetter, strBuf, lnBufferSize)
        ' The API writes a null-terminated string, so only the text before the first Chr(0) is
        ' kept.
        Return RTrim(Split(strBuf, Chr(0))(0))
    End Function
    ''' <summary>
    ''' Replaces the drive part up to the first colon with its network path: if "Z:" is mapped to
    ''' "\\srv\share", then "Z:\dir\f.txt" becomes "\\srv\share\dir\f.txt". Names without a colon,
    ''' or on drives that are not mapped, come back unchanged.
    ''' </summary>
    Public Shared Function GetUNCName(ByVal sFileName As String) As String
        Dim i As Integer

        i = sFileName.IndexOf(":")
        If i >= 0 Then
            Dim sUNC As String = GetUNCDrive(sFileName.Substring(0, i + 1))
            If sUNC = "" Then Return sFileName ' not a mapped drive
            Return sUNC & sFileName.Substring(i + 1)
        Else
            Return sFileName
        End If
    End Function
    ''' <summary>
    ''' sFor is a ";"-separated list of substrings, and the result is True if any one occurs in
    ''' sSearch, compared with case. An empty entry, such as one left by a trailing ";", matches
    ''' every non-empty sSearch.
    ''' </summary>
    Public Shared Function SearchString(ByVal sSearch As String, ByVal sFor As String) As Boolean
        Dim i As Integer
        Dim sParts() As String

        If sSearch = "" Or sFor = "" Then Return False ' cannot compare

        sParts = Split(sFor, ";")
        For i = 0 To UBound(sParts)
            If sSearch.IndexOf(sParts(i)) >= 0 Then Return True
        Next i

        Return False
    End Function
    ''' <summary>
    ''' Looks only at direct children and returns the inner text of the first child with the given
    ''' name, or "" when none matches, so a missing tag and an empty tag look the same.
    ''' </summary>
    Public Shared Function SearchForTag(ByVal xNode As XmlNode, ByVal sTag As String) As String
        ' return the innertext for the tag!
        Dim xN As XmlNode
        For Each xN In xNode.ChildNodes
            If xN.Name = sTag Then Return xN.InnerText
        Next xN

        Return ""
    End Function
    ''' <summary>
    ''' Same lookup as SearchForTag, but returns the child node itself, or Nothing when no child has
    ''' that name.
    ''' </summary>
    Public Shared Function SearchForNode(ByVal xNode As XmlNode, ByVal sTag As String) As XmlNode
        Dim xN As XmlNode
        For Each xN In xNode.ChildNodes
            If xN.Name = sTag Then Return xN
        Next xN

        Return Nothing
    End Function

    ''' <summary>
    ''' Formats seconds as hh:mm:ss. For example, 3725 gives 62 minutes, which becomes 1 hour and 2
    ''' minutes, leaving 3725 − (120 + 3600) = 5 seconds, so "01:02:05". Hours above 99 simply print
    ''' with more digits.
    ''' </summary>
    Public Shared Function DisplayTimeInterval(ByVal iSec As Long) As String
        Dim iHourRunning, iMinRunning, iSecRunning As Long

        If iSec = 0 Then Return "00:00:00"
        If iSec < 60 Then Return "00:00:" & iSec.ToString("00") ' less than a minute

        ' number of seconds in a minute
        iMinRunning = CInt(Math.Floor(iSec / 60))
        If iMinRunning < 60 Then
            ' between one and 60 mintues
            iSecRunning = iSec - iMinRunning * 60
            Return "00:" & iMinRunning.ToString("00") & ":" & iSecRunning.ToString("00")
        End If

        ' HOW MANY HOURS
        iHourRunning = CInt(Math.Floor(iMinRunning / 60))
        iMinRunning = iMinRunning - (60 * iHourRunning)

        iSecRunning = iSec - (iMinRunning * 60 + iHourRunning * 3600)

        Return iHourRunning.ToString("00") & ":" & iMinRunning.ToString("00") & ":" & iSecRunning.ToString("00")

    End Function
    ''' <summary>
    ''' Returns 1 for Sunday through 7 for Saturday, matching full English names exactly, with case;
    ''' an unknown name returns 0, and so does "", which matches the blank placeholder at index 0.
    ''' </summary>
    Public Shared Function DayNumber(ByVal sDay As String) As Integer
        Dim i As Integer
        Dim DayNames() As String = {"", "Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"}
        For i = 0 To UBound(DayNames)
            If sDay = DayNames(i) Then Return i
        Next i

        Return 0
    End Function
    ''' <summary>
    ''' Weighted sum modulo 11, so the result is 0 to 10. Digits count as their value, letters A–Z
    ''' as their character code after upper-casing, and anything else as 0. Weights cycle 1, 3, 7 by
    ''' position. For "12", the sum is 1×1 + 2×3 = 7.
    ''' </summary>
    Public Shared Function CalcCheckDigits(ByVal s As String, ByVal iGnore As Integer) As Integer
        Dim icd, iChar, iWeight As Integer
        Dim sChar As String
        Dim iTotal As Long

        iTotal = 0
        iWeight = 1
        For iChar = 0 To s.Length - 1
            sChar = s.Substring(iChar, 1).ToUpper
            If IsNumeric(sChar) Then icd = CInt(sChar) Else If sChar >= "A" And sChar <= "Z" Then icd = Asc(sChar) Else icd = 0
            ' iGnore is a 1-based position whose character is added without its weight. The weight
            ' cycle still advances past it, so later positions keep their usual weights; "12" with
            ' iGnore 2 gives 1 + 2 = 3.
            If iChar + 1 = iGnore Then
                iTotal = iTotal + icd
            Else
                iTotal = iTotal + iWeight * icd
            End If
            iWeight = GetWeight(iWeight)
        Next iChar

        Return CInt(iTotal Mod 11)
    End Function
    ''' <summary>
    ''' Any value outside the cycle restarts it at 1.
    ''' </summary>
    Private Shared Function GetWeight(ByVal iCurrent As Integer) As Integer
        Select Case iCurrent
            Case 1
                Return 3
            Case 3
                Return 7
            Case 7
                Return 1
            Case Else
                Return 1
        End Select
    End Function

    ''' <summary>
    ''' Builds "dd-Mmm-yyyy" from a fixed English month list indexed by month − 1, so the output
    ''' does not depend on the current culture; day 5 of month 3 yields "05-Mar-" followed by the
    ''' four-digit year.
    ''' </summary>
    Public Shared Function DateFormat(ByVal dtVal As DateTime) As String
        Dim iYear, iMonth, iDay As Integer

        iYear = dtVal.Year : iMonth = dtVal.Month - 1 : iDay = dtVal.Day    ' converts january to "0"
        Return iDay.ToString("00") & "-" & "JanFebMarAprMayJunJulAugSepOctNovDec".Substring(iMonth * 3, 3) & "-" & iYear.ToString("0000")
    End Function
    ''' <summary>
    ''' Same as DateFormat with " hh:mm" in 24-hour form added; WriteLogMessage uses it for its
    ''' timestamps.
    ''' </summary>
    Public Shared Function DateTimeFormat(ByVal dtVal As DateTime) As String
        Dim iYear, iMonth, iDay, iHour, iMin As Integer

        iYear = dtVal.Year : iMonth = dtVal.Month - 1 : iDay = dtVal.Day : iHour = dtVal.Hour : iMin = dtVal.Minute   ' converts january to "0"
        Return iDay.ToString("00") & "-" & "JanFebMarAprMayJunJulAugSepOctNovDec".Substring(iMonth * 3, 3) & "-" & iYear.ToString("0000") & _
                " " & iHour.ToString("00") & ":" & iMin.ToString("00")
    End Function

    ''' <summary>
    ''' A "~" in the first position does not count, so "~6" gives "" here and in GetEndRange.
    ''' </summary>
    Public Shared Function GetStartRange(ByVal s As String) As String
        Dim i As Integer
        'returns the lower end of the range.
        ' e.g. GetStartRange("3~6") returns "3"

        If s = "" Then Return "" ' cannot deal with that!
        i = s.IndexOf("~")
        If i >= 1 Then Return s.Substring(0, i)

        Return ""
    End Function

    Public Shared Function GetEndRange(ByVal s As String) As String
        Dim i As Integer
        'returns the upper end of the range (starting from 1) 
        ' e.g. GetEndRange("3~6") returns "6"

        If s = "" Then Return "" ' cannot deal with that!
        i = s.IndexOf("~")
        If i >= 1 Then Return s.Substring(i + 1)

        Return ""
    End Function
    ''' <summary>
    ''' Replaces the text before "~" with v, keeping "~" and the rest: "3~6" with v "4" gives "4~6".
    ''' A value without "~" past its first position is discarded and becomes v &amp; "~".
    ''' </summary>
    Public Shared Function SetStartRange(ByVal s As String, ByVal v As String) As String
        Dim i As Integer

        If s = "" Then Return v & "~"
        i = s.IndexOf("~")
        If i >= 1 Then Return v & s.Substring(i)

        Return v & "~"
    End Function

    ''' <summary>
    ''' Replaces the text after "~" with v: "3~6" with v "9" gives "3~9". A value without "~" past
    ''' its first position is discarded and becomes "~" &amp; v.
    ''' </summary>
    Public Shared Function SetEndRange(ByVal s As String, ByVal v As String) As String
        Dim i As Integer

        If s = "" Then Return "~" & v
        i = s.IndexOf("~")
        If i >= 1 Then Return s.Substring(0, i + 1) & v

        Return "~" & v
    End Function


    ''' <summary>
    ''' Takes the characters from index 2 up to the first "}": for "{{T} 3~6" this returns "T".
    ''' Without a "}" the input is returned unchanged.
    ''' </summary>
    Public Shared Function GetParmName(ByVal s As String) As String
        Dim i As Integer
        i = s.IndexOf("}")
        If i > 0 Then Return s.Substring(2, i - 2)
        Return s
    End Function
    ''' <summary>
    ''' Returns everything after the first "} ", so "{{T} 3~6" gives "3~6"; without that pair the
    ''' result is "".
    ''' </summary>
    Public Shared Function GetParmRange(ByVal s As String) As String
        Dim i As Integer
        i = s.IndexOf("} ")
        If i > 0 Then Return s.Substring(i + 2)
        Return ""
    End Function

    ''' <summary>
    ''' A string must first pass IsDate. If it contains a dot, it also needs a second dot after the
    ''' first one, so a form with exactly one dot such as "2017.30" is rejected; strings without
    ''' dots that IsDate accepts are taken as they are.
    ''' </summary>
    Public Shared Function IsElletraDate(ByVal s As String) As Boolean
        Dim i As Integer
        ' this returns true if the date is (basically) Y.M.D or Y.W (year and week)
        If IsDate(s) Then
            i = s.IndexOf(".")
            If i > 0 Then
                If s.IndexOf(".", i + 1) > 0 Then
                    Return True ' assume a real date?
                Else
                    Return False ' not a real date (e.g. Y.W like 2017.30)
                End If
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True when the operating system's major version number is 6 or higher.
    ''' </summary>
    Public Shared Function IsVista() As Boolean
        Dim osInfo As OperatingSystem

        osInfo = System.Environment.OSVersion
        If osInfo.Version.Major >= 6 Then Return True

        Return False
    End Function
    ''' <summary>
    ''' Returns the machine-wide application data folder, which is shared by all users rather than
    ''' tied to one profile.
    ''' </summary>
    Public Shared Function PublicDataFolder() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    End Function
    ''' <summary>
    ''' Reads a file of "tag=value" lines and returns the value of the first line whose tag matches
    ''' exactly, with case and without trimming. The value is everything after the first "=", so it
    ''' may itself contain "=". A missing file or tag gives "".
    ''' </summary>
    Public Shared Function GetConfigFile(ByVal Filename As String, ByVal FileTag As String) As String
        Dim sRow() As String
        Dim sVal, sTag As String

        If Not IO.File.Exists(Filename) Then Return "" ' no file exists. so no tags!
        sRow = GetFileArray(Filename)

        For Each sVal In sRow
            sTag = GetConfigTag(sVal)
            If sTag = FileTag Then
                Return GetConfigTagValue(sVal)
            End If
        Next sVal
        Return ""

    End Function
    ''' <summary>
    ''' Updates a "tag=value" line in place or appends one, rewriting the whole file through
    ''' PutFileString each time; a missing file is created holding just this one line.
    ''' </summary>
    Public Shared Sub SaveConfigTag(ByVal FileName As String, ByVal FileTag As String, ByVal TagValue As String)
        Dim sRow() As String
        Dim sTag As String
        Dim i As Integer
        If Not IO.File.Exists(FileName) Then
            PutFileString(FileName, FileTag & "=" & TagValue)
            Exit Sub
        End If

        sRow = GetFileArray(FileName)
        ' Drops the empty element left by the trailing CRLF so that rewrites do not add a blank
        ' line each time.
        If sRow(UBound(sRow)) = "" Then ReDim Preserve sRow(UBound(sRow) - 1) ' the line break that ends the file
        For i = 0 To UBound(sRow)
            sTag = GetConfigTag(sRow(i))
            If sTag = FileTag Then
                sRow(i) = FileTag & "=" & TagValue
                PutFileString(FileName, Join(sRow, vbCrLf))
                Exit Sub
            End If
        Next i

        ' if we get here, we did not find the tag
        PutFileString(FileName, Join(sRow, vbCrLf) & vbCrLf & FileTag & "=" & TagValue)

    End Sub
    Public Shared Function GetConfigTag(ByVal Source As String) As String
        Dim i As Integer
        i = Source.IndexOf("=")
        If i < 0 Then Return ""
        Return Source.Substring(0, i)
    End Function
    Public Shared Function GetConfigTagValue(ByVal Source As String) As String
        Dim i As Integer
        i = Source.IndexOf("=")
        If i < 0 Then Return ""
        Return Source.Substring(i + 1)
    End Function

    ''' <summary>
    ''' Copies until Read returns 0 in chunks of up to 4096 bytes, and neither flushes nor closes
    ''' either stream, so the caller owns both.
    ''' </summary>
    Public Shared Sub CopyData(ByVal FromStream As System.IO.Stream, ByVal ToStream As System.IO.Stream)
        Dim B(4096) As Byte, n As Integer
        n = FromStream.Read(B, 0, 4096)
        Do While n > 0
            ToStream.Write(B, 0, n)
            n = FromStream.Read(B, 0, 4096)
        Loop
    End Sub
    ''' <summary>
    ''' POSTs the raw file bytes as the request body and returns "" on success or the error text,
    ''' never throwing. The response is closed without its body being read, and the file and
    ''' response are closed in Finally on every path.
    ''' </summary>
    Public Shared Function SendWebFile(ByVal URL As String, ByVal FileName As String) As String
        Dim FS As FileStream
        Dim Request As System.Net.WebRequest
        Dim Response As System.Net.WebResponse

        Try
            FS = New FileStream(FileName, FileMode.Open)
            Request = Net.WebRequest.Create(URL)
            Request.Method = "POST"
            CopyData(FS, Request.GetRequestStream())
            Response = Request.GetResponse()
            Return ""
        Catch ex As Exception
            Return "Error during SendWebFile: " & ex.Message & vbCrLf & ex.StackTrace
        Finally
            If Not FS Is Nothing Then FS.Close()
            If Not Response Is Nothing Then Response.Close()
        End Try

    End Function
    ''' <summary>
    ''' Downloads with GET into FileName, which FileMode.Create truncates or creates. Returns "" on
    ''' success or the error text; on error, whatever was opened is closed, and a partly written
    ''' file may remain.
    ''' </summary>
    Public Shared Function GetWebFile(ByVal URL As String, ByVal FileName As String) As String
        Dim FS As FileStream
        Dim Response As System.Net.WebResponse
        Try
            Dim Request As System.Net.WebRequest = System.Net.WebRequest.Create(URL)
            Request.Method = "GET"
            Response = Request.GetResponse()
            FS = New FileStream(FileName, FileMode.Create)
            CopyData(Response.GetResponseStream(), FS)
            If Not Response Is Nothing Then Response.GetResponseStream.Close()
            If Not FS Is Nothing Then FS.Close()
            Return ""
        Catch ex As Exception
            If Not Response Is Nothing Then Response.Close()
            If Not FS Is Nothing Then FS.Close()
            Return "Error during GetWebFile: " & ex.Message & vbCrLf & ex.StackTrace
        End Try
    End Function

End Class
