' Turns survey exports into JFL files that hold a job header and then one JSON record per line. It
' also reprojects lat/long polygon geometry inside JFL files, writes JFL features as an MX INP
' command file, and supplies helpers for HMD defect output: headers, chainage filtering and
' sorting, defect-code classification and carriageway width lookup. Both Pegasus converters follow
' the same path. They reset the class-level warning and null-coordinate counter, derive a capture
' date and session settings from the CSV path, and write the job header. They then treat the first
' non-empty line as field names and pass every later line to a per-line converter.
' ConvertJFLtoMXINP depends on FindStingNum and AppendStringNum to give each repeated line code
' its own numbered string.
Imports System.IO
Imports System.Text
Imports fenveNia

Partial Public Class JFLtoASCII

    Public Function ConvertPegasustoJFL(sCSV As String, sJFL As String, sUser As String, bKellysSystem As Boolean) As Boolean
        _sConversionWarning = ""
        _iNullCoordPointsEncountered = 0
        _sDefaultClass = "MX"

        _FoidField = "Time"
        Dim FOID = pelritoUtils.GenerateStartingFOID()
        Dim GNSS = 1

        ' The capture date is the CSV file name without its extension, cut at the first "~" if one
        ' is present, so "S12~b.csv" gives "S12". It is the lookup key for the session settings.
        Dim sCaptureDate As String = Path.GetFileNameWithoutExtension(sCSV)
        If sCaptureDate.Contains("~") Then
            sCaptureDate = pelritoUtils.getCSVField(0, sCaptureDate, "~")
        End If

        Dim sSettings = pelritoUtils.GetSetting(sCaptureDate, Path.GetDirectoryName(sCSV) & "\SessionConfigs.txt", -1)

        ' The output folder must exist before the StreamWriter is created. Without this, opening
        ' the writer throws, and the function returns False without any message.
        Directory.CreateDirectory(Path.GetDirectoryName(sJFL))
        Dim iStage = 0
        Dim sCloudID As String = ""

        ' Only a failure while opening the CSV (stage 1) reports the file as locked. Any other
        ' exception closes both files and makes the function return False without a message.
        Dim reader As StreamReader = Nothing
        Dim writer As StreamWriter = Nothing
        Try
            iStage = 1
            reader = New StreamReader(sCSV, Encoding.ASCII)
            iStage = 2
            writer = New StreamWriter(sJFL)

            ' sUser may carry a cloud ID after a comma, as in "user,C7". That cloud ID goes only
            ' into the job header.
            If sUser.Contains(",") Then
                sCloudID = pelritoUtils.getCSVField(1, sUser, ",")
                sUser = pelritoUtils.getCSVField(0, sUser, ",")
            End If

            writer.WriteLine(ExportHelper.mkJobHeader(Path.GetFileNameWithoutExtension(sJFL), sUser, sCloudID))
            Dim line As String
            Dim FieldNames As String() = Nothing
            ' This format is semicolon-separated. The header row is split with the same delimiter,
            ' so the field names line up by position with the values passed to the per-line
            ' converter.
            Dim sCSVDelimiter = ";"
            Do
                line = reader.ReadLine()
                If line Is Nothing Then Exit Do
                ' Blank lines are skipped completely, so they never become the header row and do
                ' not advance GNSS.
                If line = "" Then
                Else
                    If FieldNames Is Nothing Then
                        'read field names from top of csv file
                        FieldNames = line.Split(sCSVDelimiter)
                    Else
                        Dim JSONLine = ""
                        ' GNSS is 1 for the first data row and goes up by one for each data row
                        ' written, so records are numbered in file order, ignoring the header and
                        ' blank lines.
                        JSONLine = ConvertSingleLinePegasustoJSON(FieldNames, sCaptureDate, GNSS, sSettings, line, sCSVDelimiter)
                        GNSS += 1
                        writer.WriteLine(JSONLine)
                    End If
                    FOID += 1
                End If
            Loop
            ' Both files are closed before the warning is built. The warning text is set only when
            ' the class-level counter, reset at entry, is above zero after the whole file has been
            ' read.
            reader.Close()
            writer.Close()
            If _iNullCoordPointsEncountered > 0 Then
                _sConversionWarning = _iNullCoordPointsEncountered & " null coorindate records imported"
            End If


            Return True
        Catch
            If iStage = 1 Then
                AddProgress(sCSV + " is Locked, unable to convert at this time")
            End If
            If reader IsNot Nothing Then reader.Close()
            If writer IsNot Nothing Then writer.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the first path that Directory.GetFiles gives for the pattern, or "" when nothing
    ''' matches. The order of several matches is not relied on here, because the caller uses this
    ''' only when exactly one file matches.
    ''' </summary>
    Private Function GetFirstFile(sFolder As String, sWild As String) As String
        Dim fs = Directory.GetFiles(sFolder, sWild)
        If fs.Length > 0 Then
            Return fs(0)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Same flow as ConvertPegasustoJFL, with four differences: the capture date comes from a
    ''' folder level rather than the file name, the CSV is comma-separated, the user/cloud separator
    ''' is "~", and every record gets a CloudID taken from the files next to the CSV.
    ''' </summary>
    Public Function ConvertPegasustoJFL2(sCSV As String, sJFL As String, sUser As String, bKellysSystem As Boolean) As Boolean
        _sConversionWarning = ""
        _iNullCoordPointsEncountered = 0
        _sDefaultClass = "MX"

        _FoidField = "Time"
        Dim FOID = pelritoUtils.GenerateStartingFOID()
        Dim GNSS = 1

        ' The capture date is read from the path with GetFolderLevel(3, ...) instead of the file
        ' name. It is still cut at the first "~".
        Dim sCaptureDate As String = pelritoUtils.GetFolderLevel(3, sCSV)
        If sCaptureDate.Contains("~") Then
            sCaptureDate = pelritoUtils.getCSVField(0, sCaptureDate, "~")
        End If

        Dim sSettings = pelritoUtils.GetSetting(sCaptureDate, Path.GetDirectoryName(sCSV) & "\SessionConfigs.txt", -1)

        Directory.CreateDirectory(Path.GetDirectoryName(sJFL))

        ' A .las file name is used as the cloud ID only when exactly one .las file sits beside the
        ' CSV. With none or several, the ID falls back to GetFolderLevel(0, sCSV).
        Dim iCloudFiles = pelritoUtils.GetFileCount(Path.GetDirectoryName(sCSV), "*.las")
        Dim sCloudID = ""
        If iCloudFiles = 1 Then
            Dim sLasFile = GetFirstFile(Path.GetDirectoryName(sCSV), "*.las")
            If sLasFile <> "" Then
                sCloudID = Path.GetFileNameWithoutExtension(sLasFile)
            End If
        End If
        If sCloudID = "" Then
            sCloudID = GetFolderLevel(0, sCSV)
        End If
        Dim iStage = 0
        Dim sHeaderCloudID As String = ""

        Dim reader As StreamReader = Nothing
        Dim writer As StreamWriter = Nothing
        Try
            iStage = 1
            reader = New StreamReader(sCSV, Encoding.ASCII)
            iStage = 2
            writer = New StreamWriter(sJFL)

            ' The header cloud ID comes from sUser ("user~C7"). It is separate from sCloudID,
            ' which is written into each record below, so the two can differ.
            If sUser.Contains("~") Then
                sHeaderCloudID = pelritoUtils.getCSVField(1, sUser, "~")
                sUser = pelritoUtils.getCSVField(0, sUser, "~")
            End If

            writer.WriteLine(ExportHelper.mkJobHeader(Path.GetFileNameWithoutExtension(sJFL), sUser, sHeaderCloudID))
            Dim line As String
            Dim FieldNames As String() = Nothing
            Dim sCSVDelimiter = ","
            Do
                line = reader.ReadLine()
                If line Is Nothing Then Exit Do
                If line = "" Then
                Else
                    If FieldNames Is Nothing Then
                        'read field names from top of csv file
                        FieldNames = line.Split(sCSVDelimiter)
                    Else
                        Dim JSONLine = ""
                        JSONLine = ConvertSingleLinePegasustoJSON2(FieldNames, sCaptureDate, GNSS, sSettings, line, sCSVDelimiter)
                        ' Whatever the per-line converter produced for CloudID is overwritten with
                        ' the folder-derived value. sCloudID is empty only if the fallback folder
                        ' level is empty.
                        If sCloudID <> "" Then
                            JSONLine = pelritoUtils.UpdateJSONField("CloudID", sCloudID, JSONLine)
                        End If
                        GNSS += 1
                        writer.WriteLine(JSONLine)
                    End If
                    FOID += 1
                End If
            Loop
            reader.Close()
            writer.Close()
            If _iNullCoordPointsEncountered > 0 Then
                _sConversionWarning = _iNullCoordPointsEncountered & " null coorindate records imported"
            End If


            Return True
        Catch
            If iStage = 1 Then
                AddProgress(sCSV + " is Locked, unable to convert at this time")
            End If
            If reader IsNot Nothing Then reader.Close()
            If writer IsNot Nothing Then writer.Close()
        End Try

    End Function

    ''' <summary>
    ''' Only POLYGON values are converted, with each vertex passed through quickLatLngtoEN in order;
    ''' other geometry comes back as it was.
    ''' </summary>
    Private Function ConvertLLGeomToGeom(sLLGeom As String) As String
        If sLLGeom.StartsWith("POLYGON") Then
            Dim enLLGeom As New List(Of pelritoMaths.dPT3d)
            Dim enEastingNorings As New List(Of pelritoMaths.dPT3d)
            pelritoMaths.WKTtoPTS(sLLGeom, enLLGeom)
            ' Vertices keep their input order, so the output ring follows the same winding as the
            ' lat/long ring.
            For Each pt In enLLGeom
                enEastingNorings.Add(quickLatLngtoEN(pt))
            Next
            Return pelritoMaths.PolyLinetoWKT(enEastingNorings, True)
        End If
        Return sLLGeom
    End Function
    ''' <summary>
    ''' Copies a JFL file line by line, rewriting only the _GEOM value of each record that has one.
    ''' Lines without _GEOM pass through unchanged. There is no Try, so an I/O or parse failure
    ''' propagates to the caller, and the result is True whenever the loop finishes.
    ''' </summary>
    Public Function ConvertLLJFLtoJFL(sCSV As String, sJFL As String, sUser As String) As Boolean
        Dim SR As New StreamReader(sCSV)
        Dim SW As New StreamWriter(sJFL)
        Do
            Dim sLine = SR.ReadLine
            If sLine Is Nothing Then Exit Do
            Dim sGEOMField = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
            If sGEOMField <> "" Then
                Dim sEastingNorthingGeom = ConvertLLGeomToGeom(sGEOMField)
                sLine = pelritoUtils.UpdateJSONField("_GEOM", sEastingNorthingGeom, sLine)
            End If
            SW.WriteLine(sLine)
        Loop
        SR.Close()
        SW.Close()
        Return True
    End Function

    ''' <summary>
    ''' Counts how many times sMatchCode is already in sCodeList, then appends it. The result is the
    ''' 1-based occurrence number of this call. For example, with ["KE","KE"] in the list, "KE"
    ''' returns 3 and the list grows to three entries. The list is mutated, so calling this twice
    ''' for one feature uses up two numbers.
    ''' </summary>
    Private Function FindStingNum(sMatchCode As String, sCodeList As List(Of String))
        Dim iFound = 0

        For Each sCode In sCodeList
            If sCode = sMatchCode Then
                iFound += 1
            End If
        Next

        sCodeList.Add(sMatchCode)
        Return iFound + 1
    End Function
    ''' <summary>
    ''' Pads a code to four characters with a string number. Codes of four or more characters come
    ''' back unchanged. A three-character code with a number from 10 up gets a letter, 10→"A" up to
    ''' 35→"Z", and anything above 35 is held at "Z": "ABC",12 gives "ABCC". Otherwise, as many
    ''' trailing digits of the zero-padded number as are needed to reach four characters are
    ''' appended: "ABC",7 gives "ABC7" and "KE",2 gives "KE02".
    ''' </summary>
    Private Function AppendStringNum(sCode As String, iStrNum As Integer) As String
        Dim sNumChars As String = iStrNum.ToString("0000")
        If sCode.Length >= 4 Then
            Return sCode
        ElseIf sCode.Length = 3 And iStrNum >= 10 Then
            If iStrNum > 35 Then
                iStrNum = 35
            End If
            Return sCode & Chr(65 + iStrNum - 10).ToString
        Else
            ' Two-character codes only have room for two digits, so larger numbers are wrapped
            ' down by 99 steps. For example, 150 becomes 51 and gives "XY51", and 100 becomes 1,
            ' not 0.
            If sCode.Length = 2 Then
                Do While iStrNum > 99
                    iStrNum = iStrNum - 99
                    sNumChars = iStrNum.ToString("0000")
                Loop
            End If
            ' One-character codes have three digits, so numbers wrap by 999: 1200 becomes 201 and
            ' gives "X201".
            If sCode.Length = 1 Then
                Do While iStrNum > 999
                    iStrNum = iStrNum - 999
                    sNumChars = iStrNum.ToString("0000")
                Loop
            End If
            Return sCode & sNumChars.Substring(sCode.Length)
        End If
    End Function
    ''' <summary>
    ''' Writes an MX input file. It starts with delete/create/survey commands for a job named after
    ''' the INP file and a 200 record, then writes one 201 line per vertex, and ends with 999.
    ''' Records missing either a code or _GEOM are skipped. sErrorMsg is not assigned, and the
    ''' result is True whenever the loop finishes.
    ''' </summary>
    Public Function ConvertJFLtoMXINP(sJFL As String, sINP As String, ByRef sErrorMsg As String) As Boolean
        Dim sJobName = Path.GetFileNameWithoutExtension(sINP)
        Dim SR As New StreamReader(sJFL)
        Dim SW As New StreamWriter(sINP)
        Dim lCodes As New List(Of String)
        SW.WriteLine("delete," & sJobName)
        SW.WriteLine("create," & sJobName)
        SW.WriteLine("survey," & sJobName)
        SW.WriteLine("200,3=REAL")
        Do
            Dim sLine = SR.ReadLine
            If sLine Is Nothing Then Exit Do
            ' The "Code" field is preferred. "_CLASS" is used only when "Code" is empty, and
            ' asterisks are stripped from whichever value is chosen.
            Dim sCode = pelritoUtils.ExtractJSONfield("Code", sLine)
            If sCode = "" Then
                sCode = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            End If
            sCode = sCode.Replace("*", "")
            Dim geom = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
            Dim Z = pelritoUtils.ExtractJSONfield("Z", sLine)
            If sCode <> "" And geom <> "" Then
                Dim enTrace As New List(Of pelritoMaths.dPT3d)
                ' A POINT is parsed directly into one vertex. Any other WKT is expanded into its
                ' vertex list, so a line or polygon gives several 201 lines.
                If geom.StartsWith("POINT") Then
                    enTrace.Add(New pelritoMaths.dPT3d(geom))
                Else
                    pelritoMaths.WKTtoPTS(geom, enTrace)
                End If

                ' Codes starting with "P" are numbered with 0 and are not recorded in lCodes, so
                ' repeated "P" records share one code, e.g. "PAB" gives "PAB0". A code of four or
                ' more characters is left as it is.
                If sCode.StartsWith("P") Then
                    For Each pt In enTrace
                        Dim sMX = "201,"
                        ' A vertex with Z exactly 0 takes the record's own "Z" field instead.
                        If pt.Z = 0 Then
                            pt.Z = pelritoUtils.ToDouble(Z)
                        End If
                        sCode = AppendStringNum(sCode, 0)
                        sMX = sMX & "3=" & sCode & ",," & pt.asXYZ
                        SW.WriteLine(sMX)
                    Next
                Else
                    ' Each non-"P" record takes the next string number for its code once, and all
                    ' its vertices share that code, so each record forms one string. For example,
                    ' two "KE" records give "KE01" then "KE02".
                    Dim iStrNum As Integer = FindStingNum(sCode, lCodes)
                    sCode = AppendStringNum(sCode, iStrNum)
                    For Each pt In enTrace
                        Dim sMX = "201,"
                        If pt.Z = 0 Then
                            pt.Z = pelritoUtils.ToDouble(Z)
                        End If
                        sMX = sMX & "3=" & sCode & ",," & pt.asXYZ
                        SW.WriteLine(sMX)
                    Next
                End If

            End If
        Loop
        SW.WriteLine("999")
        SR.Close()
        SW.Close()
        Return True
    End Function

    ''' <summary>
    ''' Returns the fixed header block, with lines joined by Environment.NewLine. It ends at
    ''' "DSTART;" without a trailing newline, so the caller must add one before writing data lines.
    ''' </summary>
    Private Function HMDHeader() As String
        Dim sHMDHead As String = "HMSTART ukPMS 001 """ & " " & """ ; , \" & System.Environment.NewLine
        sHMDHead = sHMDHead & "TSTART;" & System.Environment.NewLine
        sHMDHead = sHMDHead & "SURVEY\TYPE,VERSION,NUMBER,NAME,SUBSECT,CWXSPUSED,OFFCWXSPUSED;" & System.Environment.NewLine
        sHMDHead = sHMDHead & "SECTION\NETWORK,NUMBER,LABEL,NORMDIR,SURVDIR,MASTER,LENGTH,COMMENT,SDATE,EDATE,STIME,ETIME,INSP;" & System.Environment.NewLine
        sHMDHead = sHMDHead & "OBSERV\NUMBER,DEFECT,VERSION,XSECT,SCHAIN,ECHAIN;" & System.Environment.NewLine
        sHMDHead = sHMDHead & "OBVAL\PARM,OPTION,VALUE,PERCENT;" & System.Environment.NewLine
        sHMDHead = sHMDHead & "OBNOTE\NOTE,COMMENT;" & System.Environment.NewLine
        sHMDHead = sHMDHead & "TEND\7;" & System.Environment.NewLine
        sHMDHead = sHMDHead & "DSTART;"
        Return sHMDHead
    End Function
    Private Function HMDSectionHeader(sSectionID As String, dSectionLength As Double, sjobCard As String) As String
        ' Convert.ToInt32 rounds half to even, so a length of 12.5 becomes 12 and 13.5 becomes 14.
        Dim nSectionLength As Integer = Convert.ToInt32(dSectionLength)
        Dim sSectionHead As String = ""
        sSectionHead = sSectionHead & "SURVEY\DVI,,101,""DVI Survey "",20M,F,F;" & System.Environment.NewLine
        ' The same configured date fills both date fields of the SECTION line. When the HMVDATE
        ' setting is empty, the built-in fallback value is used.
        Dim DateAsString = pelritoUtils.GetConfigSetting("HMVDATE")
        If DateAsString = "" Then
            DateAsString = "220318"
        End If
        sSectionHead = sSectionHead & "SECTION\UKPMS,," & sSectionID & ",F,F,M, " & nSectionLength.ToString & ",," & DateAsString & "," & DateAsString & ",,,""VALTAVIA"";"
        Return sSectionHead
    End Function

    ''' <summary>
    ''' Keeps records whose SECTIONREF matches and that have a non-negative STAR_CHAIN. A missing
    ''' STAR_CHAIN is forced to -1 and so dropped. Each kept line is prefixed with a "C" pair
    ''' holding the start chainage, so a plain string sort puts the lines in chainage order.
    ''' dLastChn returns the largest END_CHAIN among the kept records, or 0 if none is kept.
    ''' </summary>
    Private Function ExtractAndSort(sLines As List(Of String), sWantedSectionRef As String, ByRef dLastChn As Double) As List(Of String)
        Dim result As New List(Of String)
        dLastChn = 0
        For Each sLine In sLines
            Dim sSectionRef = pelritoUtils.ExtractJSONfield("SECTIONREF", sLine)
            If sSectionRef <> sWantedSectionRef Then
                Continue For
            End If
            Dim sStarchain = pelritoUtils.ExtractJSONfield("STAR_CHAIN", sLine)
            Dim dStartChain = pelritoUtils.ToDouble(sStarchain)
            Dim sEndchain = pelritoUtils.ExtractJSONfield("END_CHAIN", sLine)
            Dim dEndChain = pelritoUtils.ToDouble(sEndchain)
            If sStarchain = "" Then
                dStartChain = -1
            End If
            If dStartChain < 0 Then
                'skip items with no chainage value
                Continue For
            End If
            ' The fixed "000000.000" width makes string order match numeric order: 5.2 gives
            ' "000005.200", which sorts before 120 as "000120.000". This holds for chainages below
            ' 1,000,000. Substring(1) drops the line's opening brace so that the new pair becomes
            ' the first member of the object.
            Dim sNewLine = "{" & pelritoUtils.mkJSONpair("C", dStartChain.ToString("000000.000")) & "," & sLine.Substring(1)
            result.Add(sNewLine)
            If dEndChain > dLastChn Then
                dLastChn = dEndChain
            End If
        Next
        result.Sort()
        Return result
    End Function
    ''' <summary>
    ''' Selects records that overlap the segment. A record is kept if it starts in [dFrom, dTo),
    ''' ends in (dFrom, dTo], or spans the whole segment. For segment 20–40, a record from 10 to 25
    ''' is kept, but 40–50 and 15–20 are not.
    ''' </summary>
    Private Function ExtractElementsInSegment(sLines As List(Of String), dFrom As Double, dTo As Double) As List(Of String)
        'segment dFrom->dTo
        Dim result As New List(Of String)
        For Each sLine In sLines
            Dim sStarchain = pelritoUtils.ExtractJSONfield("STAR_CHAIN", sLine)
            Dim dStartChain = pelritoUtils.ToDouble(sStarchain)
            Dim sEndchain = pelritoUtils.ExtractJSONfield("END_CHAIN", sLine)
            Dim dEndChain = pelritoUtils.ToDouble(sEndchain)
            ' An END_CHAIN of 0 makes the record a point at its start chainage, so a point at 20
            ' falls inside a segment that starts at 20.
            If dEndChain = 0 Then
                dEndChain = dStartChain
            End If
            Dim bAdd As Boolean = False
            If dStartChain >= dFrom And dStartChain < dTo Then
                bAdd = True
            End If
            If dEndChain > dFrom And dEndChain <= dTo Then
                bAdd = True
            End If
            If dStartChain < dFrom And dEndChain >= dTo Then
                bAdd = True
            End If
            If bAdd Then
                result.Add(sLine)
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Builds the observation values for a defect. Codes not listed return the "*******"
    ''' placeholder.
    ''' </summary>
    Private Function mkObsLine(sDefectCode As String, iLenOfDefectInSegment As Integer, sWidth As String) As String
        Dim sObs = "*******"
        Select Case sDefectCode
            Case "BUTS"
                sObs = "15,1,,"
            Case "BFRN", "BCRN", "BLSS"
                'area types using num treads as value 
                Dim dArea = iLenOfDefectInSegment * pelritoUtils.ToDouble(sWidth)
                If dArea < 1 Then
                    dArea = 1
                End If
                sObs = "1,," & dArea.ToString("0") & ",V"
            Case "BCRW"
                sObs = "2," & "," & iLenOfDefectInSegment.ToString("0") & ",V"
            Case "BTC2" 'full width equiv
                sObs = "4,,1,V"
        End Select

        Return sObs
    End Function
    ''' <summary>
    ''' A code is a non-defect if it matches one of the listed codes exactly or ends with one of
    ''' four suffixes. For example, "KBTS" qualifies because of "BTS". The FTS suffix also makes a
    ''' code count as an area code.
    ''' </summary>
    Private Function isNonDefectCode(sDefectCode As String) As Boolean
        Select Case sDefectCode
            Case "BUTS", "KNUS", "NNDE", "AUTS"
                Return True
        End Select
        If sDefectCode.EndsWith("BTS") Then
            Return True
        End If
        If sDefectCode.EndsWith("KTS") Then
            Return True
        End If
        If sDefectCode.EndsWith("CTS") Then
            Return True
        End If
        If sDefectCode.EndsWith("FTS") Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Matches exact codes or the listed suffixes. Several of these codes, such as "BNAS", "KNNA"
    ''' and "ANAS", are also reported as linear by isLinearDefectCode.
    ''' </summary>
    Private Function isNonAssessed(sDefectCode As String) As Boolean
        Select Case sDefectCode
            Case "BNAS", "KNNA", "NNOA", "ANAS"
                Return True
        End Select
        If sDefectCode.EndsWith("BNA") Then
            Return True
        End If
        If sDefectCode.EndsWith("KNA") Then
            Return True
        End If
        If sDefectCode.EndsWith("CAN") Then
            Return True
        End If
        If sDefectCode.EndsWith("FNA") Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' The exact-code Select runs before the suffix tests, so "KBMS" returns False here even though
    ''' it ends with "BMS", which would otherwise match.
    ''' </summary>
    Private Function isAraeaDefectCode(sDefectCode As String) As Boolean
        Select Case sDefectCode
            Case "BFRN", "BCRN", "BLSS"
                Return True
            Case "BCRJ", "BCHN", "BCHJ", "BFRJ", "BFAJ", "BFAN"
                Return True
            Case "BLMS", "KSBD", "KBMD", "KDMB", "KMIF"
                Return True
            Case "NMUC", "NSFJ", "NSFN", "NGST", "NSET", "NCIK", "NTEX", "NDSD", "NPAT"
                Return True
            Case "KBMS" ' BP10093 3d black toe towarning flag
                Return False
        End Select
        If sDefectCode.EndsWith("FTS") Then
            Return True
        End If
        If sDefectCode.EndsWith("BCJ") Then
            Return True
        End If
        If sDefectCode.EndsWith("BCN") Then
            Return True
        End If
        If sDefectCode.EndsWith("BFJ") Then
            Return True
        End If
        If sDefectCode.EndsWith("BFN") Then
            Return True
        End If
        If sDefectCode.EndsWith("BSS") Then
            Return True
        End If
        If sDefectCode.EndsWith("BMS") Then
            Return True
        End If
        If sDefectCode.EndsWith("KMB") Then
            Return True
        End If
        If sDefectCode.EndsWith("KCB") Then
            Return True
        End If
        If sDefectCode.EndsWith("KDB") Then
            Return True
        End If
        If sDefectCode.EndsWith("KMF") Then
            Return True
        End If
        If sDefectCode.EndsWith("CCJ") Then
            Return True
        End If
        If sDefectCode.EndsWith("CCN") Then
            Return True
        End If
        If sDefectCode.EndsWith("CFJ") Then
            Return True
        End If
        If sDefectCode.EndsWith("CFN") Then
            Return True
        End If
        If sDefectCode.EndsWith("CDD") Then
            Return True
        End If
        If sDefectCode.EndsWith("CMS") Then
            Return True
        End If
        If sDefectCode.EndsWith("FCF") Then
            Return True
        End If
        If sDefectCode.EndsWith("FDF") Then
            Return True
        End If
        If sDefectCode.EndsWith("FLF") Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Suffix tests come before the last Select, so "KBMS" is linear here while isAraeaDefectCode
    ''' rejects it.
    ''' </summary>
    Private Function isLinearDefectCode(sDefectCode As String) As Boolean
        Select Case sDefectCode
            Case "BCRW"
                Return True
            Case "BRUT", "BLE1", "BLE2", "BRE1", "BRE2", "BNAS"
                Return True
            Case "KNNA"
                Return True
            Case "NLFU", "NLJJ", "NLJN", "NLJK", "NLDS", "NECR"
                Return True
        End Select
        If sDefectCode.EndsWith("BTR") Then
            Return True
        End If
        If sDefectCode.EndsWith("BTS") Then
            Return True
        End If
        If sDefectCode.EndsWith("BNA") Then
            Return True
        End If
        If sDefectCode.EndsWith("KTR") Then
            Return True
        End If
        If sDefectCode.EndsWith("KNA") Then
            Return True
        End If
        If sDefectCode.EndsWith("CTR") Then
            Return True
        End If
        If sDefectCode.EndsWith("CAN") Then
            Return True
        End If
        If sDefectCode.EndsWith("FTR") Then
            Return True
        End If
        If sDefectCode.EndsWith("FNA") Then
            Return True
        End If
        Select Case sDefectCode
            Case "KBDN", "KBMS", "KBIU"
                Return True
            Case "ANAS"
                Return True
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Exact matches only, with no suffix rules.
    ''' </summary>
    Private Function isTraversePointDefectCode(sDefectCode As String) As Boolean
        Select Case sDefectCode
            Case "NDES", "NJSJ", "NJSN", "NFAU", "NJCK"
                Return True
        End Select
        Return False
    End Function
    ''' <summary>
    ''' BTC1 and BTC2 are both point codes and, in isFullWidthEquivNeeded, full-width-equivalent
    ''' codes.
    ''' </summary>
    Private Function isPointDefectCode(sDefectCode As String) As Boolean
        Select Case sDefectCode
            Case "BTC1", "BTC2"
                Return True
        End Select
        If sDefectCode.EndsWith("BSP") Then
            Return True
        End If
        If sDefectCode.EndsWith("KSP") Then
            Return True
        End If
        If sDefectCode.EndsWith("CSP") Then
            Return True
        End If
        If sDefectCode.EndsWith("FSP") Then
            Return True
        End If
        Return False
    End Function
    Private Function isFullWidthEquivNeeded(sDefectCode As String) As Boolean
        Select Case sDefectCode
            Case "BTC1", "BTC2"
                Return True
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Returns 3 when no Carriageway_Polygon on this XSP has both STAR_CHAIN and WIDTH. Otherwise
    ''' the last matching line in list order that starts at or before dRunChn wins, so the list
    ''' needs to be in chainage order. For example, polygons at 0 (width 3.5) and 100 (width 6.0)
    ''' give 6.0 at chainage 150 and 3.5 at chainage 50.
    ''' </summary>
    Private Function CalcCarriagewayWidth(dRunChn As Double, sDefectXSPToProcess As String, sLines As List(Of String)) As Double
        Dim result As Double = 3 'default if unknown
        For Each sLine In sLines
            Dim sClass = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            Dim sXSP = pelritoUtils.ExtractJSONfield("XSP", sLine)

            ' Class and XSP have to match the given strings exactly for a polygon to count.
            If sClass = "Carriageway_Polygon" And sXSP = sDefectXSPToProcess Then
                Dim sChain = pelritoUtils.ExtractJSONfield("STAR_CHAIN", sLine)
                Dim sWidth = pelritoUtils.ExtractJSONfield("WIDTH", sLine)
                If sChain <> "" And sWidth <> "" Then
                    If pelritoUtils.ToDouble(sChain) <= dRunChn Then
                        result = pelritoUtils.ToDouble(sWidth)
                    End If
                End If
            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' Counts defects whose XSP equals sXSP, ignoring any record with an empty "CODE" field. The
    ''' key is upper-case "CODE", unlike the "Code" key read in ConvertJFLtoMXINP.
    ''' </summary>
    Private Function CountOnSection(sXSP As String, sDefects As List(Of String)) As Integer
        Dim result As Integer = 0
        For Each sDefect In sDefects
            Dim sCode = pelritoUtils.ExtractJSONfield("CODE", sDefect)
            If sCode = "" Then
                Continue For
            Else
                Dim sXSPDefect = pelritoUtils.ExtractJSONfield("XSP", sDefect)
                If sXSPDefect = sXSP Then
                    result += 1
                End If
            End If
        Next
        Return result
    End Function

End Class
