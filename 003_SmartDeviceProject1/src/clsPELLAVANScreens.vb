' Reads a screens.sys file into memory as one character per byte and answers questions about it:
' device counts, device names, printer and pole-display assignments, store number, manager
' password and mirror path. SetScreensPath stores the file path, clears the cache and loads the
' file, and each getter reloads it when the cached string is empty. Loading picks an offset table
' from the first byte, then caches the three device counts that the per-device getters use as
' bounds. Devices share one numbering: terminals 1..T, then prep printers T+1..T+P, then other
' devices. Errors are caught in each method and reported as -1 or "-1", or as True for the Boolean
' getters.
Option Strict On
Option Explicit On
Option Compare Binary

Friend Class clsPELLAVANScreens
    ''' <summary>
    ''' Returned as a number or as the string "-1" by getters whose error handler fires.
    ''' </summary>
    Private Const ReturnError As Integer = -1
    ''' <summary>
    ''' Full path to the screens.sys file itself, not its folder, because ReadScreensSys finds the
    ''' folder by searching this path for "screens.sys".
    ''' </summary>
    Private sPosdrvrPath As String
    ''' <summary>
    ''' Whole file contents, one Char per byte. An empty string means nothing is loaded and makes
    ''' each getter reload.
    ''' </summary>
    Private sScreensData As String
    ''' <summary>
    ''' 1-based Mid positions chosen by GetScreensVersion: 0-2 are the device counts, 3 the 20-byte
    ''' name table, 4 the pole flags, 5 the prep printer locations, 6 the terminal printer flags, 7
    ''' the dedicated flag, 8 the password, 9 the mirror path and 10 the store number. It is Nothing
    ''' until a file loads, so indexing it earlier raises an error that the handlers catch.
    ''' </summary>
    Private vByteOffset() As Integer
    ''' <summary>
    ''' Cached by ReadScreensSys after the offsets are set. These counts bound the device numbers
    ''' that the per-device getters accept.
    ''' </summary>
    Private lNumberOfTerminals As Long
    Private lNumberOfPrepPrinters As Long
    Private lNumberOfOtherDevices As Long
    '************************************************************************************
    'END DECLARATIONS
    '************************************************************************************


#Region "GET INFORMATION ROUTINES" 'MY ROUTINES STARTS HERE
    Public Function GetDedicatedPosdrvr() As Boolean
        ' On success, execution falls through to the label with Err.Number at zero, so the result
        ' set above is kept.
        On Error GoTo ErrorHandler

        If sScreensData = "" Then ReadScreensSys("")

        Dim lResult As Integer = Asc(Mid(sScreensData, vByteOffset(7), 1))

        ' A zero byte means dedicated. On any error the handler also reports True.
        If lResult = 0 Then GetDedicatedPosdrvr = True Else GetDedicatedPosdrvr = False

ErrorHandler:
        If Err.Number <> 0 Then GetDedicatedPosdrvr = True
    End Function

    Public Function GetManagersPassword() As Long
        On Error GoTo ErrorHandler

        If sScreensData = "" Then ReadScreensSys("")

        ' Three characters are converted with CLng, so non-digit content raises and yields -1.
        GetManagersPassword = CLng(TrimChars(Mid(sScreensData, vByteOffset(8), 3)))

ErrorHandler:
        If Err.Number <> 0 Then GetManagersPassword = ReturnError
    End Function

    Public Function GetMirrorPath() As String
        On Error GoTo ErrorHandler

        If sScreensData = "" Then ReadScreensSys("")

        Dim sTemp As String = TrimChars(Mid(sScreensData, vByteOffset(9), 32))

        ' Keeps the text up to the first NUL, then drops trailing backslashes, so "C:\MIRROR\"
        ' becomes "C:\MIRROR".
        Dim sSplit() As String = Split(sTemp, vbNullChar)

        GetMirrorPath = sSplit(0)

        GetMirrorPath = TrimChars(GetMirrorPath, "\")

ErrorHandler:
        If Err.Number <> 0 Then GetMirrorPath = CStr(ReturnError)
    End Function

    Public Function GetNumberOfOtherDevices() As Long
        On Error GoTo ErrorHandler

        If sScreensData = "" Then ReadScreensSys("")

        ' The count is the raw byte value, so byte 12 gives 12. The round trip through a string
        ' does not change it.
        GetNumberOfOtherDevices = CLng(TrimChars(CType(Asc(Mid(sScreensData, vByteOffset(2), 1)), String)))

ErrorHandler:
        If Err.Number <> 0 Then GetNumberOfOtherDevices = ReturnError
    End Function

    Public Function GetNumberOfPrepPrinters() As Long
        On Error GoTo ErrorHandler

        If sScreensData = "" Then ReadScreensSys("")

        GetNumberOfPrepPrinters = CLng(TrimChars(CType(Asc(Mid(sScreensData, vByteOffset(1), 1)), String)))

ErrorHandler:
        If Err.Number <> 0 Then GetNumberOfPrepPrinters = ReturnError
    End Function

    Public Function GetNumberOfTerminalStations() As Long
        On Error GoTo ErrorHandler

        If sScreensData = "" Then ReadScreensSys("")
        GetNumberOfTerminalStations = CLng(TrimChars(CType(Asc(Mid(sScreensData, vByteOffset(0), 1)), String)))

ErrorHandler:
        If Err.Number <> 0 Then GetNumberOfTerminalStations = ReturnError
    End Function

    Public Function GetOtherDeviceName(ByVal ByDeviceNumber As Long) As String
        On Error GoTo ErrorHandler

        If sScreensData = "" Then ReadScreensSys("")
        ' Other devices come after terminals and prep printers, so numbers up to T+P exit and
        ' return Nothing.
        If lNumberOfOtherDevices = 0 Or ByDeviceNumber <= (lNumberOfPrepPrinters + lNumberOfTerminals) Then Exit Function

        ' Name slots are 20 bytes each, with device 1 at vByteOffset(3). Device n starts at
        ' offset(3) - 20 + 20n, so device 3 with the shared table starts at 4589 - 20 + 60 = 4629.
        Dim sTemp As String = TrimChars(Mid(sScreensData, vByteOffset(3) - 20 + (20 * CInt(ByDeviceNumber)), 20))

        Dim sTSplit() As String = Split(sTemp, vbNullChar)

        sTemp = sTSplit(0)

        GetOtherDeviceName = TrimChars(sTemp)

ErrorHandler:
        If Err.Number <> 0 Then GetOtherDeviceName = CStr(ReturnError)
    End Function

    Public Function GetPoleDisplayLocation(ByVal ByDeviceNumber As Long) As Boolean
        On Error GoTo ErrorHandler

        If sScreensData = "" Then ReadScreensSys("")
        ' Only terminals 1..T have a pole flag. Other numbers exit with the default False.
        If lNumberOfTerminals = 0 Or ByDeviceNumber > lNumberOfTerminals Then Exit Function

        ' One flag byte per terminal, with terminal 1 at vByteOffset(4).
        Dim lResult As Long = Asc(Mid(sScreensData, vByteOffset(4) - 1 + CInt(ByDeviceNumber), 1))

        If lResult > 0 Then GetPoleDisplayLocation = True Else GetPoleDisplayLocation = False

ErrorHandler:
        If Err.Number <> 0 Then GetPoleDisplayLocation = True
    End Function

    Public Function GetPoleDisplayLocationName(ByVal ByDeviceNumber As Long) As String
        On Error GoTo ErrorHandler

        If sScreensData = "" Then ReadScreensSys("")
        If lNumberOfTerminals = 0 Or ByDeviceNumber > lNumberOfTerminals Then Exit Function

        Dim lResult As Long = Asc(Mid(sScreensData, vByteOffset(4) - 1 + CInt(ByDeviceNumber), 1))

        ' When a pole display is present, its location name is the terminal's own station name;
        ' otherwise the result is Nothing.
        If lResult > 0 Then GetPoleDisplayLocationName = TrimChars(GetTerminalStationName(ByDeviceNumber)) Else GetPoleDisplayLocationName = Nothing

ErrorHandler:
        If Err.Number <> 0 Then GetPoleDisplayLocationName = CStr(ReturnError)
    End Function

    Public Function GetPrepPrinterLocation(ByVal ByDeviceNumber As Long) As Long
        On Error GoTo ErrorHandler

        If sScreensData = "" Then ReadScreensSys("")
        ' Accepts only prep printer numbers T+1..T+P. Anything else exits and returns 0.
        If lNumberOfPrepPrinters = 0 Or (ByDeviceNumber <= lNumberOfTerminals) Or (ByDeviceNumber > (lNumberOfPrepPrinters + lNumberOfTerminals)) Then Exit Function

        ' Location bytes are indexed by position among the printers, starting one past
        ' vByteOffset(5): with T = 4, printer 6 reads offset(5) + 2. The byte value is the
        ' terminal the printer is assigned to.
        GetPrepPrinterLocation = CLng(TrimChars(CType(Asc(Mid(sScreensData, vByteOffset(5) + CInt(ByDeviceNumber - lNumberOfTerminals), 1)), String)))

ErrorHandler:
        If Err.Number <> 0 Then GetPrepPrinterLocation = ReturnError
    End Function

    Public Function GetPrepPrinterLocationName(ByVal ByDeviceNumber As Long) As String
        On Error GoTo ErrorHandler

        If sScreensData = "" Then ReadScreensSys("")
        If (lNumberOfPrepPrinters = 0) _
            Or (ByDeviceNumber <= lNumberOfTerminals) _
            Or (ByDeviceNumber > (lNumberOfPrepPrinters + lNumberOfTerminals)) _
            Then Exit Function

        ' The printer's location byte is passed on as a terminal number. A blank station name
        ' falls back to "Spcwin".
        Dim sTmp As String = TrimChars(GetTerminalStationName(CLng(Asc(Mid(sScreensData, vByteOffset(5) + (CInt(ByDeviceNumber) - CInt(lNumberOfTerminals)), 1)))))

        If sTmp = "" Then GetPrepPrinterLocationName = "Spcwin" Else GetPrepPrinterLocationName = sTmp

ErrorHandler:
        If Err.Number <> 0 Then GetPrepPrinterLocationName = CStr(ReturnError)
    End Function

    Public Function GetPrepPrinterName(ByVal ByDeviceNumber As Long) As String
        On Error GoTo ErrorHandler

        If sScreensData = "" Then ReadScreensSys("")
        If lNumberOfPrepPrinters = 0 Or ByDeviceNumber <= lNumberOfTerminals _
            Or ByDeviceNumber > (lNumberOfPrepPrinters + lNumberOfTerminals) Then Exit Function

        ' Prep printers share the 20-byte name table with terminals and are looked up by their
        ' overall device number.
        Dim sTemp As String = TrimChars(Mid(sScreensData, vByteOffset(3) - 20 + (20 * CInt(ByDeviceNumber)), 20))

        Dim sTSplit() As String = Split(sTemp, vbNullChar)

        sTemp = sTSplit(0)

        GetPrepPrinterName = TrimChars(sTemp)

ErrorHandler:
        If Err.Number <> 0 Then GetPrepPrinterName = CStr(ReturnError)
    End Function

    Public Function GetPrepPrintersAttached(ByVal ByDeviceNumber As Long) As String
        On Error GoTo ErrorHandler

        Dim i As Integer
        Dim sTmp As String
        Dim sResult As String = ""

        If sScreensData = "" Then ReadScreensSys("")
        ' ByDeviceNumber is a terminal number from 0 to T. A value of 0 matches printers whose
        ' location byte is zero.
        If lNumberOfPrepPrinters = 0 Or ByDeviceNumber > lNumberOfTerminals Then Exit Function

        ' Scans every prep printer and keeps those whose location equals the requested terminal,
        ' one "name (number)" line each.
        For i = CInt(lNumberOfTerminals) + 1 To CInt(lNumberOfTerminals + lNumberOfPrepPrinters)
            sTmp = CStr(GetPrepPrinterLocation(i))
            If CLng(sTmp) = ByDeviceNumber Then
                sResult = sResult & GetPrepPrinterName(i) & " (" & i & ")" & Chr(13) & Chr(10)
            End If
        Next
        ' TrimChars removes the CR LF after the last entry.
        GetPrepPrintersAttached = TrimChars(sResult)

ErrorHandler:
        If Err.Number <> 0 Then GetPrepPrintersAttached = CStr(ReturnError)
    End Function

    Public Function GetScreensPath() As String
        On Error GoTo ErrorHandler

        GetScreensPath = sPosdrvrPath

ErrorHandler:
        If Err.Number <> 0 Then GetScreensPath = ""
    End Function

    Public Function GetScreensVersion() As String
        On Error GoTo ErrorHandler

        ' ReadScreensSys calls back here only after filling the cache, so the two methods do not
        ' loop.
        If sScreensData = "" Then ReadScreensSys()

        ' Asc reads only the first character, which is the first byte of the file.
        Select Case CLng(Asc(Mid(sScreensData, 1, 2)))
            Case 178
                GetScreensVersion = "5.11"
                'Table for Version 5.11
                vByteOffset = New Integer() {3, 4, 5, 4589, 8662, 3068, 206, 406, 2192, 7441, 1184}
            Case 177 'Verify Release ByteOffsets
                GetScreensVersion = "5.20"
                'Table for Version 5.x
                vByteOffset = New Integer() {3, 4, 5, 4589, 8662, 3068, 206, 406, 2192, 7441, 1184}
            ' For any other first byte, this case evaluates CLng(""), which raises a conversion
            ' error. The handler then returns "-1" and vByteOffset keeps its previous value.
            Case CLng("")
                'no more versions at this time
        End Select

ErrorHandler:
        If Err.Number <> 0 Then GetScreensVersion = CStr(ReturnError)
    End Function

    Public Function GetStoreNumber() As String
        On Error GoTo ErrorHandler

        If sScreensData = "" Then ReadScreensSys("")

        Dim sFirstChar As String
        Dim sSecondChar As String

        sFirstChar = TrimChars(CType(Asc(Mid(sScreensData, vByteOffset(10), 1)), String))
        sSecondChar = TrimChars(CType(Asc(Mid(sScreensData, vByteOffset(10) + 1, 1)), String))

        ' The two bytes are little-endian, low byte first, so bytes 57 and 1 give 256 * 1 + 57 =
        ' 313.
        Dim sStoreNumber As String = CStr(256 * CDbl(sSecondChar) + CDbl(sFirstChar))

        Return TrimChars(sStoreNumber)

ErrorHandler:
        If Err.Number <> 0 Then GetStoreNumber = CStr(ReturnError)
    End Function

    Public Function GetTerminalPrinterLocation(ByVal ByDeviceNumber As Long) As Boolean
        On Error GoTo ErrorHandler

        If sScreensData = "" Then ReadScreensSys("")
        If lNumberOfTerminals = 0 Or ByDeviceNumber > lNumberOfTerminals Then Exit Function

        ' One byte per terminal, starting at vByteOffset(6). A nonzero value means the terminal
        ' has a printer.
        Dim lResult As Long = Asc(Mid(sScreensData, vByteOffset(6) - 1 + CInt(ByDeviceNumber), 1))

        If lResult > 0 Then GetTerminalPrinterLocation = True Else GetTerminalPrinterLocation = False

ErrorHandler:
        If Err.Number <> 0 Then GetTerminalPrinterLocation = True
    End Function

    Public Function GetTerminalPrinterLocationName(ByVal ByDeviceNumber As Long) As String
        On Error GoTo ErrorHandler

        If sScreensData = "" Then ReadScreensSys("")
        If lNumberOfTerminals = 0 Or (ByDeviceNumber > lNumberOfTerminals) Then Exit Function

        Dim lResult As Long = Asc(Mid(sScreensData, vByteOffset(6) - 1 + CInt(ByDeviceNumber), 1))

        If lResult > 0 Then GetTerminalPrinterLocationName = TrimChars(GetTerminalStationName(ByDeviceNumber)) Else GetTerminalPrinterLocationName = Nothing

ErrorHandler:
        If Err.Number <> 0 Then GetTerminalPrinterLocationName = CStr(ReturnError)
    End Function

    Public Function GetTerminalStationName(ByVal ByDeviceNumber As Long) As String
        On Error GoTo ErrorHandler

        If sScreensData = "" Then ReadScreensSys("")
        If lNumberOfTerminals = 0 Or ByDeviceNumber > lNumberOfTerminals Then Exit Function

        Dim sTemp As String = TrimChars(Mid(sScreensData, vByteOffset(3) - 20 + CInt(ByDeviceNumber * 20), 20))

        ' Device 0 reads the slot just before terminal 1. If that slot is blank, it is named
        ' "SPCWIN".
        If sTemp = "" And ByDeviceNumber = 0 Then
            sTemp = "SPCWIN"
        Else
            Dim sTSplit() As String = Split(sTemp, vbNullChar)
            sTemp = sTSplit(0)
        End If

        GetTerminalStationName = TrimChars(sTemp)

ErrorHandler:
        If Err.Number <> 0 Then GetTerminalStationName = CStr(ReturnError)
    End Function

    Private Function ReadScreensSys(Optional ByVal sFilename As String = "") As Long
        ' Lowercased so that the "screens.sys" search and the name comparisons below ignore case.
        sFilename = LCase(sFilename)
        On Error GoTo ErrorHandler

        Dim dirInfo As System.IO.DirectoryInfo
        Dim fileInfo As System.IO.FileInfo
        Dim files() As System.IO.FileInfo

        If sFilename = "" Then sFilename = LCase(sPosdrvrPath)

        Dim lIndex As Integer = sFilename.IndexOf("screens.sys")

        ' IndexOf gives the zero-based start of "screens.sys", which equals the length of the
        ' folder part, so Mid returns the folder with its trailing separator. A path without
        ' "screens.sys" gives -1, Mid raises, and the function returns -1.
        dirInfo = New System.IO.DirectoryInfo(Mid(sFilename, 1, lIndex))
        files = dirInfo.GetFiles
        fileInfo = Nothing

        ' The loop stops on the matching file. With no match, fileInfo is left on the last file
        ' listed; with no files it stays Nothing and the next line raises.
        For Each fileInfo In files
            If LCase(fileInfo.Name) = "screens.sys" Then
                Exit For
            End If
        Next

        ' A missing or empty file leaves sScreensData empty and the counts unchanged.
        If LCase(fileInfo.Name) <> "screens.sys" Then
        ElseIf fileInfo.Length = 0 Then
        Else

            Dim fsFromStream As New System.IO.FileStream(sFilename, IO.FileMode.Open, IO.FileAccess.Read)
            ' VB array bounds are inclusive, so the buffer is one element longer than the file and
            ' ends with a zero byte.
            Dim byData(CInt(fsFromStream.Length)) As Byte

            fsFromStream.Read(byData, 0, CInt(fsFromStream.Length))
            fsFromStream.Close()
            sScreensData = byteArrayToString(byData)

            If sScreensData <> "" Then
                ' The offset table must be chosen before the count getters index it, so this call
                ' comes first.
                GetScreensVersion()
                lNumberOfTerminals = GetNumberOfTerminalStations()
                lNumberOfPrepPrinters = GetNumberOfPrepPrinters()
                lNumberOfOtherDevices = GetNumberOfOtherDevices()
            End If
        End If

ErrorHandler:
        If Err.Number <> 0 Then ReadScreensSys = ReturnError
    End Function

    Public Function SetScreensPath(ByVal sFilePathName As String) As String
        On Error GoTo ErrorHandler

        sPosdrvrPath = sFilePathName
        ' Clearing the cache first means a failed load leaves nothing cached, so each getter
        ' retries the load on its next call.
        sScreensData = ""
        ReadScreensSys()

        ' Returns the stored path even when loading failed, because ReadScreensSys reports errors
        ' only through its return value, which is ignored here.
        SetScreensPath = sPosdrvrPath

ErrorHandler:
        If Err.Number <> 0 Then SetScreensPath = ""
    End Function

    Private Function TrimChars(ByVal sTmpStr As String, Optional ByVal sWildChar As String = "") As String
        'LTrim RTrim Trim Left Right Mid
        On Error GoTo ErrorHandler

        ' Trim removes spaces at both ends. The loop below also strips trailing NUL, CR, LF and
        ' the optional extra character.
        sTmpStr = Trim(sTmpStr)
        Dim n As Long = Len(sTmpStr)
        Dim sChar As String = Right(sTmpStr, 1)

        ' With sWildChar left empty, an empty string also matches, so the loop runs once and
        ' returns "".
        Do While sChar = " " Or sChar = vbNullChar Or sChar = vbLf Or sChar = vbCr Or sChar = sWildChar
            ' The first pass keeps all n characters, and each later pass removes one: "AB\\" with
            ' "\" becomes "AB" after three passes.
            sTmpStr = Mid(sTmpStr, 1, CInt(n))
            sChar = Right(sTmpStr, 1)
            n = n - 1
            ' Stops once the counter passes zero, so a string made only of stripped characters
            ' cannot loop forever.
            If n = -1 Then Exit Do
            Application.DoEvents()
        Loop

        Return sTmpStr

ErrorHandler:
        If Err.Number <> 0 Then TrimChars = CStr(ReturnError)
    End Function

    Public Function byteArrayToString(ByVal b() As Byte) As String
        'Build-up a string from the Result Byte Array
        Dim i As Integer, stringBuilder As System.Text.StringBuilder
        ' Use Stringbuilder To append each Chr
        stringBuilder = New System.Text.StringBuilder()
        For i = 0 To b.Length - 1
            ' Chr maps each byte to one character, so a Mid position is always the byte index plus
            ' one.
            stringBuilder.Append(Chr(b(i)))
        Next i
        Return stringBuilder.ToString
    End Function

#End Region 'END PAL GET INFORMATION ROUTINES

End Class
