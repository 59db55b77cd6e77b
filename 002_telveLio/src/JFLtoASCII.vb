' Turns tab-delimited job sheets into JFL files in which each line is one JSON object of class
' JobStatus with geometry POINT(0 0), and holds the option fields and text and geometry helpers
' that the partial class shares. Both converters first get a project number from GenProjectNumber,
' which reads and appends a ProjectNumbers.TXT cache in a folder above the output file, so a sheet
' name maps to the same number on every run. The weekly converter reads a summary section and then
' a DAY section, where each row with a division emits one job dated through AddDayDescriptor.
' ProcessLatLngGeom passes in-range lat/lng coordinates through quickLatLngtoEN, and RemoveQuotes
' flattens quoted CSV fields so a plain comma split still works.
Option Strict Off
Option Explicit On

Imports fenveNia
Imports Ionic.Zip
Imports pelrito.pelritoPostGIS
Imports Microsoft.WindowsAzure.Storage.Table

Partial Public Class JFLtoASCII

    Public Event eProgress As eProgressEventHandler
    ''' <summary>
    ''' Progress messages reach listeners only by raising eProgress through this wrapper, each as a
    ''' plain string.
    ''' </summary>
    Private Sub AddProgress(ByVal sMsg As String)
        RaiseEvent eProgress(sMsg)
    End Sub

    Private _myExportHelper As New ExportHelper

    ''' <summary>
    ''' These option fields start from the defaults given here, and none of the methods in this file
    ''' reads them.
    ''' </summary>
    Private _bEportHyperLinks As Boolean = False
    Private _sDelimiter As String = ","
    Private _FoidField As String
    Private _sDefaultClass As String
    Private _iDXFLayeringMode As Integer
    Private _dDXFTextHeight As Double
    Private _sConversionWarning As String = ""
    Private _iNullCoordPointsEncountered As Integer = 0
    Private _gLineWalking As Boolean = False
    Private _gRoadRating As Boolean = False
    Private _dDXFRotation As Double = 0.0
    Private _bCommitLookups As Boolean = True
    Private _bISESB As Boolean = False
    Private _bIncludeFieldNames As Boolean = False
    Private _bIncludeNodeLayer As Boolean = True
    Private _iDXFPointAnnoStyle As Integer = 2
    Private _bIgnoreDXFText As Boolean = False
    Private _bAPPENDDXFGEOMTYPE As Boolean = False
    Private _sCSVImportSectionName As String = ""
    Private _bIsRenbeRia As Boolean = False
    Private _bExportToFormSpec As Boolean = False
    Private _bUseSingleCADLayer As Boolean = False
    Private _bRemoveCSVFeildNameSpaces As Boolean = False
    Private _bRemove2DLayerPrefix As Boolean = False
    Private _bIgnoreDXFFill As Boolean = False
    Private _bDuplicateFOIDonImport As Boolean = True
    Private _sFoidCompanyPrefix As String = ""
    Private _sDXFTextDelim As String = " "
    Private _gColourByEntity As Boolean = False
    Private _b3DCSVExport As Boolean = True
    Private _bReverseCSVLatLng As Boolean = False
    Private _bReallySafeConvert As Boolean = True
    Private _bForceReProXYZ As Boolean = False
    Private _bAutoConvertLatLng As Boolean = True
    Private _bMaintainLatLng As Boolean = False
    Private _sMasterDXFSettings As String = ""
    Private _sMasterDXFSettingsContent As String = ""
    Private _bDXFExportBlocks As Boolean = False
    ''' <summary>
    ''' DXF template defaults are bare file names with no folder part.
    ''' </summary>
    Private _sDXFMainTemplate As String = "template.dxf"
    Private _sDXFPointTemplate As String = "point.dxf"
    Private _sDXFPolyTemplate As String = "polyline.dxf"
    Private _sDXFVertexTemplate As String = "vertex.dxf"
    Private _sDXFLayerTemplate As String = "layer.dxf"
    Private _sDXFTextTemplate As String = "text.dxf"
    Private _sDXFDimTemplate As String = "dimension.dxf"
    Private _sDXFAnnotationSettingFile As String = ""
    Private _sDXFAnnotationSettings As String = ""
    Private _sCSVCameraProject As String = ""
    Private _portalKMZ As Boolean = False

    ''' <summary>
    ''' Shifts a week-start date forward by the weekday named in sDay, so a date plus "WEDNESDAY"
    ''' returns the date two days later as dd/MMM/yyyy.
    ''' </summary>
    Private Function AddDayDescriptor(ByVal sDate As Object, ByVal sDay As Object) As String
        Dim idayinc As Integer = 0
        ' Matching is exact and case-sensitive, so a lower-case or unknown day name keeps the
        ' offset at 0 and returns the start date itself.
        Select Case sDay
            Case "MONDAY" : idayinc = 0
            Case "TUESDAY" : idayinc = 1
            Case "WEDNESDAY" : idayinc = 2
            Case "THURSDAY" : idayinc = 3
            Case "FRIDAY" : idayinc = 4
            Case "SATURDAY" : idayinc = 5
            Case "SUNDAY" : idayinc = 6
        End Select

        Dim d As Date = ToDate(CStr(sDate))
        d = d.AddDays(idayinc)
        Dim s As String

        s = d.ToString("dd/MMM/yyyy")

        Return s

    End Function

    ''' <summary>
    ''' Keeps the text before the first digit, trims it and falls back to "Unknown", so "Lead 2"
    ''' gives "Lead" and "3 crew" gives "Unknown".
    ''' </summary>
    Private Function CleanGPXFieldName(ByVal sName As String) As String
        Dim l As Integer = sName.Length
        Dim sRet As String = sName

        For i As Integer = 0 To l - 1
            ' Option Strict Off lets the one-character string convert straight to a Char here.
            Dim c As Char = sName.Substring(i, 1)
            If Char.IsDigit(c) Then
                sRet = sName.Substring(0, i)
                Exit For
            End If
        Next

        sRet = sRet.Trim()
        If sRet = "" Then
            sRet = "Unknown"
        End If

        Return sRet

    End Function

    ''' <summary>
    ''' Returns a stable number for a sheet name by looking it up in ProjectNumbers.TXT under
    ''' sUploadFolder, or by appending the name with one more than the highest number already
    ''' stored.
    ''' </summary>
    Private Function GenProjectNumber(ByVal sUploadFolder As String, ByVal sXLSname As String) As String
        Dim sPNCache As String = sUploadFolder & "\ProjectNumbers.TXT"

        ' Any \DaldaRixLOCAL segment is rewritten to \DaldaRix, so both folder trees read and
        ' append the same ProjectNumbers.TXT.
        sPNCache = sPNCache.Replace("\DaldaRixLOCAL", "\DaldaRix")

        logtofile("Reading ProjectNumbers " & sPNCache)

        Dim iHighest As Integer = 0
        Dim bNew As Boolean = True

        ' Everything from " Ver" onward is dropped, so "Job Ver2" and "Job Ver3" share the number
        ' stored under "Job".
        Dim idotver As Integer = sXLSname.IndexOf(" Ver")
        If idotver > -1 Then
            sXLSname = sXLSname.Substring(0, idotver)
        End If

        If System.IO.File.Exists(sPNCache) Then
            Dim sLines() As String = System.IO.File.ReadAllLines(sPNCache)
            For Each sLine As String In sLines
                ' A matching name returns its stored number at once, and the Integer is converted
                ' implicitly to the String return type.
                Dim iPN As Integer = getCSVFieldI(1, sLine, ",")
                If sXLSname = getCSVField(0, sLine, ",") Then
                    logtofile("Found match ProjectNum " & iPN)
                    Return iPN
                Else
                    ' Non-matching lines only raise the running maximum, so with stored numbers
                    ' 20001 and 20004 a new name gets 20005.
                    If iPN > iHighest And bNew Then
                        iHighest = iPN
                    End If
                End If
            Next
        Else
            ' With no cache file the count starts at 20000, so the first name ever stored gets
            ' 20001, while an existing but empty file starts from 0 and gives 1.
            iHighest = 20000
            bNew = True
        End If

        If bNew Then
            iHighest += 1
            logtofile("Updating ProjectNumbers " & sPNCache)
            ' Appends "name,number" so the next call for the same name finds it and returns the
            ' same number.
            System.IO.File.AppendAllText(sPNCache, sXLSname & "," & iHighest & Environment.NewLine)
        End If

        logtofile("Return ProjectNum " & iHighest)

        Return iHighest

    End Function

    ''' <summary>
    ''' Builds a single JobStatus record from a two-column label/value text file and overwrites sJFL
    ''' with it.
    ''' </summary>
    Public Sub ConvertTXTtoGARVETECJobStatusJFL(ByVal sTXT As String, ByVal sJFL As String, ByVal scompany As String, ByVal sXLSname As String)

        Dim sLines() As String = System.IO.File.ReadAllLines(sTXT)

        Dim sGeom As String = "POINT(0 0)"
        Dim sStartDate As String = ""
        Dim sSettings As String = "JOBDEFAULTS "
        Dim sUserName As String = ""
        Dim sJobDesc As String = ""

        ' The cache lives two folders above the output file here, one level higher than in
        ' ConvertTXTtoJobStatusJFL, so the two converters read different ProjectNumbers.TXT files
        ' unless the paths line up.
        Dim sProjectID As String = GenProjectNumber(System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(sJFL)), sXLSname)
        For Each sLine As String In sLines
            Dim sLabel As String = getCSVField(0, sLine, vbTab)
            Dim sVal As String = getCSVField(1, sLine, vbTab)

            If sVal <> "" Then
                ' Drops a midnight time part so a date-time cell reads as a date before ToDate
                ' parses it.
                sVal = sVal.Replace(" 00:00:00", "")

                If sLabel.StartsWith("Start Date") Then sStartDate = ToDate(sVal).ToString("dd-MMM-yyyy")
                If sLabel.StartsWith("Team Leader") Then sUserName = sVal
                If sLabel.StartsWith("Works Description") Then sJobDesc = sVal

                ' Each non-empty row is added with spaces stripped from its label, so "Team
                ' Leader" and value X add "TeamLeader=X+".
                sSettings &= sLabel.Replace(" ", "") & "=" & sVal & "+"
            End If
        Next

        ' Removes the trailing + so the settings string ends with the last value.
        sSettings = sSettings.Trim("+"c)

        ' If no "Start Date" row has a value, sStartDate stays empty and the _FOID ends in a bare
        ' hyphen.
        Dim sFOID As String = System.IO.Path.GetFileNameWithoutExtension(sXLSname) & "-" & sStartDate.Replace("/", "")

        Dim sTaskName As String = sFOID & "-" & sProjectID

        Dim s As String = "{"
        s &= mkJSONpair("_FOID", sFOID) & ","
        s &= mkJSONpair("_CLASS", "JobStatus") & ","
        s &= mkJSONpair("_GEOM", sGeom) & ","
        s &= mkJSONpair("TaskName", sTaskName) & ","
        s &= mkJSONpair("FieldUser", sUserName) & ","
        s &= mkJSONpair("JobStatus", "Assigned") & ","
        s &= mkJSONpair("StartDate", sStartDate) & ","
        s &= mkJSONpair("JobDesc", sJobDesc) & ","
        s &= mkJSONpair("JobSettings", sSettings) & ","
        ' Removes the trailing comma left by the last pair before closing the object.
        s = s.Trim(","c) & "}"

        ' WriteAllText replaces any existing file, so sJFL always holds exactly this one record.
        System.IO.File.WriteAllText(sJFL, s & Environment.NewLine)


    End Sub

    ''' <summary>
    ''' Reads a weekly weld sheet and writes one JobStatus JSON line per day-section row that names
    ''' a division.
    ''' </summary>
    Public Sub ConvertTXTtoJobStatusJFL(ByVal sTXT As String, ByVal sJFL As String, ByVal scompany As String, ByVal sXLSname As String)


        Dim sLines() As String = System.IO.File.ReadAllLines(sTXT)
        ' The writer is only flushed and released by the Close call after the loop.
        Dim sw As New System.IO.StreamWriter(sJFL)

        Dim sStartDate As String = ""
        Dim bDaySection As Boolean = False
        Dim sLabel As String = ""
        Dim sWeldDate As String = ""
        Dim idayr As Integer = 1

        ' The project-number cache here is in the output file's own folder.
        Dim sProjectID As String = GenProjectNumber(System.IO.Path.GetDirectoryName(sJFL), sXLSname)
        For Each sLine As String In sLines
            Dim sVal As String = ""
            ' The sheet is read in two phases: summary rows until a row whose first column is
            ' exactly "DAY", then day rows for the rest of the file.
            If Not bDaySection Then 'Weld Summary

                'get week start date
                sVal = getCSVField(15, sLine, vbTab)
                ' Only the first non-empty column-15 value is kept, so later summary rows cannot
                ' change the start date.
                If sStartDate = "" And sVal <> "" Then
                    sStartDate = sVal
                End If

                'see if its a day
                sVal = getCSVField(0, sLine, vbTab)
                ' The DAY row itself only switches the phase and is never read as a day row,
                ' because the day branch is an ElseIf.
                If sVal = "DAY" Then
                    bDaySection = True
                End If

            ElseIf bDaySection Then 'day sections

                'replace & with and or XML import gets grumpy
                sLine = sLine.Replace("&", "and")

                sLabel = getCSVField(0, sLine, vbTab)

                If sLabel <> "" Then

                    'maintain last date
                    sVal = getCSVField(1, sLine, vbTab)
                    ' Cells starting with "=" are formula text, so they are skipped and the last
                    ' real date carries on to the following rows.
                    If sVal <> "" And Not sVal.StartsWith("=") Then
                        sWeldDate = sVal
                    End If

                    Dim sDiv As String = getCSVField(2, sLine, vbTab)

                    ' Rows without a division are treated as non-job rows, and they still update
                    ' the carried date above.
                    If sDiv <> "" Then

                        Dim sMeet As String = getCSVField(3, sLine, vbTab)
                        Dim sWorkLoc As String = getCSVField(4, sLine, vbTab)
                        Dim sStart As String = getCSVField(5, sLine, vbTab)
                        Dim sEnd As String = getCSVField(6, sLine, vbTab)
                        Dim sWorks As String = getCSVField(7, sLine, vbTab)
                        Dim sNumWelds As String = getCSVField(8, sLine, vbTab)
                        Dim sIns As String = getCSVField(10, sLine, vbTab)
                        Dim sLead As String = getCSVField(11, sLine, vbTab)
                        Dim sSecond As String = getCSVField(12, sLine, vbTab)
                        Dim sProfile As String = getCSVField(13, sLine, vbTab)
                        Dim sGrade As String = getCSVField(14, sLine, vbTab)
                        Dim sType As String = getCSVField(15, sLine, vbTab)
                        Dim sStress As String = getCSVField(16, sLine, vbTab)
                        Dim sPO As String = getCSVField(17, sLine, vbTab)
                        Dim sCWC As String = getCSVField(18, sLine, vbTab)

                        'sanitize list of users for importing
                        sCWC = sCWC.Replace(",", ";")
                        ' Commas were turned into semicolons above, so the crew list splits on
                        ' ";", but only the first name is trimmed.
                        Dim suser0 As String = getCSVField(0, sCWC, ";").Trim
                        Dim suser1 As String = getCSVField(1, sCWC, ";")
                        Dim suser2 As String = getCSVField(2, sCWC, ";")

                        Dim sStressTester As String = getCSVField(19, sLine, vbTab)
                        sStressTester = sStressTester.Replace(",", ";")
                        Dim sTester As String = getCSVField(20, sLine, vbTab)

                        'build stuff...
                        Dim sProjectID2 As String = sProjectID & "-" & idayr
                        ' With project number 20005, the second emitted row gets ProjectID 20005-2
                        ' and _FOID "W" + start date + "-20005-2".
                        Dim sFOID As String = "W" & sStartDate & "-" & sProjectID2
                        Dim sGeom As String = "POINT(0 0)"
                        Dim sTaskName As String = sLead
                        sTaskName = CleanGPXFieldName(sTaskName)
                        ' The task name adds the division after a space, so rows from different
                        ' divisions are told apart in TaskName as well as by the counter.
                        Dim sWOID As String = "W" & sStartDate & " " & sDiv & "-" & sProjectID2

                        'replace funny char
                        sWorks = sWorks.Replace("&", "and")

                        ' When a value holds a space, only the second space-separated part is
                        ' kept, for example a time that follows a date part.
                        If sStart.Contains(" ") Then
                            sStart = getCSVField(1, sStart, " ")
                        End If
                        If sEnd.Contains(" ") Then
                            sEnd = getCSVField(1, sEnd, " ")
                        End If

                        ' The row label is the weekday, so the carried date is moved forward by
                        ' that day's offset to give the job's own date.
                        Dim sWeldDay As String = AddDayDescriptor(sWeldDate, sLabel)

                        ' Settings keys are joined with +, and STARTDATE is last without a
                        ' trailing + so the string needs no trim.
                        Dim sSettings As String = "JOBDEFAULTS "
                        sSettings &= "Profile=" & sProfile & "+"
                        sSettings &= "Grade=" & sGrade & "+"
                        sSettings &= "WeldType=" & sTester & "+"
                        sSettings &= "ProjectID=" & sProjectID2 & "+"
                        sSettings &= "PO=" & sPO & "+"
                        sSettings &= "PICOP=" & sLead & "+"
                        sSettings &= "TECHREP=" & sSecond & "+"
                        sSettings &= "DIV=" & sDiv & "+"
                        sSettings &= "WORKLOC=" & sWorkLoc & "+"
                        sSettings &= "MEETPOINT=" & sMeet & "+"
                        sSettings &= "WORKDESC=" & sWorks & "+"
                        sSettings &= "NUMWELDS=" & sNumWelds & "+"
                        sSettings &= "WELDINSPECTOR=" & suser0 & "+"
                        sSettings &= "LEADWELDER=" & suser1 & "+"
                        sSettings &= "SECONDWELDER=" & suser2 & "+"
                        sSettings &= "STRESSCREW=" & sStressTester & "+"
                        sSettings &= "STARTTIME=" & sStart & "+"
                        sSettings &= "ENDTIME=" & sEnd & "+"
                        sSettings &= "STARTDATE=" & sWeldDay

                        Dim sJobDesc As String = sWeldDay & " " & sMeet & " " & sWorkLoc & " " & sTester

                        Dim s As String = "{"
                        s &= mkJSONpair("_FOID", sFOID) & ","
                        s &= mkJSONpair("_CLASS", "JobStatus") & ","
                        s &= mkJSONpair("_GEOM", sGeom) & ","
                        s &= mkJSONpair("TaskName", sWOID) & ","
                        s &= mkJSONpair("Project", sProjectID) & ","
                        s &= mkJSONpair("FieldUser", suser0) & ","
                        ' OnSiteUsers keeps the whole semicolon-separated crew list, while
                        ' FieldUser takes only its first, trimmed name.
                        s &= mkJSONpair("OnSiteUsers", sCWC) & ","
                        s &= mkJSONpair("JobStatus", "Assigned") & ","
                        s &= mkJSONpair("StartDate", sWeldDay) & ","
                        s &= mkJSONpair("JobDesc", sJobDesc) & ","
                        s &= mkJSONpair("JobSettings", sSettings) & ","
                        s = s.Trim(","c) & "}"

                        sw.WriteLine(s)
                        ' The counter rises only when a job is written, so suffixes run 1, 2, 3
                        ' across emitted rows without gaps.
                        idayr += 1
                    End If

                End If
            End If

        Next

        sw.Close()

    End Sub

    ''' <summary>
    ''' Strips double quotes and turns commas inside quoted spans into semicolons, so a later comma
    ''' split sees one field per quoted value.
    ''' </summary>
    Private Function RemoveQuotes(ByVal sCSV As String) As String

        Dim bInQuote As Boolean = False

        If Not sCSV.Contains("""") Then
            Return sCSV
        End If

        Dim l As Integer = sCSV.Length

        Dim sReturn As String = ""
        For i As Integer = 0 To l - 1
            Dim s As String = sCSV.Substring(i, 1)
            ' Each quote flips the in-quote state and is dropped, so a doubled quote leaves the
            ' state unchanged and disappears from the output.
            If s = """" Then
                bInQuote = Not bInQuote
            Else
                ' For a,"b,c",d the result is a,b;c,d.
                If bInQuote And s = "," Then
                    s = ";"
                End If
                sReturn &= s
            End If
        Next

        Return sReturn

    End Function

    ''' <summary>
    ''' Converts LINESTRING and POINT WKT from lat/lng through quickLatLngtoEN, leaving coordinates
    ''' outside the range check and every other geometry type unchanged.
    ''' </summary>
    Private Function ProcessLatLngGeom(ByVal sGEOM As String) As String

        If sGEOM.StartsWith("LINESTRING") Then

            Dim lLatLngPts As New List(Of dPT3d)
            WKTtoPTS(sGEOM, lLatLngPts)
            Dim lENPts As New List(Of dPT3d)

            For Each ptLL As dPT3d In lLatLngPts

                ' A vertex is converted only if both X and Y are below 360 in magnitude, and
                ' others are dropped, so a mixed line comes back with fewer vertices.
                If Math.Abs(ptLL.X) < 360 And Math.Abs(ptLL.Y) < 360 Then

                    Dim ptEN As dPT3d = quickLatLngtoEN(New dPT3d(ToDouble(CStr(ptLL.X)), ToDouble(CStr(ptLL.Y)), ptLL.Z))
                    lENPts.Add(ptEN)

                Else

                    'bad lat lng !
                End If
            Next

            ' If no vertex passed the check, the original WKT is returned untouched rather than an
            ' empty line.
            If lENPts.Count > 0 Then
                sGEOM = PolyLinetoWKT(lENPts, False)
            End If

        ElseIf sGEOM.StartsWith("POINT") Then

            ' The POINT text is parsed by the dPT3d constructor, and the prefix test is
            ' case-sensitive, so lower-case "point" skips this branch.
            Dim ptLL As New dPT3d(sGEOM)

            If Math.Abs(ptLL.X) < 360 And Math.Abs(ptLL.Y) < 360 Then

                Dim ptEN As dPT3d = quickLatLngtoEN(New dPT3d(ToDouble(CStr(ptLL.X)), ToDouble(CStr(ptLL.Y)), ptLL.Z))
                sGEOM = ptEN.asWKT()
            Else
                'bad lat lng !
            End If
        End If

        Return sGEOM

    End Function

    ''' <summary>
    ''' Joins company and class with a hyphen, so "X" and "Valve" give "X-Valve".
    ''' </summary>
    Private Function mkFOIDPrefix(sCompany As String, sClass As String) As String
        Dim sFOIDPrefix As String = (sCompany & "-" & sClass)
        Return sFOIDPrefix
    End Function

End Class
