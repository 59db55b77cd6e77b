''' <summary>
''' Shared helpers for files, settings, CSV and JFL (one JSON feature a line) text. The same
''' source is built into fenveNia and telveLio.
''' </summary>
Public Module pelritoUtils

#Region "Folders and files"
    ''' <summary>
    ''' The DaldaRix folder beside the program, or the folder the DALDARIX environment variable names.
    ''' </summary>
    Public Function GetMyDaldarixFolder() As String
        Dim sFolder As String = Environment.GetEnvironmentVariable("DALDARIX")
        If String.IsNullOrEmpty(sFolder) Then sFolder = getAppPath() & "\DaldaRix"
        Return sFolder
    End Function

    Public Function GetMyDaldarixFormsFolder() As String
        Return GetMyDaldarixFolder() & "\Forms"
    End Function

    ''' <summary>The form definition file of a class.</summary>
    Public Function GetFormFilePath(ByVal sClass As String) As String
        Directory.CreateDirectory(GetMyDaldarixFormsFolder())
        Return GetMyDaldarixFormsFolder() & "\" & sClass & ".JSN"
    End Function

    Public Function getAppPath() As String
        Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
    End Function

    Public Function GetTempFolder() As String
        Return Path.GetTempPath().TrimEnd("\"c, "/"c)
    End Function

    ''' <summary>Level 0 is the last part of the path, 1 the folder holding it, and so on.</summary>
    Public Function GetFolderLevel(ByVal iLevel As Integer, ByVal sPath As String) As String
        Dim sParts() As String = sPath.TrimEnd("\"c, "/"c).Split("\"c, "/"c)
        If iLevel < 0 Or iLevel >= sParts.Length Then Return ""
        Return sParts(sParts.Length - 1 - iLevel)
    End Function

    Public Function GetFileCount(ByVal sFolder As String, ByVal sWild As String) As Integer
        If Not Directory.Exists(sFolder) Then Return 0
        Return Directory.GetFiles(sFolder, sWild).Length
    End Function

    Public Function GetFileLength(ByVal sFile As String) As Long
        If Not File.Exists(sFile) Then Return 0
        Return New FileInfo(sFile).Length
    End Function

    Public Sub DeleteFile(ByVal sFile As String)
        If File.Exists(sFile) Then File.Delete(sFile)
    End Sub

    Public Sub CopyFile(ByVal sSource As String, ByVal sTarget As String)
        File.Copy(sSource, sTarget, True)
    End Sub

    ''' <summary>Moves a file to a new name, or into a folder when the target is one.</summary>
    Public Sub MoveFile(ByVal sSource As String, ByVal sTarget As String)
        If Directory.Exists(sTarget) Then sTarget = sTarget & "\" & Path.GetFileName(sSource)
        DeleteFile(sTarget)
        File.Move(sSource, sTarget)
    End Sub

    Public Sub RenameFile(ByVal sSource As String, ByVal sTarget As String)
        MoveFile(sSource, sTarget)
    End Sub

    Public Function ReadCompleteFile(ByVal sFile As String) As String
        If Not File.Exists(sFile) Then Return ""
        Return File.ReadAllText(sFile)
    End Function

    Public Function ReadAllLines(ByVal sFile As String) As List(Of String)
        Return New List(Of String)(File.ReadAllLines(sFile))
    End Function

    Public Sub WriteCompleteFile(ByVal sFile As String, ByVal sText As String)
        File.WriteAllText(sFile, sText)
    End Sub

    ''' <summary>Appends the text as a line, creating the file when missing.</summary>
    Public Sub AppendToFile(ByVal sFile As String, ByVal sText As String)
        File.AppendAllText(sFile, sText & Environment.NewLine)
    End Sub

    Public Sub logtofile(ByVal sMsg As String)
        Try
            Directory.CreateDirectory(GetMyDaldarixFolder())
            AppendToFile(GetMyDaldarixFolder() & "\log.txt", StandardDate(DateTime.Now, True) & " " & sMsg)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Logs the message, and shows it in a message box when the program has a window open;
    ''' a calling program without one gets the log alone.
    ''' </summary>
    Public Sub ShowError(ByVal sMsg As String)
        logtofile("ERROR " & sMsg)
        If System.Windows.Forms.Application.OpenForms.Count > 0 Then System.Windows.Forms.MessageBox.Show(sMsg, "Error")
    End Sub

    Public Sub pauseForSecs(ByVal dSecs As Double)
        Threading.Thread.Sleep(CInt(dSecs * 1000))
    End Sub

    ''' <summary>Starts a program with its arguments, waiting for it to end when asked.</summary>
    Public Sub StartNewApp(ByVal sApp As String, ByVal sArgs As String, ByVal bWait As Boolean, ByVal bHidden As Boolean, ByVal bMaximised As Boolean)
        Dim myInfo As New ProcessStartInfo(sApp, sArgs)
        ' Shortcuts need the shell; programs are started directly so their window can be hidden.
        myInfo.UseShellExecute = sApp.ToLower.EndsWith(".lnk")
        myInfo.CreateNoWindow = bHidden
        If bHidden Then myInfo.WindowStyle = ProcessWindowStyle.Hidden
        If bMaximised Then myInfo.WindowStyle = ProcessWindowStyle.Maximized
        Dim myProcess As Process = Process.Start(myInfo)
        If bWait And myProcess IsNot Nothing Then myProcess.WaitForExit()
    End Sub
#End Region

#Region "Settings"
    ''' <summary>NAME=value lines in the settings file of the DaldaRix folder.</summary>
    Public Function GetConfigSetting(ByVal sName As String) As String
        Return GetSetting(sName, GetMyDaldarixFolder() & "\Settings.txt")
    End Function

    Public Sub SetConfigSetting(ByVal sName As String, ByVal sValue As String)
        Dim sFile As String = GetMyDaldarixFolder() & "\Settings.txt"
        Dim lLines As New List(Of String)
        If File.Exists(sFile) Then lLines = ReadAllLines(sFile)
        For i As Integer = lLines.Count - 1 To 0 Step -1
            If lLines(i).StartsWith(sName & "=") Then lLines.RemoveAt(i)
        Next
        lLines.Add(sName & "=" & sValue)
        Directory.CreateDirectory(GetMyDaldarixFolder())
        File.WriteAllLines(sFile, lLines)
    End Sub

    ''' <summary>The value of NAME=value in the file, or the default when it is missing.</summary>
    Public Function GetSetting(ByVal sName As String, ByVal sFile As String, Optional ByVal sDefault As String = "") As String
        If Not File.Exists(sFile) Then Return sDefault
        For Each sLine As String In File.ReadAllLines(sFile)
            If sLine.StartsWith(sName & "=") Then Return sLine.Substring(sName.Length + 1)
        Next
        Return sDefault
    End Function
#End Region

#Region "Text and numbers"
    Public Function ToDouble(ByVal sVal As String) As Double
        Dim dVal As Double = 0
        Double.TryParse(sVal, NumberStyles.Float, CultureInfo.InvariantCulture, dVal)
        Return dVal
    End Function

    ''' <summary>The leading number of the text, as Val reads it ("0015L" is 15), truncated.</summary>
    Public Function ToInt(ByVal sVal As String) As Integer
        Return CInt(Math.Truncate(Val(sVal)))
    End Function

    ''' <summary>Reads day-first dates (dd/MM/yyyy) as well as ISO ones; Date.MinValue when unreadable.</summary>
    Public Function ToDate(ByVal sVal As String) As Date
        Dim dtVal As Date = Date.MinValue
        Date.TryParse(sVal, CultureInfo.GetCultureInfo("en-GB"), DateTimeStyles.None, dtVal)
        Return dtVal
    End Function

    Public Function StandardDate(ByVal dtVal As Date, ByVal bWithTime As Boolean) As String
        If bWithTime Then Return dtVal.ToString("yyyy-MM-dd HH:mm:ss")
        Return dtVal.ToString("yyyy-MM-dd")
    End Function

    Public Function isOdd(ByVal iVal As Integer) As Boolean
        Return iVal Mod 2 <> 0
    End Function

    Public Function getCharCount(ByVal sText As String, ByVal sChar As String) As Integer
        Return sText.Length - sText.Replace(sChar, "").Length
    End Function

    ''' <summary>Field iField (from 0) of a delimited line, or "" past its end.</summary>
    Public Function getCSVField(ByVal iField As Integer, ByVal sLine As String, ByVal sDelimiter As String) As String
        Dim sParts() As String = sLine.Split({sDelimiter}, StringSplitOptions.None)
        If iField < 0 Or iField >= sParts.Length Then Return ""
        Return sParts(iField)
    End Function

    Public Function getCSVFieldN(ByVal iField As Integer, ByVal sLine As String, ByVal sDelimiter As String) As Double
        Return ToDouble(getCSVField(iField, sLine, sDelimiter))
    End Function

    Public Function getCSVFieldI(ByVal iField As Integer, ByVal sLine As String, ByVal sDelimiter As String) As Integer
        Return ToInt(getCSVField(iField, sLine, sDelimiter))
    End Function

    ''' <summary>Splits a delimited line, keeping delimiters inside double quotes; quotes stay in the parts.</summary>
    Public Function SafeCSVSplit(ByVal sLine As String, ByVal sDelimiter As String) As List(Of String)
        Dim lParts As New List(Of String)
        Dim sPart As String = ""
        Dim bQuoted As Boolean = False
        For Each c As Char In sLine
            If c = """"c Then bQuoted = Not bQuoted
            If Not bQuoted And c.ToString = sDelimiter Then
                lParts.Add(sPart)
                sPart = ""
            Else
                sPart &= c
            End If
        Next
        lParts.Add(sPart)
        Return lParts
    End Function

    ''' <summary>Replaces typographic characters (curly quotes, dashes, ellipsis, hard spaces) with plain ones.</summary>
    Public Function ReplaceExtendedChars(ByVal sText As String) As String
        sText = sText.Replace(ChrW(&H2018), "'").Replace(ChrW(&H2019), "'").Replace(ChrW(&H201C), """").Replace(ChrW(&H201D), """")
        sText = sText.Replace(ChrW(&H2013), "-").Replace(ChrW(&H2014), "-").Replace(ChrW(&H2026), "...").Replace(ChrW(&HA0), " ")
        Return sText
    End Function

    ''' <summary>True when the text holds a character beyond the single-byte range.</summary>
    Public Function ContainsUnicodeCharacter(ByVal sText As String) As Boolean
        For Each c As Char In sText
            If AscW(c) > 255 Then Return True
        Next
        Return False
    End Function

    ''' <summary>A number that no FOID issued earlier on this machine has: milliseconds since 2000.</summary>
    Public Function GenerateStartingFOID() As Long
        Return CLng((DateTime.UtcNow - New DateTime(2000, 1, 1)).TotalMilliseconds)
    End Function
#End Region

#Region "JSON fields of JFL lines"
    Public Function mkJSONpair(ByVal sName As String, ByVal sValue As String) As String
        Return """" & sName & """:""" & sValue & """"
    End Function

    ''' <summary>
    ''' The header line of a JFL: the job, its user and company.
    ''' </summary>
    Public Function mkExtendedJobHeader(ByVal sJobName As String, ByVal sDescription As String, ByVal sJobType As String, ByVal sUser As String, ByVal sUserReference As String, ByVal sJobNumber As String, ByVal sCompany As String) As String
        Dim sHeader As String = "{" & mkJSONpair("name", sJobName) & "," & mkJSONpair("jobname", sJobName) & "," & mkJSONpair("description", sDescription)
        sHeader &= "," & mkJSONpair("jobtype", sJobType) & "," & mkJSONpair("fielduser", sUser) & "," & mkJSONpair("userreference", sUserReference)
        sHeader &= "," & mkJSONpair("jobnumber", sJobNumber) & "," & mkJSONpair("Company", sCompany) & "," & mkJSONpair("created", StandardDate(DateTime.Now, True))
        Return sHeader & "},"
    End Function

    ''' <summary>
    ''' Finds a field's value: where it starts (iStart) and ends (iEnd, exclusive), inside any
    ''' quotes. Keys may be quoted or bare, and may be passed with their quotes.
    ''' </summary>
    Private Function FindJSONfield(ByVal sField As String, ByVal sJSON As String, ByRef iStart As Integer, ByRef iEnd As Integer) As Boolean
        If sJSON Is Nothing Then Return False
        sField = sField.Trim(""""c)
        If sField = "" Then Return False
        Dim iPos As Integer = 0
        Do
            iPos = sJSON.IndexOf(sField, iPos, StringComparison.Ordinal)
            If iPos < 0 Then Return False
            Dim iKeyEnd As Integer = iPos + sField.Length
            Dim bQuoted As Boolean = iPos > 0 AndAlso sJSON(iPos - 1) = """"c
            If bQuoted Then iKeyEnd += 1
            If bQuoted And iKeyEnd > sJSON.Length Then Return False
            If bQuoted AndAlso sJSON(iKeyEnd - 1) <> """"c Then iPos += 1 : Continue Do
            Dim iBefore As Integer = If(bQuoted, iPos - 2, iPos - 1)
            Dim sBefore As String = If(iBefore < 0, "{", sJSON.Substring(iBefore, 1))
            Dim iColon As Integer = iKeyEnd
            Do While iColon < sJSON.Length AndAlso sJSON(iColon) = " "c
                iColon += 1
            Loop
            ' A key stands outside quoted text: an even number of unescaped quotes comes before it.
            Dim iQuotes As Integer = 0
            For i As Integer = 0 To iBefore
                If sJSON(i) = """"c AndAlso (i = 0 OrElse sJSON(i - 1) <> "\"c) Then iQuotes += 1
            Next
            If iColon < sJSON.Length AndAlso sJSON(iColon) = ":"c AndAlso "{, ".Contains(sBefore) AndAlso Not isOdd(iQuotes) Then
                iStart = iColon + 1
                Do While iStart < sJSON.Length AndAlso sJSON(iStart) = " "c
                    iStart += 1
                Loop
                If iStart < sJSON.Length AndAlso sJSON(iStart) = """"c Then
                    iStart += 1
                    iEnd = iStart
                    Do While iEnd < sJSON.Length AndAlso sJSON(iEnd) <> """"c
                        If sJSON(iEnd) = "\"c Then iEnd += 1
                        iEnd += 1
                    Loop
                    If iEnd > sJSON.Length Then iEnd = sJSON.Length
                Else
                    ' Bare values: numbers, true/false, or a bracketed list or object.
                    iEnd = iStart
                    Dim iDepth As Integer = 0
                    Do While iEnd < sJSON.Length
                        Dim c As Char = sJSON(iEnd)
                        If c = "["c Or c = "{"c Then iDepth += 1
                        If c = "]"c Or c = "}"c Then
                            If iDepth = 0 Then Exit Do
                            iDepth -= 1
                        End If
                        If c = ","c And iDepth = 0 Then Exit Do
                        iEnd += 1
                    Loop
                End If
                Return True
            End If
            iPos += 1
        Loop
    End Function

    ''' <summary>The value of a field of a JSON line, or "" when the line lacks it.</summary>
    Public Function ExtractJSONfield(ByVal sField As String, ByVal sJSON As String) As String
        Dim iStart, iEnd As Integer
        If Not FindJSONfield(sField, sJSON, iStart, iEnd) Then Return ""
        Return sJSON.Substring(iStart, iEnd - iStart).Trim
    End Function

    ''' <summary>Replaces the value of a field the line holds; a line without it comes back as it was.</summary>
    Public Function ReplaceJSONfield(ByVal sField As String, ByVal sValue As String, ByVal sJSON As String) As String
        Dim iStart, iEnd As Integer
        If Not FindJSONfield(sField, sJSON, iStart, iEnd) Then Return sJSON
        Return sJSON.Substring(0, iStart) & sValue & sJSON.Substring(iEnd)
    End Function

    ''' <summary>Replaces the value of a field, or adds the field after the last one when the line lacks it.</summary>
    Public Function UpdateJSONField(ByVal sField As String, ByVal sValue As String, ByVal sJSON As String) As String
        Dim iStart, iEnd As Integer
        If FindJSONfield(sField, sJSON, iStart, iEnd) Then Return ReplaceJSONfield(sField, sValue, sJSON)
        Dim iClose As Integer = sJSON.LastIndexOf("}")
        If iClose < 0 Then Return sJSON
        Dim sBody As String = sJSON.Substring(0, iClose).TrimEnd
        Dim sComma As String = If(sBody.EndsWith("{") Or sBody.EndsWith(","), "", ",")
        Return sBody & sComma & mkJSONpair(sField.Trim(""""c), sValue) & sJSON.Substring(iClose)
    End Function

    ''' <summary>The names of the fields of a JSON line, in order.</summary>
    Public Function ExtractJSONFieldNames(ByVal sJSON As String) As List(Of String)
        Dim lNames As New List(Of String)
        Dim iPos As Integer = sJSON.IndexOf("{") + 1
        Do While iPos > 0 And iPos < sJSON.Length
            Dim iColon As Integer = sJSON.IndexOf(":", iPos)
            If iColon < 0 Then Exit Do
            Dim sName As String = sJSON.Substring(iPos, iColon - iPos).Trim.Trim(""""c)
            If sName <> "" Then lNames.Add(sName)
            Dim iStart, iEnd As Integer
            If Not FindJSONfield(sName, sJSON.Substring(iPos - 1), iStart, iEnd) Then Exit Do
            iPos = sJSON.IndexOf(",", iPos - 1 + iEnd) + 1
        Loop
        Return lNames
    End Function
#End Region

End Module
