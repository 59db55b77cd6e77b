' Converts a JFL file of JSON-like lines into two record-per-line text files named after sHVD: an
' HMD file of defect observations and an HMV file of inventory items, plus a shared .txt log.
' Lines with both SECTIONREF and CODE feed the HMD; lines with SECTIONREF and an empty CODE feed
' the HMV. Each converter collects section references in first-seen order, calls ExtractAndSort
' per section for its observations and length, writes a section header, and keeps a running line
' count for the DEND and HMEND trailers. ConvertJFLtoHMD deletes the log first while
' ConvertJFLtoHMV only appends, so running HMD then HMV leaves both traces in one log.
Imports System.IO
Imports pelritoMaths

Partial Public Class JFLtoASCII

    ''' <summary>
    ''' Builds the HMD defect file by cutting each section into 20-unit segments and writing one
    ''' observation per distinct code and XSP pair in each segment. Every return path gives True,
    ''' and sErrorMsg is not set here, so problems show up only through ShowError, the log or
    ''' exceptions. When no line has both SECTIONREF and CODE, it returns before any HMD file is
    ''' created.
    ''' </summary>
    Public Function ConvertJFLtoHMD(sJFL As String, sHVD As String, ByRef sErrorMsg As String) As Boolean
        'Assume DefectDatum
        Dim lJFLALLOBS As List(Of String) = System.IO.File.ReadAllLines(sJFL).ToList
        Dim lJCSections As New List(Of String)
        Dim sLogFileNAm As String = System.IO.Path.ChangeExtension(sHVD, ".txt")
        pelritoUtils.DeleteFile(sLogFileNAm)
        pelritoUtils.AppendToFile(sLogFileNAm, "*****Starting Defects****")
        Dim sJCHead As String = ""
        'First Pick out the sections of teh JC to convert
        For Each sLine In lJFLALLOBS
            ' The last JOBCARD line seen is the one passed to HMDSectionHeader for every section.
            If pelritoUtils.ExtractJSONfield("_CLASS", sLine) = "JOBCARD" Then
                sJCHead = sLine
            End If
            Dim sSEctionREF As String = pelritoUtils.ExtractJSONfield("SECTIONREF", sLine)
            Dim sCode As String = pelritoUtils.ExtractJSONfield("CODE", sLine)
            ' Only lines that carry both a section reference and a defect code decide which
            ' sections get output; inventory lines without CODE are ignored here.
            If sSEctionREF = "" Or sCode = "" Then
                Continue For
            End If
            If Not lJCSections.Contains(sSEctionREF) Then
                lJCSections.Add(sSEctionREF)
                pelritoUtils.AppendToFile(sLogFileNAm, "Adding Section:" & sSEctionREF)
            End If
        Next
        If lJCSections.Count = 0 Then
            Return True
        End If
        Dim oOut As New StreamWriter(System.IO.Path.ChangeExtension(sHVD, ".HMD"))
        ' Running count of written lines. It is bumped after every WriteLine so the DEND and HMEND
        ' trailers can report totals.
        Dim nLines As Integer = 2
        oOut.WriteLine(HMDHeader())

        'Now Loop through each section making the section header find the detects and write them.
        For Each sjcSECT In lJCSections
            pelritoUtils.AppendToFile(sLogFileNAm, "Processing Section:" & sjcSECT)
            Dim dSECTLen As Double = 0
            ' dSECTLen comes back ByRef from ExtractAndSort and fixes how many segments the while
            ' loop below produces.
            Dim lJcSectionOBS As List(Of String) = ExtractAndSort(lJFLALLOBS, sjcSECT, dSECTLen)
            oOut.WriteLine(HMDSectionHeader(sjcSECT, dSECTLen, sJCHead))
            ' Counts the section header as two lines in the trailer totals.
            nLines += 2
            ' Observation numbers restart at 1 in each section and advance only when an
            ' observation is actually written, so numbering has no gaps.
            Dim nObsCount As Integer = 1
            Dim dOSBegin As Double = 0
            Dim dOSStep As Double = 20
            ' Example: with a section length of 55 the segments are 0–20, 20–40 and 40–55, the
            ' last one clipped by the check below. With a length of 0 no segment runs, so the
            ' section gets only its header.
            While dOSBegin < dSECTLen
                Dim dOsEnd As Double = dOSBegin + dOSStep

                If dOsEnd > dSECTLen Then
                    dOsEnd = dSECTLen
                End If

                pelritoUtils.AppendToFile(sLogFileNAm, "Processing Segment:" & dOSBegin & " to " & dOsEnd)
                'Extract all the obs according to their data
                Dim lOBS As List(Of String) = ExtractElementsInSegment(lJcSectionOBS, dOSBegin, dOSBegin + dOSStep)
                'Get a list of the Distinct defects 
                Dim lDistDef As New List(Of String)
                For Each sObs In lOBS
                    Dim sCode As String = pelritoUtils.ExtractJSONfield("CODE", sObs)
                    ' NLFU codes get ATTRIB3 appended, so NLFU observations with different ATTRIB3
                    ' values form separate keys and separate output observations.
                    If sCode = "NLFU" Then sCode &= pelritoUtils.ExtractJSONfield("ATTRIB3", sObs)
                    Dim sSECTM As String = pelritoUtils.ExtractJSONfield("XSP", sObs)
                    ' The key joins code and XSP with a comma and is split again by getCSVField
                    ' below, so each pair yields one output observation per segment.
                    Dim sDefectKey As String = sCode & "," & sSECTM
                    pelritoUtils.AppendToFile(sLogFileNAm, "  DefectFound:" & sDefectKey)
                    If sCode = "" Then
                        Continue For
                    End If
                    If Not lDistDef.Contains(sDefectKey) Then
                        lDistDef.Add(sDefectKey)
                    End If
                Next
                'Process the distinct defects
                For Each sddef In lDistDef
                    pelritoUtils.AppendToFile(sLogFileNAm, "    Procressing Defect:" & sddef)
                    Dim dArea As Double = 0
                    Dim dTRV As Double = 0
                    Dim dcount As Double = 0
                    Dim nLenght As Integer = 0
                    Dim nChnTot As Integer = 0
                    Dim nBCRWLength As Integer
                    Dim nNECRType As Integer = 1
                    Dim nContanct As Integer = 0
                    Dim nNFAUType As Integer = 1
                    Dim dNLFUCount As Double = 0
                    ' sTargDefect can be rewritten to plain "NLFU" inside the loop below, so it
                    ' holds the output code, not the matching key.
                    Dim sTargDefect As String = pelritoUtils.getCSVField(0, sddef, ",")
                    Dim sTargSect As String = pelritoUtils.getCSVField(1, sddef, ",")
                    Dim bSectionActions As Boolean = False
                    For Each sObs In lOBS
                        Dim sCode As String = pelritoUtils.ExtractJSONfield("CODE", sObs)
                        If sCode = "NLFU" Then sCode &= pelritoUtils.ExtractJSONfield("ATTRIB3", sObs)
                        Dim sDefType As String = pelritoUtils.ExtractJSONfield("DEFECT_TYP", sObs)
                        Dim sSECTM As String = pelritoUtils.ExtractJSONfield("XSP", sObs)
                        ' Matching re-reads field 0 of the key rather than sTargDefect, because
                        ' sTargDefect may already have lost its NLFU suffix on an earlier match.
                        If sCode <> pelritoUtils.getCSVField(0, sddef, ",") Or sSECTM <> sTargSect Then
                            Continue For
                        End If
                        Dim sChainage As String = pelritoUtils.ExtractJSONfield("STAR_CHAIN", sObs)
                        Dim sEChainage As String = pelritoUtils.ExtractJSONfield("END_CHAIN", sObs)
                        Dim sWidth As String = pelritoUtils.ExtractJSONfield("WIDTH", sObs)
                        Dim sDepth As String = ""
                        Dim sAttrib2 As String = pelritoUtils.ExtractJSONfield("ATTRIB2", sObs)
                        Dim sAttrib3 As String = pelritoUtils.ExtractJSONfield("ATTRIB3", sObs)
                        ' After matching, any NLFU variant is reduced to plain NLFU for the type
                        ' tests below and for the code written in the OBSERV line.
                        If sCode.StartsWith("NLFU") Then
                            sCode = "NLFU"
                            sTargDefect = "NLFU"
                        End If
                        ' Type and contact are assigned, not accumulated, so the last matching
                        ' observation sets the contact value. A single "Tran" makes the type 2 for
                        ' the whole key.
                        If sCode = "NECR" Or sCode = "NNCR" Then
                            If sAttrib2 = "Tran" Then nNECRType = 2
                            nContanct = pelritoUtils.ToInt(sAttrib3)
                        End If
                        If sCode = "NFAU" Or sCode = "NLFU" Then
                            ' Any matching observation whose ATTRIB3 contains "2" switches the
                            ' type to 2, and it does not switch back.
                            If sAttrib3.Contains("2") Then nNFAUType = 2
                        End If
                        'if it is a traverse point defect then add the count of these to nchntot
                        If isTraversePointDefectCode(sCode) Then
                            ' Traverse-point defects take their count from ATTRIB2, summed over
                            ' every matching observation in the segment.
                            nChnTot += pelritoUtils.ToInt(sAttrib2)
                        End If
                        If sCode = "BCRW" Then
                            nBCRWLength = pelritoUtils.ToInt(sAttrib2)
                        End If
                        If sCode = "BRUT" Then
                            sDepth = sAttrib2
                        End If

                        ' When CountOnSection reports more than one observation for this XSP in
                        ' the segment, a non-defect or non-assessed code raises ShowError. It also
                        ' flags the whole key so that no observation is written for it in this
                        ' segment.
                        If isNonDefectCode(sCode) Or isNonAssessed(sCode) Then
                            Dim nCountDefSect As Integer = CountOnSection(sSECTM, lOBS)
                            Debug.Print(dOSBegin & " processing " & sCode & " on section " & sSECTM & " other defects in this section " & nCountDefSect)
                            If nCountDefSect > 1 Then
                                pelritoUtils.ShowError("Drop " & sCode & " on " & sSECTM & " at " & dOSBegin)
                                bSectionActions = True
                            End If
                        End If
                        Dim dAssessCount As Double = 0
                        ' These codes carry their own count in ATTRIB2. Every other code counts as
                        ' one, and a zero or unparsable count also falls back to one below.
                        If sCode = "BTC1" Or sCode = "BTC2" Or sCode = "?BSP" Or sCode = "?KSP" Or sCode = "?CSP" Or sCode = "?FSP" Then
                            dAssessCount = pelritoUtils.ToDouble(sAttrib2)
                        End If
                        If dAssessCount = 0 Then
                            dAssessCount = 1
                        End If
                        ' Convert.ToInt32 rounds half to even, so a chainage of 12.5 becomes 12
                        ' and 13.5 becomes 14.
                        Dim nDefStart As Integer = Convert.ToInt32(pelritoUtils.ToDouble(sChainage))
                        Dim nDefEnd As Integer = Convert.ToInt32(pelritoUtils.ToDouble(sEChainage))
                        ' A missing or zero end chainage makes the defect a point at its start
                        ' chainage, so its length is 0.
                        If nDefEnd = 0 Then nDefEnd = nDefStart


                        pelritoUtils.AppendToFile(sLogFileNAm, "      Specific Defect:" & sCode & "(" & sDefType & "),CHN:" & nDefStart & " to " & nDefEnd)
                        'Adjust the chainages based on the OS

                        If nDefStart < dOSBegin Then nDefStart = Convert.ToInt32(dOSBegin)
                        ' Clips the defect to the segment window. Example: a defect from 35 to 48
                        ' gives 35–40, length 5, in segment 20–40, and 40–48, length 8, in segment
                        ' 40–60.
                        If nDefEnd > dOSBegin + dOSStep Then nDefEnd = Convert.ToInt32(dOSBegin + dOSStep)
                        Dim nDefLen As Integer = nDefEnd - nDefStart
                        dcount += dAssessCount
                        nLenght += nDefLen
                        pelritoUtils.AppendToFile(sLogFileNAm, "        Length of Defect in Segment:" & nDefLen)
                        pelritoUtils.AppendToFile(sLogFileNAm, "        Total Count of Defects in Segment:" & dcount)
                        pelritoUtils.AppendToFile(sLogFileNAm, "        Total Length of Defect in Segment:" & nLenght)
                        If isAraeaDefectCode(sCode) Then
                            ' Area is the clipped length times the defect width, so the same
                            ' defect adds area to each segment it crosses in proportion to its
                            ' overlap.
                            Dim dThisArea As Double = nDefLen * pelritoUtils.ToDouble(sWidth)
                            dArea += dThisArea
                            pelritoUtils.AppendToFile(sLogFileNAm, "        Width of Defect in Segment:" & sWidth)
                            pelritoUtils.AppendToFile(sLogFileNAm, "        Area of Defect in Segment:" & dThisArea)
                            pelritoUtils.AppendToFile(sLogFileNAm, "        Total Area of Defect in Segment:" & dArea)
                        ElseIf isLinearDefectCode(sCode) Then 'We Now Have to average the depth
                            ' Depth is only taken from ATTRIB2 for BRUT, and this sum is averaged
                            ' over dcount when the value is built.
                            dTRV += pelritoUtils.ToDouble(sDepth)
                            pelritoUtils.AppendToFile(sLogFileNAm, "        Total Depth Defect in Segment(For Averaging):" & dTRV)
                        End If

                    Next
                    'Now Process this defect
                    If bSectionActions = True Then
                        Continue For
                    End If
                    ' Example: the first written observation for BRUT in segment 20–40 gives
                    ' "OBSERV\1,BRUT,,{XSP},20,40;", with the segment bounds rounded to whole
                    ' numbers.
                    Dim sOBSLine As String = "OBSERV\" & nObsCount & "," & sTargDefect & ",," & sTargSect & "," & dOSBegin.ToString("0") & "," & dOsEnd.ToString("0") & ";"
                    Dim sVal1 As String = "*******"
                    Dim sVal12 As String = ""
                    Dim sVal31 As String = ""
                    ' The category tests run in this order, so a code that matches several lists
                    ' takes the first branch that matches.
                    If isNonDefectCode(sTargDefect) Then
                        sVal1 = "15,1,,"
                    ElseIf isNonAssessed(sTargDefect) Then
                        sVal1 = "16,1,,"
                    ElseIf isAraeaDefectCode(sTargDefect) Then
                        sVal1 = "1,," & dArea.ToString("0.0") & ",V"
                    ElseIf isTraversePointDefectCode(sTargDefect) Then
                        ' For traverse-point defects the summed ATTRIB2 count replaces the length.
                        ' Only NFAU adds the second value, 21, carrying the type.
                        nLenght = nChnTot
                        sVal1 = "2,," & nChnTot.ToString("0") & ",V"
                        If sTargDefect = "NFAU" Then
                            sVal12 = "21," & nNFAUType.ToString & ",,"
                        End If
                    ElseIf isLinearDefectCode(sTargDefect) Then
                        sVal1 = "2,," & nLenght.ToString("0") & ",V"
                        If sTargDefect = "BRUT" Then
                            If dTRV > 0 Then
                                ' Example: two BRUT observations with depths 10 and 16 give dTRV
                                ' 26 and dcount 2, so the value is "6,,13,V". When dTRV is 0, the
                                ' plain length value above is kept.
                                sVal1 = "6,," & (dTRV / dcount).ToString("0") & ",V"
                            End If
                        End If
                        If sTargDefect = "BCRW" Then
                            ' A missing or zero BCRW length from ATTRIB2 is written as 1.
                            If nBCRWLength = 0 Then nBCRWLength = 1
                            sVal12 = "22," & nBCRWLength.ToString & ",,"
                        End If
                        If sTargDefect = "NECR" Or sTargDefect = "NNCR" Then
                            ' NECR and NNCR replace the length value with the type, and add the
                            ' contact value as a second value.
                            sVal1 = "19," & nNECRType.ToString & ",,"
                            sVal12 = "20," & nContanct.ToString & ",,"
                        End If

                        If sTargDefect = "NLFU" Then
                            sVal12 = "21," & nNFAUType.ToString & ",,"
                        End If
                    ElseIf isPointDefectCode(sTargDefect) Then
                        'Is it a FWE type or each? 
                        If isFullWidthEquivNeeded(sTargDefect) Then

                            Dim dWidth As Double = CalcCarriagewayWidth(dOSBegin, sTargSect, lJFLALLOBS)
                            ' The count is turned into full-width equivalents using the
                            ' carriageway width at the segment start. Example: 5 defects over a
                            ' width of 7.3 give 0.68, which rounds to 1. Three defects give 0.41,
                            ' which rounds to 0, and then the observation is dropped.
                            Dim nEquivCount As Double = Math.Round(dcount / dWidth)
                            sVal1 = "4,," & nEquivCount.ToString("0") & ",V"
                            If nEquivCount = 0 Then
                                'Don't output this observation
                                sOBSLine = ""
                            End If
                        Else
                            sVal1 = "4,," & dcount.ToString("0") & ",V"
                        End If
                    Else
                        pelritoUtils.ShowError("UNKNOWN Defect Type:" & sTargDefect)
                    End If
                    pelritoUtils.AppendToFile(sLogFileNAm, "      OUTPUTING OBS :" & sVal1 & " AND " & sVal12 & Environment.NewLine)
                    'Dont output if nothing there
                    If sOBSLine = "" Then
                        Continue For
                    End If
                    'Remove the .0 as need to change the value to be an integer
                    sVal1 = sVal1.Replace(".0,", ",")
                    oOut.WriteLine(sOBSLine)
                    nObsCount += 1
                    nLines += 1
                    ' Each observation is followed by its value lines, and every line written adds
                    ' to nLines for the trailer.
                    oOut.WriteLine("OBVAL\" & sVal1 & ";")
                    nLines += 1
                    If sVal12 <> "" Then
                        oOut.WriteLine("OBVAL\" & sVal12 & ";")
                        nLines += 1
                    End If
                    If sVal31 <> "" Then
                        oOut.WriteLine("OBVAL\" & sVal31 & ";")
                        nLines += 1
                    End If
                Next
                dOSBegin += dOSStep
            End While

        Next
        ' DEND reports the running count. HMEND adds a fixed 9 to it.
        oOut.WriteLine("DEND\" & nLines.ToString & ";")
        oOut.WriteLine("HMEND\" & (nLines + 9).ToString() & ";")
        oOut.Close()
        Return True
    End Function
    ''' <summary>
    ''' Returns the fixed HMV header as one string of seven lines. Its SSEC, ITEM and ATTR templates
    ''' give the field order used by the records written in ConvertJFLtoHMV.
    ''' </summary>
    Private Function HMVHeader() As String
        Dim sTxt As String = "HMSTART ukPMS 001 " & """ """ & " ; , \" & Environment.NewLine
        sTxt &= "TSTART;" & Environment.NewLine
        sTxt &= "SSEC\SURVDTE,NETCODE,SECTNO,SECTLAB,DIRECT,MEASLEN;" & Environment.NewLine
        sTxt &= "ITEM\OWNER,FEATURE,SCHAIN,ECHAIN,CROSSXP,SEQNUM,WIDTH1,WIDTH2,FWHIER;" & Environment.NewLine
        sTxt &= "ATTR\ATTRIB,OPTION,NUMVAL,COMTEXT;" & Environment.NewLine
        sTxt &= "TEND\5;" & Environment.NewLine
        sTxt &= "DSTART;"
        Return sTxt
    End Function
    ''' <summary>
    ''' Builds the SSEC record in the header's field order: survey date, UKPMS, an empty section
    ''' number, the section ID as label, F as direction, and the length rounded to an integer. The
    ''' survey date comes from the HMVDATE setting, or from a fixed literal when the setting is
    ''' empty.
    ''' </summary>
    Private Function HMVSectionHeader(sSectionID As String, dSectionLength As Double, sJobCard As String) As String
        Dim nSectionLength As Integer = Convert.ToInt32(dSectionLength)
        Dim sTXT As String = ""
        Dim sSurveyDate As String = pelritoUtils.GetConfigSetting("HMVDATE")
        If sSurveyDate = "" Then sSurveyDate = "220318"
        sTXT &= "SSEC\" & sSurveyDate & ",UKPMS,," & sSectionID & ",F," & nSectionLength.ToString & ";"
        Return sTXT
    End Function
    ''' <summary>
    ''' Fills the surface and construction codes from the material text for the two materials
    ''' handled. Any other material leaves both ByRef values as they were passed in.
    ''' </summary>
    Private Sub GuessHMVAttribs(sMATERIAL As String, ByRef sSurfCode As String, ByRef sConsCode As String)
        Select Case sMATERIAL
            Case "Bituminous"
                sSurfCode = "BITM"
                sConsCode = "BT"
            Case "Block Paved"
                sSurfCode = "BLCK"
                sConsCode = "BL"
        End Select

    End Sub
    ''' <summary>
    ''' Builds the HMV inventory file from lines that have a section reference but no defect code.
    ''' Items are grouped per section by XSP, and attribute records follow each item. Every return
    ''' path gives True. The log is appended to, not cleared.
    ''' </summary>
    Public Function ConvertJFLtoHMV(sJFL As String, sHVD As String, ByRef sErrorMsg As String) As Boolean
        'Assume DefectDatum
        Dim lJFLALLOBS As List(Of String) = System.IO.File.ReadAllLines(sJFL).ToList
        Dim lJCSections As New List(Of String)
        Dim sLogFile As String = System.IO.Path.ChangeExtension(sHVD, ".txt")
        pelritoUtils.AppendToFile(sLogFile, "*****Starting Inventory****")
        Dim sJCHead As String = ""
        'First Pick out the sections of teh JC to convert
        For Each sLine In lJFLALLOBS
            ' The header line is picked by its leading text rather than by _CLASS.
            ' HMVSectionHeader receives it but does not read it.
            If sLine.StartsWith("{Name:") Then
                sJCHead = sLine
            End If
            Dim sSEctionREF As String = pelritoUtils.ExtractJSONfield("SECTIONREF", sLine)
            Dim sCode As String = pelritoUtils.ExtractJSONfield("CODE", sLine)
            ' This is the reverse of the HMD filter: only lines with an empty CODE decide which
            ' sections are output.
            If sSEctionREF = "" Or sCode <> "" Then
                Continue For
            End If
            If Not lJCSections.Contains(sSEctionREF) Then
                lJCSections.Add(sSEctionREF)
                pelritoUtils.AppendToFile(sLogFile, "Adding Section:" & sSEctionREF)
            End If
        Next
        If lJCSections.Count = 0 Then
            Return True
        End If
        Dim oOut As New StreamWriter(System.IO.Path.ChangeExtension(sHVD, ".HMV"))
        Dim nLines As Integer = 2
        oOut.WriteLine(HMVHeader())
        ' The item sequence number is declared outside the section loop, so it keeps counting
        ' across all sections instead of restarting at 0 for each one.
        Dim nItemFoid As Integer = 0
        'Now Loop through each section making the section header find the detects and write them.
        For Each sjcSECT In lJCSections
            pelritoUtils.AppendToFile(sLogFile, "Processing Section:" & sjcSECT)
            Dim dSECTLen As Double = 0
            Dim lJcSectionOBS As List(Of String) = ExtractAndSort(lJFLALLOBS, sjcSECT, dSECTLen)
            oOut.WriteLine(HMVSectionHeader(sjcSECT, dSECTLen, sJCHead))
            nLines += 1
            'FInd the XSP and as a group  for them
            Dim lXSP As New List(Of String)
            For Each sOBS In lJcSectionOBS
                Dim sXSP As String = pelritoUtils.ExtractJSONfield("XSP", sOBS)
                If Not lXSP.Contains(sXSP) Then
                    lXSP.Add(sXSP)
                    pelritoUtils.AppendToFile(sLogFile, "Adding XSP:" & sXSP)
                End If
            Next
            'Now process the XSP groups
            For Each sXSPG In lXSP
                pelritoUtils.AppendToFile(sLogFile, "Processing XSP:" & sXSPG)
                For Each sSectOBS In lJcSectionOBS
                    Dim sXSPObs As String = pelritoUtils.ExtractJSONfield("XSP", sSectOBS)
                    If sXSPG <> sXSPObs Then
                        Continue For

                    End If
                    Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sSectOBS)
                    Dim sChainage As String = pelritoUtils.ExtractJSONfield("STAR_CHAIN", sSectOBS)
                    Dim sEChainage As String = pelritoUtils.ExtractJSONfield("END_CHAIN", sSectOBS)
                    Dim sOCode As String = pelritoUtils.ExtractJSONfield("CODE", sSectOBS)
                    Dim sCode As String = pelritoUtils.ExtractJSONfield("INV_CODE", sSectOBS)
                    Dim sWidth As String = pelritoUtils.ExtractJSONfield("WIDTH", sSectOBS)
                    Dim sSurfMat As String = pelritoUtils.ExtractJSONfield("SURF_MATER", sSectOBS)
                    Dim sSurfCode As String = pelritoUtils.ExtractJSONfield("SURF_CODE", sSectOBS)
                    Dim sConsCode As String = pelritoUtils.ExtractJSONfield("CONS_CODE", sSectOBS)
                    If sOCode <> "" Then
                        Continue For
                    End If
                    'Find the type of item and discard things that we don;t want to covert
                    Dim sHMVItem As String = ""
                    ' Only observations whose class contains CARRIAGEWAY, ignoring case, become
                    ' items. Their item code comes from INV_CODE, and the item is skipped when
                    ' that code is empty.
                    If sClass.ToUpper.Contains("CARRIAGEWAY") Then
                        sHMVItem = sCode
                    End If
                    If sHMVItem = "" Then
                        Continue For
                    End If
                    Dim nDefStart As Integer = Convert.ToInt32(pelritoUtils.ToDouble(sChainage))
                    Dim nDefEnd As Integer = Convert.ToInt32(pelritoUtils.ToDouble(sEChainage))
                    If nDefEnd = 0 Then nDefEnd = nDefStart
                    pelritoUtils.AppendToFile(sLogFile, "  Chn:" & nDefStart & " to " & nDefEnd & ",CODE:" & sCode & ",WIDTH:" & sWidth)
                    ' The width is reformatted to one decimal and written as both WIDTH1 and
                    ' WIDTH2, with FWHIER left empty.
                    sWidth = pelritoUtils.ToDouble(sWidth).ToString("0.0")
                    Dim sITEM As String = "ITEM\UKPMS," & sHMVItem & "," & nDefStart.ToString("0") & "," & nDefEnd.ToString("0") & "," & sXSPG & "," & nItemFoid.ToString & "," & sWidth & "," & sWidth & ",;"
                    oOut.WriteLine(sITEM)
                    nLines += 1
                    'Now if we have CW, KB (or 'CT','FW','VG),LJ,TJ you can add attributes
                    If sHMVItem = "CW" Or sHMVItem = "KB" Or sHMVItem = "CT" Or sHMVItem = "FW" Or sHMVItem = "VG" Then
                        ' Codes are guessed from the surface material only when both were missing
                        ' from the observation.
                        If sSurfCode = "" And sConsCode = "" Then
                            GuessHMVAttribs(sSurfMat, sSurfCode, sConsCode)
                        End If
                        ' For KB the construction code becomes the KEMA value. Example: material
                        ' "Bituminous" with no codes gives BITM and BT, then "ATTR\KEMA,BT,,;",
                        ' and no CONS line is written.
                        If sHMVItem = "KB" And (sConsCode <> "NA" And sConsCode <> "") Then
                            'add the KEMA type
                            sSurfCode = sConsCode
                        End If
                        Dim sAtt1 As String = "ATTR\SUTY," & sSurfCode & ",,;"
                        Dim sAtt2 As String = "ATTR\CONS," & sConsCode & ",,;"
                        If sHMVItem = "KB" Then sAtt2 = "" : sAtt1 = sAtt1.Replace("SUTY", "KEMA")
                        If sAtt1 <> "" Then oOut.WriteLine(sAtt1) : nLines += 1
                        If sAtt2 <> "" Then oOut.WriteLine(sAtt2) : nLines += 1
                    ElseIf sHMVItem = "LJ" Then
                        sSurfCode = pelritoUtils.ExtractJSONfield("ATTRIB2", sSectOBS)
                        ' Here ATTRIB2 goes into the NUMVAL position of the ATTR record, whereas
                        ' the surface and construction codes above use OPTION.
                        Dim sAtt1 As String = "ATTR\NOJO,," & sSurfCode & ",;"
                        oOut.WriteLine(sAtt1) : nLines += 1
                    ElseIf sHMVItem = "TJ" Then
                        sSurfCode = pelritoUtils.ExtractJSONfield("ATTRIB2", sSectOBS)
                        Dim sAtt1 As String = "ATTR\LEXT,," & sSurfCode & ",;"
                        oOut.WriteLine(sAtt1) : nLines += 1
                    End If
                    nItemFoid += 1
                Next


            Next

        Next
        oOut.WriteLine("DEND\" & nLines.ToString & ";")
        ' DEND reports the running count. The added 7 equals the number of lines HMVHeader writes.
        oOut.WriteLine("HMEND\" & (nLines + 7).ToString() & ";")
        oOut.Close()
        pelritoUtils.AppendToFile(sLogFile, "*****Inventory Complete****")
        Return True
    End Function

    ''' <summary>
    ''' Returns the first network line whose section_rf field equals sSection, or "" when none
    ''' matches.
    ''' </summary>
    Private Function FindDVINetworkGeom(sNetworkLines() As String, sSection As String) As String
        For Each sLine In sNetworkLines
            Dim sSectionRef As String = pelritoUtils.ExtractJSONfield("section_rf", sLine)
            If sSectionRef = sSection Then
                Return sLine
            End If
        Next

        Return ""
    End Function
    ''' <summary>
    ''' A POINT string is parsed directly by the dPT3d constructor. Any other WKT is split into
    ''' points by WKTtoPTS. Every point, in order, is passed through quickLatLngtoEN before being
    ''' added to the result.
    ''' </summary>
    Private Function CoordinateLatLngWKT(sLAtLngGeom As String) As List(Of dPT3d)
        Dim lst As New List(Of dPT3d)
        If sLAtLngGeom.StartsWith("POINT") Then
            Dim pt1 As New dPT3d(sLAtLngGeom)
            lst.Add(quickLatLngtoEN(pt1))

        Else

            Dim lPT As New List(Of dPT3d)
            WKTtoPTS(sLAtLngGeom, lPT)
            For Each pt In lPT
                lst.Add(quickLatLngtoEN(pt))
            Next
        End If


        Return lst

    End Function
End Class
