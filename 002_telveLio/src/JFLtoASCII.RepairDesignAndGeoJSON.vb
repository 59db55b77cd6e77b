Imports fenveNia
Imports fenveNia.kmtMaths
Imports kmxImportExport1
Imports Ionic.Zip
Imports kmt.kmtPostGIS

Partial Public Class JFLtoASCII




    Public Delegate Sub eProgressEventHandler(sMSG As String)


    ''' <summary>
    ''' Samples ptsSegment every dInterval at dOffset and appends the points to ptsTotal. A start
    ''' point 0.01 in is added only when ptsTotal is empty, so a joined line has one start. Every
    ''' call adds an end point 0.01 short of the end. Example: a 35 m segment at interval 10 gives
    ''' 0.01 (first call only), 10, 20, 30 and 34.99. A segment shorter than dInterval adds only its
    ''' end point.
    ''' </summary>
    Private Function AppendSegmentsAtOffset(ptsTotal As List(Of kmtMaths.dPT3d), ptsSegment As List(Of kmtMaths.dPT3d), dInterval As Double, dOffset As Double) As Integer

        Dim TotalLength As Double = CalcTotalLength(ptsSegment, False)
        Dim ptXY As dPT3d
        Dim ptEndXY As dPT3d

        If ptsTotal.Count = 0 Then
            ptXY = CalcXYDownLine(ptsSegment, 0.01, dOffset)
            ptsTotal.Add(ptXY)
        End If

        Dim dLen As Double = dInterval
        While dLen < TotalLength
            ptXY = CalcXYDownLine(ptsSegment, dLen, dOffset)
            ptsTotal.Add(ptXY)
            dLen = dLen + dInterval
        End While

        ptEndXY = CalcXYDownLine(ptsSegment, TotalLength - 0.01, dOffset)
        ptsTotal.Add(ptEndXY)

    End Function

    Private Function ReadableDate(d As Date) As String
        ' MMM follows the current culture, so month abbreviations can differ between machines.
        Return d.ToString("ddMMMyyyy")
    End Function
    ''' <summary>
    ''' True only when the company starts with HE- (case-sensitive) and the JFL has at least one
    ''' RepairDesign class.
    ''' </summary>
    Private Function JFLNeedsValidation(scompany As String, sJFL As String) As Boolean
        'ช่วง fwd validation ให้ทำเฉพาะ HE -> reducng noise
        If Not scompany.StartsWith("HE-") Then Return False

        'Validate MCC ที่มี repair design เสมอ
        Dim BNeedsValidation = False
        Dim lclasses = _myExportHelper.ExtractClassList(sJFL)
        For Each cs In lclasses
            If cs.sClass = "RepairDesign" Then BNeedsValidation = True
        Next

        Return BNeedsValidation
    End Function
    Private Function ExtractFullListOfOptions(sJSNLine As String)
        Return kmtUtils.ExtractJSONfield("ListEntries", sJSNLine)   'at this point we are working with text inmemory
    End Function

    ''' <summary>
    ''' Returns True when no form spec exists for the company and class, so unknown classes pass.
    ''' Only mandatory List fields are checked, and an empty value passes. Every bad field is
    ''' written to the report, rather than stopping at the first.
    ''' </summary>
    Private Function ValidateFeature(scompany As String, sClass As String, sLine As String, sValidationReport As String)
        Dim sTargetFormSpecJSN As String = "c:\daldarix\masterconsoledata\" & scompany & " DaldaRix\forms\" & sClass & ".JSN"
        ' The MASTERCONSOLEDATA setting names a folder to use in place of c:\daldarix\masterconsoledata
        ' (drive letters do not map under Mono); unset, the path above stands.
        Dim sMasterConsoleData As String = kmtUtils.GetConfigSetting("MASTERCONSOLEDATA")
        If sMasterConsoleData <> "" Then sTargetFormSpecJSN = sMasterConsoleData & "\" & scompany & " DaldaRix\forms\" & sClass & ".JSN"

        If Not IO.File.Exists(sTargetFormSpecJSN) Then Return True

        Dim lIOClassDef() As String = IO.File.ReadAllLines(sTargetFormSpecJSN)
        Dim BValidFile As Boolean = True

        Dim sFOID As String = kmtUtils.ExtractJSONfield("_FOID", sLine)

        For Each sFieldDef As String In lIOClassDef
            Dim sFieldName As String = kmtUtils.ExtractJSONfield("FieldName", sFieldDef)
            Dim sFieldType As String = kmtUtils.ExtractJSONfield("FieldType", sFieldDef)
            Dim sMandatory As String = kmtUtils.ExtractJSONfield("Mandatory", sFieldDef)

            ' Mandatory must be exactly the text True.
            If sFieldType = "List" And sMandatory = "True" Then
                Dim sListEntries As String = ExtractFullListOfOptions(sFieldDef)

                Dim sFieldVal As String = kmtUtils.ExtractJSONfield(sFieldName, sLine)
                If sFieldVal <> "" Then
                    ' Membership is tested as a substring of the raw ListEntries text.
                    If Not sListEntries.Contains(sFieldVal) Then
                        kmtUtils.AppendToFile(sValidationReport, "FOID:" & sFOID & " Field:" & sFieldName & " InvalidVal:" & sFieldVal)
                        BValidFile = False
                    End If
                End If
            End If

        Next


        Return BValidFile
    End Function

    ''' <summary>
    ''' Moves the file to .validating while checking and moves it back only if every RepairDesign
    ''' feature passes. On failure the JFL stays as .validating, and the errors are in the .report
    ''' file beside it. When no validation is needed, returns True without touching the file.
    ''' </summary>
    Public Function ValidateJFLSchema(scompany As String, sFinaJFL As String) As Boolean

        'Skip validation if only there is no data corrupting value    ! Very importnatn optimisation 
        'Assume bad data only going to be an issue of RepairDesign
        If Not JFLNeedsValidation(scompany, sFinaJFL) Then Return True

        'drop to local
        Dim sEditable As String = System.IO.Path.ChangeExtension(sFinaJFL, ".validating")
        ' Removes a leftover from an earlier failed run so the rename target is free.
        kmtUtils.DeleteFile(sEditable)
        kmtUtils.RenameFile(sFinaJFL, sEditable)


        'report file will record all the downlaoded data in memmory
        '   report file will be deleted if no errors found and this needs checking by the job monitor
        Dim sReportFile As String = System.IO.Path.ChangeExtension(sFinaJFL, ".report")
        ' The report is appended to, so any old one is removed first to keep errors from earlier
        ' runs out of it.
        kmtUtils.DeleteFile(sReportFile)


        Dim lIOData() As String = IO.File.ReadAllLines(sEditable)
        Dim BValidFile As Boolean = True

        '   going forwars JFL file will only have 1 class of features
        For Each sJSN As String In lIOData
            Dim sClass As String = kmtUtils.ExtractJSONfield("_CLASS", sJSN)
            If sClass = "RepairDesign" Then
                If Not ValidateFeature(scompany, sClass, sJSN, sReportFile) Then
                    BValidFile = False
                End If
            End If
        Next

        If Not BValidFile Then
            Return False

        Else
            'rename the temp valideiing file back to the orginal name
            kmtUtils.RenameFile(sEditable, sFinaJFL)
            Return True

        End If
    End Function


    ''' <summary>
    ''' Reads every tab-separated schedule beside sXLS and writes one JFL per scheme. On entry
    ''' sTargetJFL only supplies the output folder; on return it holds the last file written.
    ''' Returns False only when the CSVs folder is missing; every other outcome, including failed
    ''' validation, returns True.
    ''' </summary>
    Public Function Convert1DRepairDesignToJFL(sCompany As String, sXLS As String, ByRef sTargetJFL As String, sNetworkJFL As String) As Boolean
        '   only 1 worksheet ever 
        Dim sCSVDirectory As String = System.IO.Path.GetDirectoryName(sXLS) & "\CSVs"
        If Not IO.Directory.Exists(sCSVDirectory) Then Return False

        ' Only .TXT files in a CSVs folder beside the workbook are read; the workbook itself is
        ' never opened.
        Dim sCSVs() As String = IO.Directory.GetFiles(sCSVDirectory, "*.TXT")

        Dim lNetworkData() As String = IO.File.ReadAllLines(sNetworkJFL)
        Dim sLastSegment As String = ""
        Dim iosteam As IO.StreamWriter = Nothing


        Dim sThisContractor As String = ""
        Dim sThisSchemeName As String = ""
        Dim bValidConversion As Boolean = False
        Dim sDirection As String = ""


        Dim bPavementTypeLayout As Boolean = False
        For Each sCSV As String In sCSVs
            ' Matched against the full path, with a space on each side of copy.
            If sCSV.Contains(" copy ") Then
                Continue For   'some are copied weird windows file name
            End If

            ' These defaults are reset for every file, so a header row only remaps the columns of
            ' its own file.
            Dim i_ChainageIndex As Integer = 1
            Dim i_LaneIndex As Integer = 2
            Dim i_PostionIndex As Integer = 3
            Dim i_DefectTypeIndex As Integer = 4
            Dim i_SeverityIndex As Integer = 5
            Dim i_CommentsIndex As Integer = 6
            Dim i_RepStrategyIndex As Integer = 7
            Dim i_LengthIndex As Integer = 8
            Dim i_WidthIndex As Integer = 9
            Dim i_DepthIndex As Integer = 10

            Dim bTransMode As Boolean = False
            bPavementTypeLayout = False
            'handle regional variation with NB/SB headers
            '   
            '                   NORTHBOUND JUNCTION REPAIR SCHEDULE - LOT 6

            'Round 10 bring in white label contractors to reduce cost. 
            '   Need to backout contractor name from CSV name
            Dim lData() As String = System.IO.File.ReadAllLines(sCSV)

            'NB/SB
            If (sCSV.Contains("NB") Or sCSV.Contains("Northbound")) Then
                sDirection = "NB"
            ElseIf (sCSV.Contains("SB") Or sCSV.Contains("Southbound")) Then
                sDirection = "SB"
            Else
                sDirection = ""
            End If

            ' Rows are recognised by their first column. Scheme, contractor, document reference
            ' and column-header rows only set state. Any other row with a slash in the first
            ' column is a repair.
            For Each sLine As String In lData
                '   scheme = row 1 column 
                Dim sIDentifier As String = kmtUtils.getCSVField(0, sLine, vbTab)

                ' A scheme row closes and validates the previous JFL, then starts a new one named
                ' after the scheme, the direction and today's date. StreamWriter overwrites, so a
                ' scheme that repeats with the same direction on the same day replaces the earlier
                ' file.
                If sIDentifier.Contains("Scheme Name") Or sIDentifier.StartsWith("Scheme:") Then
                    '   major section split
                    If Not iosteam Is Nothing Then
                        iosteam.Close()
                        ValidateJFLSchema(sCompany, sTargetJFL) 'final stage of JFL creation
                        bValidConversion = False
                    End If

                    '   on the other hand might be the same scheme but the other direcition - dont write a duplciate header
                    If Not (bValidConversion) Then
                        'if there is a header tag skip
                        sThisSchemeName = kmtUtils.getCSVField(1, sLine, vbTab)
                        If sThisSchemeName = "" Then
                            sThisSchemeName = kmtUtils.getCSVField(1, sIDentifier, ":").Trim
                        End If

                        Dim sJobName As String = sThisSchemeName & "-" & ReadableDate(Now)
                        Dim sFileTitle As String = sThisSchemeName & "-" & sDirection & "-" & ReadableDate(Now)
                        sTargetJFL = IO.Path.GetDirectoryName(sTargetJFL) & "\" & sFileTitle.Replace("/", "-").Replace("\", "-").Replace(":", "-") & ".JFL"
                        iosteam = New IO.StreamWriter(sTargetJFL)

                        ' Only the job name in the header is escaped; the file name has its slashes,
                        ' backslashes and colons replaced by dashes so it stays in the output folder.
                        sJobName = sJobName.Replace("&", "%26").Trim

                        Dim sHeader As String = ExportHelper.mkJobHeader(sJobName, "1D Design", sCompany)
                        iosteam.WriteLine(sHeader)

                        bValidConversion = True
                    End If

                ElseIf sIDentifier.Contains("Contractor") Then
                    'if there is a header tag skip
                    sThisContractor = kmtUtils.getCSVField(1, sLine, vbTab)
                    If sThisContractor = "" Then
                        sThisContractor = kmtUtils.getCSVField(1, sIDentifier, ":")  'Eastbound format.. different again
                    End If

                ElseIf sIDentifier.Contains("Document Ref") Then
                    'if there is a header tag skip
                    'Use this for differnet formatis
                    Dim sRef As String = kmtUtils.getCSVField(1, sLine, vbTab)
                    ' The contractor is the second dash-separated part of the reference, for
                    ' example XX-ABC-001 gives ABC.
                    sThisContractor = kmtUtils.getCSVField(1, sRef, "-")

                ElseIf sIDentifier.Contains("Network Section") Then

                    '   this is the header defining what row of data is in waht column
                    '   Need to cope with Round 6 items that have different data for some projects.
                    '   and round 7 added a item at the end
                    If Not sLine.Contains("Severity") Then
                        'round 7 dev's putting in lots of noise
                        i_SeverityIndex = 99
                        'and dropping peanuts out of the first column
                        i_CommentsIndex = i_CommentsIndex - 1
                        i_RepStrategyIndex = i_RepStrategyIndex - 1
                        i_LengthIndex = i_LengthIndex - 1
                        i_WidthIndex = i_WidthIndex - 1
                        i_DepthIndex = i_DepthIndex - 1

                    End If

                    ' This layout replaces the shift above completely, since every index is
                    ' assigned here. bPavementTypeLayout is cleared for every file, so the transverse
                    ' swap below is off only for files with this layout.
                    If sLine.Contains("Pavement Type") Then
                        bPavementTypeLayout = True
                        i_ChainageIndex = 2
                        i_LaneIndex = 4
                        i_PostionIndex = 1
                        i_DefectTypeIndex = 5
                        i_SeverityIndex = 6
                        i_CommentsIndex = 7
                        i_RepStrategyIndex = 8
                        i_LengthIndex = 10
                        i_WidthIndex = 11
                        i_DepthIndex = 12
                        bTransMode = True
                    End If

                ElseIf sIDentifier.Contains("/") Then  'up to here everything looks good. Its data not headers 
                    'or a junction
                    'OK we are making the guess that the segment header will allways be the only item to have a \ in it.

                    '   SEGMENT 
                    Dim sSegment As String = sIDentifier
                    ' With the default layout, column 1 is chainage, 2 lane, 3 position, 4 defect
                    ' type, 5 severity, 6 comments, 7 repair strategy, 8 length, 9 width and 10 depth.
                    Dim sDatum As String = kmtUtils.getCSVField(i_ChainageIndex, sLine, vbTab)
                    Dim sLaneNum As String = kmtUtils.getCSVField(i_LaneIndex, sLine, vbTab).Trim
                    Dim sPosition As String = kmtUtils.getCSVField(i_PostionIndex, sLine, vbTab).Trim

                    Dim sDefectType As String = kmtUtils.getCSVField(i_DefectTypeIndex, sLine, vbTab)
                    Dim sSeverity As String = kmtUtils.getCSVField(i_SeverityIndex, sLine, vbTab)
                    Dim sComments As String = kmtUtils.getCSVField(i_CommentsIndex, sLine, vbTab)
                    Dim sRepStrategy As String = kmtUtils.getCSVField(i_RepStrategyIndex, sLine, vbTab)
                    Dim sLength As String = kmtUtils.getCSVField(i_LengthIndex, sLine, vbTab)
                    Dim sWidth As String = kmtUtils.getCSVField(i_WidthIndex, sLine, vbTab)
                    Dim sDepth As String = kmtUtils.getCSVField(i_DepthIndex, sLine, vbTab)

                    ' "\n" here is literal backslash-n text in the cell, not a newline. It is
                    ' treated as a list separator, so a lane cell of 2\n3 gives lanes 2 and 3.
                    sComments = sComments.Replace("\n", ",")
                    sLaneNum = sLaneNum.Replace("\n", ",")
                    Dim lLanes() As String = sLaneNum.Split(",")

                    'Some muni designs have all lanes or low filled in 
                    'JFL db so if a JFL comma seperated list and update each lane seperatly
                    For Each sLaneItem As String In lLanes
                        'sanitise the data in this column that should just be a number
                        ' the data has gremlins after many rounds of repairs
                        '
                        sLaneItem = sLaneItem.Replace(" ", "")
                        ' The FOID keeps the full chainage text from the row for every lane, while
                        ' sDatum is cut at the dash below. Example: section A1/23, chainage 120-145
                        ' and lane 2 give HE-1D-A1-23-120-145-2.
                        Dim sFoid = "HE-1D-" & sSegment & "-" & kmtUtils.getCSVField(i_ChainageIndex, sLine, vbTab) & "-" & sLaneItem
                        'Massage the FOID so it can be used as a windows path
                        sFoid = sFoid.Replace(" ", "").Replace("/", "-").Replace("&", "-")

                        ' A chainage range such as 120-145 keeps only its start, 120, as
                        ' start_chain and as the distance along the section.
                        If sDatum.Contains("-") Then
                            sDatum = kmtUtils.getCSVField(0, sDatum, "-")
                        End If


                        Dim sLinestring As String = ""
                        Dim pt1d As dPT3d

                        Dim dWidth As Double = kmtUtils.ToDouble(sWidth)
                        Dim dLength As Double = kmtUtils.ToDouble(sLength)
                        Dim sClass As String = "RepairDesign"
                        Dim sStyle As String = ""

                        Dim sEndChain As String = ""
                        'special treatment for something types
                        Dim dOffset As Double = EstimateRepairOffset(sLaneItem, sPosition)
                        sSegment = sSegment.Replace("\n", ",")
                        ' A comma means the repair spans several sections listed in one cell.
                        ' These are joined into one line instead of being placed by chainage.
                        If sSegment.Contains(",") Then

                            '   Muni multi segment repair
                            sClass = "RepairDesignLine"
                            sStyle = "Blue,3"


                            ' Multi-section FOIDs carry no chainage, because start_chain is fixed
                            ' at 0.0 below.
                            sFoid = "HE-1D-" & sSegment.Replace("/", "-").Replace(",", "-") & "-" & sLaneItem.Replace("/", "-")

                            Dim lSeg() As String = sSegment.Split(",")

                            Dim lTotalPTS As New List(Of dPT3d)
                            For Each sMSSeg As String In lSeg

                                ' Sections not found in the network are skipped without notice, so
                                ' the line may cover only some of the listed sections.
                                Dim sRepairLine As String = FindNetworkSegment(sMSSeg, lNetworkData, sLastSegment)
                                If sRepairLine <> "" Then
                                    Dim sSegWKT As String = kmtUtils.ExtractJSONfield("_GEOM", sRepairLine)
                                    Dim lSegTotalPoints As New List(Of dPT3d)
                                    WKTtoPTS(sSegWKT, lSegTotalPoints)

                                    ' Points are sampled every 10 m along each section at the lane
                                    ' offset and appended in the order the sections are listed.
                                    AppendSegmentsAtOffset(lTotalPTS, lSegTotalPoints, 10, dOffset)  '50cm is highest precision measured from color tubing tapemarks 10m.
                                End If
                            Next
                            If sRepStrategy.Contains("stud") Then
                                sStyle = "Blue,11"
                            End If
                            sLinestring = PolyLinetoWKT(lTotalPTS, False)
                            sDatum = "0.0"
                            ' end_chain is the length of the joined, sampled line, including any
                            ' gap between the last point of one section and the first of the next.
                            sEndChain = CalcTotalLength(lTotalPTS, False).ToString("0.0")
                        Else

                            ' A negative chainage leaves sLinestring empty, so no feature is
                            ' written for that lane.
                            If kmtUtils.ToDouble(sDatum) >= 0 Then

                                sClass = "RepairDesign"
                                sStyle = "Blue,1"

                                '   Scope here is for all day & Overnights
                                '               All traffic lane shoulder repairs
                                '               all shoulders brick filled to core joint 

                                Dim dSegDistFromDatum As Double = kmtUtils.ToDouble(sDatum)

                                'Find the MEA lines that match
                                Dim sRepairLine As String = FindNetworkSegment(sSegment, lNetworkData, sLastSegment)
                                If sRepairLine <> "" Then
                                    If sRepairLine <> sLastSegment Then
                                        'OK weve found a segment change
                                        sLastSegment = sRepairLine.Replace("Blue,3", "Yellow,7")
                                    End If

                                    Dim sNetworkWKT As String = kmtUtils.ExtractJSONfield("_GEOM", sRepairLine)

                                    'Convert them into usefule WKT
                                    Dim pts As New List(Of kmtMaths.dPT3d)
                                    kmtMaths.WKTtoPTS(sNetworkWKT, pts)

                                    pt1d = CalcXYDownLine(pts, dSegDistFromDatum, dOffset)
                                    Dim dBearing As Double = CalcBearingDownLine(pts, dSegDistFromDatum)

                                    'special flip for brick filled to core joint 
                                    If sDefectType.Contains("(trans)") And Not bPavementTypeLayout Then
                                        'if the survey says transverse then
                                        Dim dTemp = dLength
                                        dLength = dWidth
                                        dWidth = dTemp
                                    End If
                                    sLinestring = MkRepairPoly(pt1d, dBearing, dLength, dWidth, dSegDistFromDatum, pts, dOffset)

                                    'polygon stores progress 
                                    sEndChain = (dSegDistFromDatum + dLength).ToString("0.0")

                                End If
                            End If
                        End If


                        If sLinestring <> "" Then

                            Dim sFullJsonFeature As String = "{"
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("_FOID", sFoid) & ","
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("_CLASS", sClass) & ","
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("_GEOM", sLinestring) & ","
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("_STYLE", sStyle) & ","

                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("SectionID", sSegment) & ","
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("Direction", sDirection) & ","
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("start_chain", sDatum) & ","
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("end_chain", sEndChain) & ","
                            ' Area is length times width from the schedule, for example 4 x 2.5
                            ' gives 10.00.
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("Area", (dLength * dWidth).ToString("0.00")) & ","
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("Depth", sDepth) & ","
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("RepStrategy", sRepStrategy) & ","
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("LaneNum", sLaneItem) & ","

                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("Position", sPosition) & ","
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("DefectType", sDefectType) & ","
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("Comments", sComments) & ","
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("SubcontractorName", sThisContractor) & ","
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("Severity", sSeverity) & ","
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("Length", sLength) & ","
                            sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("Width", sWidth) & ","
                            If bTransMode Then
                                sFullJsonFeature = sFullJsonFeature & kmtUtils.mkJSONpair("DesignType", "Reconstruction") & ","
                            End If

                            ' Every pair above ends in a comma, and trimming removes the last one.
                            ' Each feature line is written ending in "},".
                            sFullJsonFeature = sFullJsonFeature.Trim(",") & "},"

                            ' A repair row before the first scheme row has no file to go to.
                            If Not iosteam Is Nothing Then iosteam.WriteLine(sFullJsonFeature)
                        End If
                    Next
                End If
            Next

        Next
        ' The last scheme's file is closed and validated only here, after all schedules are read.
        If Not iosteam Is Nothing Then
            iosteam.Close()
            ValidateJFLSchema(sCompany, sTargetJFL) 'final stage of JFL creation
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only X and Y are written. Any type other than POINT, LINESTRING or POLYGON returns an empty
    ''' string.
    ''' </summary>
    Private Function WKTtoGEOJsonGEOM(sGEOM As String) As String
        Dim sjGEOM As String = ""
        If sGEOM.StartsWith("POINT") Then
            Dim pt As New dPT3d(sGEOM)
            sjGEOM += " ""type"":""Point"" ,"
            sjGEOM += """coordinates"": [" & pt.X.ToString(CultureInfo.InvariantCulture) & "," & pt.Y.ToString(CultureInfo.InvariantCulture) & "]"
        End If

        If sGEOM.StartsWith("LINESTRING") Then
            Dim lPTS As New List(Of dPT3d)
            kmtMaths.WKTtoPTS(sGEOM, lPTS)
            sjGEOM += " ""type"":""LineString"" ,"
            sjGEOM += """coordinates"": ["
            For Each pt In lPTS
                sjGEOM += "[ " & pt.X.ToString(CultureInfo.InvariantCulture) & "," & pt.Y.ToString(CultureInfo.InvariantCulture) & "],"
            Next
            sjGEOM = sjGEOM.Trim(",") & "]"
        End If

        If sGEOM.StartsWith("POLYGON") Then
            sGEOM = sGEOM.Replace("((", "(").Replace("))", ")")
            Dim lPTS As New List(Of dPT3d)
            kmtMaths.WKTtoPTS(sGEOM, lPTS)
            sjGEOM += " ""type"":""Polygon"" ,"
            sjGEOM += """coordinates"": [ [ "
            For Each pt In lPTS
                If pt.X = 0 Then
                    'skip the second copy of a closed poly 
                Else

                    sjGEOM += "[ " & pt.X.ToString(CultureInfo.InvariantCulture) & "," & pt.Y.ToString(CultureInfo.InvariantCulture) & "],"
                End If
            Next
            sjGEOM = sjGEOM.Trim(",") & "] ]"
        End If

        Return sjGEOM
    End Function

    ''' <summary>
    ''' Each property ends with a comma because the caller appends the feature fields after it and
    ''' then trims the last comma.
    ''' </summary>
    Private Function GenGeoJsonLineProperties() As String
        'polyline & polygon
        Dim sGeoJsonFeature As String = ""
        sGeoJsonFeature += """stroke"":  ""#df602a"","
        sGeoJsonFeature += """stroke-width"": 3,"
        sGeoJsonFeature += """stroke-opacity"": 1,"
        Return sGeoJsonFeature
    End Function
    Private Function GenGeoJsonAreaProperties() As String
        'polyline & polygon
        Dim sGeoJsonFeature As String = ""
        sGeoJsonFeature += """stroke"":  ""#df602a"","
        sGeoJsonFeature += """stroke-width"": 3,"
        sGeoJsonFeature += """stroke-opacity"": 1,"
        sGeoJsonFeature += """fill"": ""#d080db"","
        sGeoJsonFeature += """fill-opacity"": 0.5,"

        Return sGeoJsonFeature
    End Function
    ''' <summary>
    ''' With bSpilt set, writes one file per class named name-class plus the original extension;
    ''' otherwise writes a single file with every class. Only lines with an llgeom value are
    ''' exported, and _GEOM is not used.
    ''' </summary>
    Public Sub ConvertJFLtogeoJSON(sJFL As String, sGeoJSON As String, bSpilt As Boolean)

        Dim sJFLData() As String = IO.File.ReadAllLines(sJFL)
        Dim lClassList As New List(Of ExportHelper.ClassSummaryType)

        If bSpilt Then
            lClassList = _myExportHelper.ExtractClassList(sJFL)
        Else
            Dim cs As New ExportHelper.ClassSummaryType
            cs.sClass = "*"
            lClassList.Add(cs)
        End If

        For Each cs As ExportHelper.ClassSummaryType In lClassList

            Dim lGeoJSON As New List(Of String)
            lGeoJSON.Add("{""type"": ""FeatureCollection"", ""features"": [")


            For Each sJFL_JSON As String In sJFLData

                '   if theer's no lat long then
                Dim bClassMatches As Boolean = False

                Dim llgeom As String = kmtUtils.ExtractJSONfield("llgeom", sJFL_JSON)
                Dim sClass As String = kmtUtils.ExtractJSONfield("_CLASS", sJFL_JSON)


                If cs.sClass = "*" Or cs.sClass = sClass Then bClassMatches = True

                If llgeom <> "" And bClassMatches Then

                    Dim sGeoJsonFeature As String = "{""type"":""Feature"","
                    sGeoJsonFeature += Environment.NewLine & "  ""properties"":{ "

                    If llgeom.StartsWith("POINT") Then
                        sGeoJsonFeature += """imageUrl"": ""https://portal.example/DEV/images/bluemarble.png"", ""scale"": 0.5,"

                    ElseIf llgeom.StartsWith("LINESTRING") Then
                        sGeoJsonFeature += GenGeoJsonLineProperties()
                    ElseIf llgeom.StartsWith("POLYGON") Then
                        sGeoJsonFeature += GenGeoJsonAreaProperties()
                    End If
                    Dim lPropertFields As List(Of String) = kmtUtils.ExtractJSONFieldNames(sJFL_JSON)
                    Dim lPropNamesAdded As New List(Of String)
                    For Each sFieldName As String In lPropertFields
                        Dim bAlreadyAdded As Boolean = False

                        ' A field name that appears twice keeps its first value.
                        If lPropNamesAdded.Contains(sFieldName) Then bAlreadyAdded = True

                        If Not bAlreadyAdded Then
                            lPropNamesAdded.Add(sFieldName)

                            Dim sFieldValue As String = kmtUtils.ExtractJSONfield(sFieldName, sJFL_JSON)
                            sGeoJsonFeature += kmtUtils.mkJSONpair(sFieldName, sFieldValue) & " ,"
                        End If
                    Next

                    sGeoJsonFeature = sGeoJsonFeature.Trim(",") & "}," & Environment.NewLine

                    sGeoJsonFeature = sGeoJsonFeature & "  ""geometry"": "
                    sGeoJsonFeature += "{" & WKTtoGEOJsonGEOM(llgeom) & " }" & Environment.NewLine
                    sGeoJsonFeature += "},"

                    lGeoJSON.Add(sGeoJsonFeature)

                End If


            Next

            ' Removes the trailing comma from the last feature. When nothing matched, the last
            ' line is the opening line, which has no trailing comma, so an empty collection is
            ' still written.
            Dim sFinaLine As String = lGeoJSON.Last
            lGeoJSON.RemoveAt(lGeoJSON.Count - 1)
            lGeoJSON.Add(sFinaLine.Trim(","))
            lGeoJSON.Add("]}")

            If bSpilt Then
                Dim sTargetFile As String = IO.Path.GetDirectoryName(sGeoJSON) & "\" & System.IO.Path.GetFileNameWithoutExtension(sGeoJSON) & "-" & cs.sClass & System.IO.Path.GetExtension(sGeoJSON)
                'geoJSON does not handle names very well
                'OK lets try spaces again then we dont need to worry about reconstructing shapes later when customers want them 
                'ground truth. 

                IO.File.WriteAllLines(sTargetFile, lGeoJSON.ToArray)
            Else
                IO.File.WriteAllLines(sGeoJSON, lGeoJSON.ToArray)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Flags only move one way: each is only ever set here, while SAFECONVERT and 2DEXPORT only
    ''' clear theirs. A later call with False does not undo an earlier True. Keys and values are
    ''' case-sensitive, and unknown keys are ignored.
    ''' </summary>
    Public Sub SetConversionSetting(sSetting As String, sValue As String)
        If sSetting = "IGNOREDXFTEXT" Then
            If sValue = "True" Then
                _bIgnoreDXFText = True
            End If

        End If

        If sSetting = "EXPORTTOFORMSPEC" Then
            If sValue = "True" Then
                _bExportToFormSpec = True
            End If

        End If

        If sSetting = "APPENDDXFGEOMTYPE" Then
            If sValue = "True" Then
                _bAPPENDDXFGEOMTYPE = True
            End If

        End If

        If sSetting = "SINGLECADLAYER" Then
            If sValue = "True" Then
                _bUseSingleCADLayer = True
            End If
        End If

        If sSetting = "REMOVECSVSPACES" Then
            If sValue = "True" Then
                _bRemoveCSVFeildNameSpaces = True
            End If
        End If


        If sSetting = "DUPLICATEFOID" Then
            If sValue = "True" Then
                _bDuplicateFOIDonImport = True
            End If
        End If

        If sSetting = "TIDYLAYERNAME" Then
            If sValue = "True" Then
                _bRemove2DLayerPrefix = True
            End If
        End If

        ' IIS sets both flags whatever the value. The value becomes the FOID prefix, and a later
        ' COMPANYNAME replaces it.
        If sSetting = "IIS" Then
            _bDuplicateFOIDonImport = True
            _bRemoveCSVFeildNameSpaces = True
            _sFoidCompanyPrefix = sValue
        End If

        If sSetting = "2DEXPORT" Then
            _b3DCSVExport = False
        End If


        'Repair to QMS 
        If sSetting = "SAFECONVERT" Then
            If sValue = "False" Then
                _bReallySafeConvert = False
            End If
        End If

        If sSetting = "DXFCONFIG" Then
            _sMasterDXFSettings = sValue
            'preload the settings

            If System.IO.File.Exists(_sMasterDXFSettings) Then
                _sMasterDXFSettingsContent = kmtUtils.ReadCompleteFile(_sMasterDXFSettings)
            End If
        End If

        If sSetting = "COMPANYNAME" Then
            _sFoidCompanyPrefix = sValue
        End If

        ' Any value, including False, sets _bForceReProXYZ.
        If sSetting = "REPROXYZ" Then

            _bForceReProXYZ = True
        End If

        'hold the latlon value when the LL measurment feature is active 
        If sSetting = "MAINTAINLATLNG" Then
            If sValue = "True" Then
                _bMaintainLatLng = True
            End If
        End If



    End Sub


    ''' <summary>
    ''' Returns the network line whose SectionID equals sSegment, or "" when none does. sLastSegment
    ''' (the caller's copy of the last section used) is returned as it is when it is that section, so
    ''' a run of repairs on one section does not search the network again.
    ''' </summary>
    Private Function FindNetworkSegment(sSegment As String, lNetworkData() As String, sLastSegment As String) As String
        If kmtUtils.ExtractJSONfield("SectionID", sLastSegment) = sSegment Then Return sLastSegment
        For Each sLine As String In lNetworkData
            If kmtUtils.ExtractJSONfield("SectionID", sLine) = sSegment Then Return sLine
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Offset across the network line to the repair, taking lanes as 3.65 m wide with lane 1 on the
    ''' line and higher lanes towards the offside (positive). A position starting NS or OS moves a
    ''' quarter lane to that side, e.g. lane 3 OS gives 8.21. A lane that is not a number reads as 0,
    ''' one lane to the nearside (the hard shoulder).
    ''' </summary>
    Private Function EstimateRepairOffset(sLane As String, sPosition As String) As Double
        Dim dLaneWidth As Double = 3.65
        Dim dOffset As Double = (kmtUtils.ToDouble(sLane) - 1) * dLaneWidth
        If sPosition.ToUpper.StartsWith("NS") Then dOffset = dOffset - dLaneWidth / 4
        If sPosition.ToUpper.StartsWith("OS") Then dOffset = dOffset + dLaneWidth / 4
        Return dOffset
    End Function

    ''' <summary>
    ''' Four-corner POLYGON dWidth wide centred on the offset line: the start edge is square to
    ''' dBearing through pt1d, the end edge square to the network dLength further on at the same
    ''' offset, so a repair on a bend follows the road.
    ''' </summary>
    Private Function MkRepairPoly(pt1d As dPT3d, dBearing As Double, dLength As Double, dWidth As Double, dChainage As Double, pts As List(Of dPT3d), dOffset As Double) As String
        Dim pt2d As dPT3d = CalcXYDownLine(pts, dChainage + dLength, dOffset)
        Dim dEndBearing As Double = CalcBearingDownLine(pts, dChainage + dLength)
        Dim lCorners As New List(Of dPT3d)
        For Each dSide As Double In {-dWidth / 2, dWidth / 2, dWidth / 2, -dWidth / 2}
            Dim ptCorner As New dPT3d
            If lCorners.Count < 2 Then
                BrgDistCalc2D(pt1d.X, pt1d.Y, dBearing + Math.PI / 2, dSide, ptCorner.X, ptCorner.Y)
            Else
                BrgDistCalc2D(pt2d.X, pt2d.Y, dEndBearing + Math.PI / 2, dSide, ptCorner.X, ptCorner.Y)
            End If
            lCorners.Add(ptCorner)
        Next
        Return PolyLinetoWKT(lCorners, True)
    End Function

End Class
