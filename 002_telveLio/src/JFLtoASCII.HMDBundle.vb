' Splits a line-per-record JSON export (JFL) into one bundle per network section and writes each
' bundle in several forms. Section references are gathered from inventory records, and each
' section's line geometry is looked up in a source network file. Every feature on that section is
' chained along the line to get start and end chainage, then written to a per-section JFL, a
' sorted start/end event report and a reshaped temporary JFL, from which the HMD and HMV outputs
' are built. The later helpers map coded field values and fill a numbered-placeholder animal XML
' template; CalcGroupNumber keeps state between calls in a static list.
Imports System.IO
Imports System.Runtime.Serialization.Formatters
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports telveLio.pelritoMaths
Imports telveLio.pelritoUtils
Imports telveLio.MXSXML
Imports telveLio.syncUtils
Imports Microsoft.WindowsAzure.Storage.Blob.Protocol
Partial Public Class JFLtoASCII

    ''' <summary>
    ''' Does nothing, and writes nothing, unless both the source network file and the export JFL
    ''' exist. Sections are collected only from records whose class contains "Inventry", but the
    ''' second pass puts every record carrying a matching section_rf into the bundle, whatever its
    ''' class.
    ''' </summary>
    Public Sub JFLtoHMDBundle(sJFL As String, sExportFolder As String)

        ' The network file is expected two folders above the export folder, under source, with a
        ' fixed name.
        Dim sSourceJFL As String = sExportFolder & "\..\..\source\DVINetwork.JFL"

        If IO.File.Exists(sSourceJFL) = False Then Exit Sub

        If IO.File.Exists(sJFL) = False Then Exit Sub
        ' Both files are read whole into memory; the source lines are searched once per section by
        ' FindDVINetworkGeom.
        Dim srcJFLLines() As String = System.IO.File.ReadAllLines(sSourceJFL)
        Dim lines() As String = System.IO.File.ReadAllLines(sJFL)
        Dim SectionList As New List(Of String)
        Dim goodCnt As Integer = 0
        Dim badCNT As Integer = 0
        ' goodCnt counts inventory records with a section ref and badCNT those without; records of
        ' other classes count in neither. Each ref is added once, in first-seen order, and that
        ' order is the order the bundles are written.
        For Each line As String In lines
            Dim sCLASS As String = pelritoUtils.ExtractJSONfield("_CLASS", line)
            If sCLASS.Contains("Inventry") Then
                Dim sSection_REF As String = pelritoUtils.ExtractJSONfield("section_rf", line)
                If sSection_REF <> "" Then
                    If SectionList.Contains(sSection_REF) = False Then
                        SectionList.Add(sSection_REF)
                    End If
                    goodCnt = goodCnt + 1
                Else
                    badCNT = badCNT + 1
                End If
            End If
        Next
        ' Console.Write adds no line break, so these totals run together on one line.
        Console.Write("Total:" & lines.Length)
        Console.Write("Good:" & goodCnt)
        Console.Write("Bad:" & badCNT)
        Console.Write("Sections:" & SectionList.Count)

        System.IO.Directory.CreateDirectory(sExportFolder)

        ' Counts sections whose geometry could not be found in the network file.
        Dim iNoNameCnt As Integer = 0
        For Each sDVINetRef As String In SectionList
            Dim iCnt As Integer = 0
            Dim sDVINetGeom As String = FindDVINetworkGeom(srcJFLLines, sDVINetRef)
            If sDVINetGeom <> "" Then
                Dim NetPts As New List(Of pelritoMaths.dPT3d)
                ' NetPts is the section's line geometry, and every feature point is chained along
                ' it.
                pelritoMaths.WKTtoPTS(pelritoUtils.ExtractJSONfield("_GEOM", sDVINetGeom), NetPts)
                ' Prefers the stored length, and falls back to the length computed from the points
                ' when that value comes out as zero.
                Dim dTotalLen As Double = pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("length", sDVINetGeom))
                If dTotalLen = 0 Then dTotalLen = pelritoMaths.CalcTotalLength(NetPts, False)
                ' A slash cannot appear in a Windows file name, so a ref such as "A/B" becomes the
                ' file "A!!B.JFL".
                Dim sFName As String = sDVINetRef.Replace("/", "!!")
                Dim sNewJFL As String = sExportFolder & "\" & sFName & ".JFL"
                Dim NewJFLList As New List(Of String)
                ' The section's own geometry record is always the first line of the bundle. The
                ' two in-memory consumers below filter by class, so they only pick it up if its
                ' class happens to match.
                NewJFLList.Add(sDVINetGeom)

                ' This rescans every line once per section, so the work grows with sections times
                ' lines.
                For Each line As String In lines
                    Dim sSectionRef As String = pelritoUtils.ExtractJSONfield("section_rf", line)
                    If sSectionRef <> "" Then
                        If sSectionRef = sDVINetRef Then
                            Dim sFeatGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", line)

                            Dim FeatPts As List(Of pelritoMaths.dPT3d) = CoordinateLatLngWKT(sFeatGeom)
                            ' These starting values ensure the first point that chains replaces
                            ' both. Points that CalcChainageDownLine rejects are skipped, e.g.
                            ' points chaining at 12.3, 40.0 and 25.1 give min 12.3 and max 40.0.
                            Dim dMinChain As Double = 99999
                            Dim dMaxChain As Double = -1
                            For Each featPt As pelritoMaths.dPT3d In FeatPts
                                Dim dChainage As Double = 0
                                Dim dOffset As Double = 0
                                If CalcChainageDownLine(NetPts, featPt, dChainage, dOffset) Then
                                    If dChainage < dMinChain Then dMinChain = dChainage
                                    If dChainage > dMaxChain Then dMaxChain = dChainage
                                End If
                            Next
                            ' Both ends are clamped to the section length, e.g. a max of 503.2 on
                            ' a 500 m section becomes 500. If no point chained at all, min is
                            ' pulled down from 99999 to the total length and max stays -1.
                            If dMaxChain > dTotalLen Then dMaxChain = dTotalLen
                            If dMinChain > dTotalLen Then dMinChain = dTotalLen
                            ' Chainages are stored as text with one decimal, and later steps copy
                            ' that text as is.
                            line = pelritoUtils.UpdateJSONField("StartChain", dMinChain.ToString("0.0"), line)
                            line = pelritoUtils.UpdateJSONField("EndChain", dMaxChain.ToString("0.0"), line)
                            ' The geometry is rewritten from the converted point list, so the
                            ' bundle keeps the converted coordinates rather than the original
                            ' text.
                            Dim sWKTFeatline As String = pelritoMaths.PolyLinetoWKT(FeatPts, False)
                            line = pelritoUtils.ReplaceJSONfield("_GEOM", sWKTFeatline, line)
                            Console.Write("Feat Chain:" & dMinChain & " " & dMaxChain)
                            NewJFLList.Add(line)
                        End If
                    Else
                        iCnt = iCnt + 1
                    End If
                Next
                ' The bundle list is passed to the next calls in memory, so they do not depend on
                ' rereading this file.
                System.IO.File.WriteAllLines(sNewJFL, NewJFLList.ToArray)
                AnalysisHMD(sDVINetRef, NewJFLList, IO.Path.ChangeExtension(sNewJFL, ".TXT"))
                Dim sTMP As String = IO.Path.ChangeExtension(sNewJFL, ".TMP")
                ConvertToHMDcompatibleJFL(sDVINetRef, NewJFLList, sTMP)
                Dim sErrors As String = ""
                ' Only the folder and base name of this path are used: HMD and HMV files named
                ' after the bundle go in an HMD subfolder.
                Dim sMHVFilename As String = System.IO.Path.GetDirectoryName(sNewJFL) & "\HMD\" & Path.GetFileNameWithoutExtension(sNewJFL) & ".MHV"

                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sMHVFilename))
                ' Both conversions read the temporary file written just above, so it must be
                ' written first. They also share one error string.
                ' HMD starts the shared .txt log afresh and HMV appends to it, so HMD goes first.
                ConvertJFLtoHMD(sTMP, IO.Path.ChangeExtension(sMHVFilename, ".HMD"), sErrors)
                ConvertJFLtoHMV(sTMP, IO.Path.ChangeExtension(sMHVFilename, ".HMV"), sErrors)

            Else
                ' A section with no geometry in the network file gets no files at all and is only
                ' counted.
                ShowError("No Section Ref:" & sDVINetRef)
                iNoNameCnt = iNoNameCnt + 1
            End If
        Next
        Console.Write("BadSectionNameCnt:" & iNoNameCnt)

    End Sub
    ''' <summary>
    ''' Writes two pipe-separated event lines per inventory record, one at its start chainage (S)
    ''' and one at its end (E), sharing the record's _FOID. XSP leads each line and chainage is
    ''' zero-padded to four integer digits before sorting. As a result, events group by XSP and then
    ''' run in chainage order, e.g. "A|0405.50|S|…" sorts before "A|1000.00|S|…". Unpadded, "1000"
    ''' would sort ahead of "405.5".
    ''' </summary>
    Private Sub AnalysisHMD(sSectionRef As String, sLines As List(Of String), sReport As String)
        Dim InvLines As New List(Of String)

        For Each line As String In sLines
            Dim sCLASS As String = pelritoUtils.mkJSONpair("_CLASS", line)
            If sCLASS.Contains("DVIInventry") Then
                Dim sInv As String = ""
                'XSP|Chainage|Event type (S or E)|Inventory type|INV_NUM|MXS_UID (util may not know it yet)
                'A|405.5|S|NECR|INV_NUM1|
                'A|505.5|E|NECR|INV_NUM1|

                sInv = sInv & pelritoUtils.ExtractJSONfield("XSP", line) & "|"
                sInv = sInv & pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("StartChain", line)).ToString("0000.00") & "|"
                sInv = sInv & "S" & "|"
                ' Only the code before the first pipe is kept, e.g. "NECR|description" gives
                ' "NECR".
                sInv = sInv & pelritoUtils.getCSVField(0, pelritoUtils.ExtractJSONfield("Inventry", line), "|") & "|"
                sInv = sInv & pelritoUtils.ExtractJSONfield("_FOID", line) & "|"
                InvLines.Add(sInv)

                sInv = ""
                'XSP|Chainage|Event type (S or E)|Inventory type|INV_NUM|MXS_UID (util may not know it yet)
                'A|405.5|S|NECR|INV_NUM1|
                'A|505.5|E|NECR|INV_NUM1|

                sInv = sInv & pelritoUtils.ExtractJSONfield("XSP", line) & "|"
                sInv = sInv & pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("EndChain", line)).ToString("0000.00") & "|"
                sInv = sInv & "E" & "|"
                sInv = sInv & pelritoUtils.getCSVField(0, pelritoUtils.ExtractJSONfield("Inventry", line), "|") & "|"
                sInv = sInv & pelritoUtils.ExtractJSONfield("_FOID", line) & "|"
                InvLines.Add(sInv)
            End If
        Next

        InvLines.Sort()
        IO.File.WriteAllLines(sReport, InvLines.ToArray)
    End Sub

    ''' <summary>
    ''' Returns "NA" unless the code matches one of the cases below. The exact-match codes are all
    ''' distinct, and none ends in BSP, KSP, CSP or FSP, so at most one branch sets the value. The
    ''' suffix tests accept any prefix, e.g. "NBSP" or "XBSP". Count-type values that read as zero,
    ''' or as empty text, become "1", e.g. an empty Count gives "1" and "3" stays "3".
    ''' </summary>
    Private Function CalcAttrib2(sLine As String, sDefectCode As String) As String

        '        BCRW  Num Lanes int '   attrib 3 = Severity drop down choice 1,2     mandatory   
        '       Lookup Insp values for Carriageway constants IJK !!  Must use IJK value in attrib2 

        '        BTC1  Crack I possible int  attrib 3 = residual drop down 'NA, PAT, 1L, 1W, NC   mandatory
        '        BTC2  Crack J possible int  attrib 3 = residual drop down 'NA, PAT, 1L, 1W, NC   mandatory
        '        BRUT  Area w3   not needed
        '        NECR  Area w4 end coordinate damage not needed  attrib2 = direction N or E   mandatory
        '        attrib 3 = treatment description 1, 2, 3, 4 (drop down with mxs description)
        '        NJCK    no attribs needed.
        '        NDES   particle description drop down 1, 2, 3, 4 (mxs descriptions)   mandatory, 
        '        NJSJ   joint type is nsj mandatory, 
        '        NJSN   size n mm int   mandatory, 
        '        NFAU   direction D X U L T R S (down, across, up, left, top, right, start of city) in attrib 2, 
        '       maybe 1/2 1/3 ratio of depth/width in attrib 3   attrib2 = direction  mandatory,attrib3 = Severity drop down 1,2,3 mandatory
        '        NLPU   direction D X U L T R S (down, across, up, left, top, right, start of city) in attrib 2, 
        '        NNCR   no attribs needed.
        '        NKSP,  SM slight minor crack spall int   attrib2 = direction N/EE/N   mandatory

        '        NBSP,  Crack spall breadth B (breaks) int  attrib2 = direction N/E E/N  mandatory
        '        LSW is attrib4 forc all 3   mandatory
        '        NFSP  Crack spall fragment F (fragments) int  attrib2 = direction N/E E/N  mandatory,
        '        LSW is attrib4 for all 3  mandatory
        '        NCSP Crack spall collapse C (collapse) int  attrib2 = direction N/E E/N  mandatory
        '        LSW is attrib4 forc all 3 mandatory, 

        Dim sVal As String = "NA"
        If sDefectCode = "BCRW" Then '	   greater than 1 only needed
            sVal = pelritoUtils.ExtractJSONfield("NumLanes", sLine)
            If pelritoUtils.ToInt(sVal) = 0 Then sVal = "1"
        End If
        If sDefectCode = "BTC1" Then '	   greater than 1 only needed                          
            sVal = pelritoUtils.ExtractJSONfield("Count", sLine)
            If pelritoUtils.ToInt(sVal) = 0 Then sVal = "1"
        End If
        If sDefectCode = "BTC2" Then '	   greater than 1 only needed                          
            sVal = pelritoUtils.ExtractJSONfield("Count", sLine)
            If pelritoUtils.ToInt(sVal) = 0 Then sVal = "1"
        End If
        If sDefectCode = "BRUT" Then
            ' This reads the lower-case "length" field, while the later codes read "Length". It is
            ' formatted to one decimal, e.g. 12.36 gives "12.4".
            sVal = pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("length", sLine)).ToString("0.0") 'area
        End If
        If sDefectCode = "NECR" Then '	   has direction                         
            sVal = pelritoUtils.ExtractJSONfield("Direction", sLine) 'N/E
        End If
        If sDefectCode = "NJCK" Then
            sVal = pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("Length", sLine)).ToString("0.0")  'length 
        End If
        If sDefectCode = "NDES" Then
            sVal = pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("Length", sLine)).ToString("0.0")  'length 
        End If
        If sDefectCode = "NJSJ" Then
            sVal = pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("Length", sLine)).ToString("0.0")  'length 
        End If
        If sDefectCode = "NJSN" Then
            sVal = pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("Length", sLine)).ToString("0.0")  'length 
        End If
        If sDefectCode = "NFAU" Then
            sVal = pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("Length", sLine)).ToString("0.0")  'length 
        End If
        If sDefectCode = "NNCR" Then
            sVal = pelritoUtils.ExtractJSONfield("Direction", sLine) 'N/E
        End If

        If sDefectCode.EndsWith("BSP") Then '	   greater than 1 only needed
            sVal = pelritoUtils.ExtractJSONfield("Count", sLine)
            If pelritoUtils.ToInt(sVal) = 0 Then sVal = "1"
        End If
        If sDefectCode.EndsWith("KSP") Then '	   greater than 1 only needed
            sVal = pelritoUtils.ExtractJSONfield("Count", sLine)
            If pelritoUtils.ToInt(sVal) = 0 Then sVal = "1"
        End If
        If sDefectCode.EndsWith("CSP") Then '	   greater than 1 only needed
            sVal = pelritoUtils.ExtractJSONfield("Count", sLine)
            If pelritoUtils.ToInt(sVal) = 0 Then sVal = "1"
        End If
        If sDefectCode.EndsWith("FSP") Then '	   greater than 1 only needed
            sVal = pelritoUtils.ExtractJSONfield("Count", sLine)
            If pelritoUtils.ToInt(sVal) = 0 Then sVal = "1"
        End If
        Return sVal
    End Function

    ''' <summary>
    ''' Returns "NA" unless the code matches. Percent and Severity are passed through as raw text
    ''' with no formatting or defaulting.
    ''' </summary>
    Private Function CalcAttrib3(sLine As String, sDefectCode As String) As String
        Dim sVal As String = "NA"
        If sDefectCode = "NECR" Then '	    ? percentage   
            sVal = pelritoUtils.ExtractJSONfield("Percent", sLine) 'treatment  Note: use drop down list with descriptions 1,2,3
        End If
        If sDefectCode = "NNCR" Then '	    ? percentage   
            sVal = pelritoUtils.ExtractJSONfield("Percent", sLine) 'treatment  Note: use drop down list with descriptions 1,2,3
        End If
        If sDefectCode = "NFAU" Then '	    Severity   
            sVal = pelritoUtils.ExtractJSONfield("Severity", sLine) 'S or M
        End If
        If sDefectCode = "NLFU" Then '	    Severity   
            sVal = pelritoUtils.ExtractJSONfield("Severity", sLine) 'S or M
        End If


        Return sVal
    End Function

    ''' <summary>
    ''' Rebuilds each record as a flat JSON line for the HMD and HMV converters. Inventory records
    ''' become Carriageway_Polygon and defect records become Defect_Polygon, with upper-case keys;
    ''' lines whose class matches neither are dropped. The section ref comes from the argument, not
    ''' the record. The class checks use Contains, so any class text containing these words matches.
    ''' </summary>
    Private Sub ConvertToHMDcompatibleJFL(sSectionRef As String, sLines As List(Of String), sTMP As String)

        Dim TMPlines As New List(Of String)


        For Each line As String In sLines
            Dim sCLASS As String = pelritoUtils.mkJSONpair("_CLASS", line)


            If sCLASS.Contains("DVIInventry") Then
                Dim sbuild As String = "{"
                sbuild = sbuild & pelritoUtils.mkJSONpair("SECTIONREF", sSectionRef) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("_CLASS", "Carriageway_Polygon") & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("XSP", pelritoUtils.ExtractJSONfield("XSP", line)) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("_STYLE", pelritoUtils.ExtractJSONfield("_STYLE", line)) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("WIDTH", pelritoUtils.ExtractJSONfield("Width", line)) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("STAR_CHAIN", pelritoUtils.ExtractJSONfield("StartChain", line)) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("END_CHAIN", pelritoUtils.ExtractJSONfield("EndChain", line)) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("INV_CODE", pelritoUtils.getCSVField(0, pelritoUtils.ExtractJSONfield("Inventry", line), "|")) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("SURF_CODE", pelritoUtils.getCSVField(0, pelritoUtils.ExtractJSONfield("Surface", line), "|")) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("ATTRIB2", pelritoUtils.ExtractJSONfield("NumJoint", line))
                TMPlines.Add(sbuild)
            End If

            If sCLASS.Contains("DVIDefect") Then
                Dim sDefectCode As String = pelritoUtils.ExtractJSONfield("DefectType", line)
                ' DEFECT_TYP keeps the full value while CODE keeps only the part before the first
                ' pipe, e.g. "NECR|edge crack" gives "NECR". The attribute helpers are given the
                ' short code so that their exact and suffix checks see just the code.
                Dim sCode As String = pelritoUtils.getCSVField(0, sDefectCode, "|")
                Dim sWidth As String = pelritoUtils.ExtractJSONfield("Width", line)
                Dim sAttrib2 As String = CalcAttrib2(line, sCode)
                Dim sAttrib3 As String = CalcAttrib3(line, sCode) 'note: attrib 3: str LSW types, NEC percentage, NFAU severity, 
                Dim SXSP As String = pelritoUtils.ExtractJSONfield("XSP", line)
                Dim sbuild As String = "{"
                sbuild = sbuild & pelritoUtils.mkJSONpair("SECTIONREF", sSectionRef) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("_CLASS", "Defect_Polygon") & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("XSP", SXSP) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("_STYLE", pelritoUtils.ExtractJSONfield("_STYLE", line)) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("DEFECT_TYP", sDefectCode) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("CODE", sCode) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("WIDTH", sWidth) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("ATTRIB2", sAttrib2) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("ATTRIB3", sAttrib3) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("STAR_CHAIN", pelritoUtils.ExtractJSONfield("StartChain", line)) & ","
                sbuild = sbuild & pelritoUtils.mkJSONpair("END_CHAIN", pelritoUtils.ExtractJSONfield("EndChain", line)) & ","
                TMPlines.Add(sbuild)
            End If
        Next
        ' Overwrites any earlier temporary file of the same name.
        System.IO.File.WriteAllLines(sTMP, TMPlines.ToArray)
    End Sub

    ''' <summary>
    ''' Keeps the latest non-empty fielduser and jobname seen, so the two values may come from
    ''' different lines. It returns True at the first line where both are known; values already set
    ''' by the caller count as found. If the end is reached first it returns False, and the ByRef
    ''' arguments keep whatever was found.
    ''' </summary>
    Private Function GetFirstUser(sJFLLines() As String, ByRef sUser As String, ByRef sJobName As String) As Boolean
        Dim val As String = ""
        For Each line As String In sJFLLines
            val = pelritoUtils.ExtractJSONfield("fielduser", line)
            If val <> "" Then sUser = val
            val = pelritoUtils.ExtractJSONfield("jobname", line)
            If val <> "" Then sJobName = val
            If sUser <> "" And sJobName <> "" Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Linear search that returns the first line whose _FOID equals the argument, or an empty
    ''' string when none does.
    ''' </summary>
    Private Function FindCompletedLine(sFindFOID As String, sCompletedJFLLines() As String) As String

        For Each line As String In sCompletedJFLLines
            Dim sFOID As String = pelritoUtils.ExtractJSONfield("_FOID", line)
            If sFOID = sFindFOID Then
                Return line
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Digits are tested in the order 1, 2, 3 and the first found wins, so "12" gives "C". Text
    ''' with none of them gives an empty string.
    ''' </summary>
    Private Function GetRecationCode(sVal As String) As String
        If sVal.Contains("1") Then Return "C"
        If sVal.Contains("2") Then Return "EO"
        If sVal.Contains("3") Then Return "DO"

        Return ""
    End Function
    ''' <summary>
    ''' Takes the part before any pipe, then maps five two-letter codes; anything else comes back
    ''' unchanged, e.g. "CA|..." gives "CLF" and "XX" stays "XX".
    ''' </summary>
    Private Function GetClassResultCode(sVal As String) As String
        If sVal.Contains("|") Then
            sVal = pelritoUtils.getCSVField(0, sVal, "|")
        End If
        If sVal = "ST" Then sVal = "S"
        If sVal = "CO" Then sVal = "C"
        If sVal = "CA" Then sVal = "CLF"
        If sVal = "HE" Then sVal = "MH"
        If sVal = "BU" Then sVal = "B"
        Return sVal
    End Function

    ''' <summary>
    ''' Upper-casing makes the match case-insensitive. NEGATIVE is tested first, so its result takes
    ''' precedence over the later words, e.g. "positive reactor" gives "+". Unmatched text gives an
    ''' empty string.
    ''' </summary>
    Private Function GetPVPResultCode(sVal As String) As String
        sVal = sVal.ToUpper

        If sVal.Contains("NEGATIVE") Then Return "-"
        If sVal.Contains("REACTOR") Then Return "+"
        If sVal.Contains("POSITIVE") Then Return "+"
        If sVal.Contains("INCONCLUSIVE") Then Return "0"

        Return ""
    End Function

    ''' <summary>
    ''' The static list lives as long as this instance, so every distinct location gets the next
    ''' character in first-seen order, and the same location always gets the same one. For example,
    ''' the first location seen gives "A", the second "B" and the 27th "1". The character string
    ''' holds 35 entries.
    ''' </summary>
    Private Function CalcGroupNumber(sLocation As String)
        Static ALocList As New List(Of String)
        Dim i As Integer = ALocList.IndexOf(sLocation)
        If i = -1 Then
            ALocList.Add(sLocation)
            i = ALocList.Count - 1
        End If

        Dim AChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ123456789"
        Return AChars.Substring(i, 1)

    End Function
    ''' <summary>
    ''' Text without a pipe is returned untouched, not trimmed; otherwise the first field is
    ''' returned trimmed, e.g. "F | Female" gives "F".
    ''' </summary>
    Private Function JustFieldVal(sVal As String) As String
        If sVal.Contains("|") = False Then Return sVal

        Dim sNewVal As String = pelritoUtils.getCSVField(0, sVal, "|").Trim

        Return sNewVal
    End Function

    ''' <summary>
    ''' With no year of birth, age in years and months is taken back from now, then moved to the
    ''' first of that month; zero, negative or unparseable ages skip their step. With a year, a
    ''' "01/month/year" string is built and parsed by ToDate. Either way the result goes through
    ''' StandardDate.
    ''' </summary>
    Private Function CalcDOB(sAgeY As String, sAgeM As String, sYearOfBirth As String, sMonthofBirth As String) As String


        Dim Result As DateTime = DateTime.Now

        If sYearOfBirth = "" Then
            ' Subtracting the day number minus one moves the date to the 1st of the month, e.g.
            ' on the 15th it subtracts 14 days. The day is read after the year and month steps,
            ' since AddMonths may already have moved it: 31 March less a month is 28 or 29 February.
            If pelritoUtils.ToInt(sAgeY) > 0 Then Result = Result.AddYears(-1 * pelritoUtils.ToInt(sAgeY))
            If pelritoUtils.ToInt(sAgeM) > 0 Then Result = Result.AddMonths(-1 * pelritoUtils.ToInt(sAgeM))
            Dim iDays As Integer = Result.Day - 1
            If iDays > 0 Then Result = Result.AddDays(-1 * iDays)
        Else

            Dim sVal As String = "01/" & sMonthofBirth & "/" & sYearOfBirth
            Result = pelritoUtils.ToDate(sVal)
        End If


        Return pelritoUtils.StandardDate(Result, False)
    End Function


    ''' <summary>
    ''' Text with a pipe gives its first field. Otherwise keywords are tested in the listed order on
    ''' the lower-cased text, and the first match wins, e.g. "Other, cough" gives "!". Unmatched
    ''' text is returned lower-cased.
    ''' </summary>
    Private Function GetRemarkCodeType(sFullsClinicalRemarkType As String) As String
        If sFullsClinicalRemarkType.Contains("|") Then Return JustFieldVal(sFullsClinicalRemarkType)

        sFullsClinicalRemarkType = sFullsClinicalRemarkType.ToLower

        If sFullsClinicalRemarkType.Contains("other") Then Return "!"
        If sFullsClinicalRemarkType.Contains("cough") Then Return "CO"
        If sFullsClinicalRemarkType.Contains("snoring") Then Return "SN"
        If sFullsClinicalRemarkType.Contains("skin tb") Then Return "ST"
        If sFullsClinicalRemarkType.Contains("emaciation") Then Return "EM"
        If sFullsClinicalRemarkType.Contains("lymph glands") Then Return "GL"
        If sFullsClinicalRemarkType.Contains("mastitis") Then Return "MA"

        Return sFullsClinicalRemarkType
    End Function

    ''' <summary>
    ''' Char.IsDigit also accepts Unicode decimal digits outside 0-9.
    ''' </summary>
    Private Function AllDigits(sName) As Boolean
        For i As Integer = 0 To sName.Length - 1
            Dim sc As Char = sName.Substring(i, 1)
            If Char.IsDigit(sc) = False Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Returns True for tags starting with "IE" or "372", or made only of digits. Any other tag
    ''' makes CompileXMLEntry put "Y" in placeholder {7}.
    ''' </summary>
    Private Function isIrishTag(sRawTag As String) As Boolean
        If sRawTag.StartsWith("IE") Then Return True
        If sRawTag.StartsWith("372") Then Return True

        If AllDigits(sRawTag) Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Fills the Animal.XML template, read from the company root on every call, by replacing {1} to
    ''' {27}. String.Replace changes every occurrence. "{1}" cannot match inside "{10}" because of
    ''' the closing brace, so the replacement order does not matter.
    ''' </summary>
    Private Function CompileXMLEntry(sCompleteJSON As String, sCompanyRoot As String, icnt As Integer)
        Dim sXMLDefin As String = sCompanyRoot & "\Animal.XML"
        Dim XMLTemplate As String = System.IO.File.ReadAllText(sXMLDefin)

        Dim sOutboundRecType As String = ExtractJSONfield("outbound-rec-type", sCompleteJSON)
        If sOutboundRecType = "" Then
            sOutboundRecType = "TD"
        End If

        XMLTemplate = XMLTemplate.Replace("{1}", sOutboundRecType)

        Dim sRawTag As String = ExtractJSONfield("rawtag", sCompleteJSON)

        ' The tag falls back from rawtag to TagNo, then to Tag. Only a fallback value has its
        ' spaces removed and is upper-cased, e.g. "ie 123 45" gives "IE12345"; a rawtag value is
        ' used as is.
        If sRawTag = "" Then
            sRawTag = ExtractJSONfield("TagNo", sCompleteJSON).Replace(" ", "")
            If sRawTag = "" Then
                sRawTag = ExtractJSONfield("Tag", sCompleteJSON).Replace(" ", "")
            End If
            sRawTag = sRawTag.ToUpper()
        End If
        Dim sNewTag As String = ""
        If isIrishTag(sRawTag) = False Then sNewTag = "Y"

        XMLTemplate = XMLTemplate.Replace("{2}", sRawTag)
        XMLTemplate = XMLTemplate.Replace("{3}", ExtractJSONfield("animal-id", sCompleteJSON))
        XMLTemplate = XMLTemplate.Replace("{4}", "") 'holding number
        XMLTemplate = XMLTemplate.Replace("{5}", JustFieldVal(ExtractJSONfield("sex", sCompleteJSON)))
        Dim sBreed As String = JustFieldVal(ExtractJSONfield("breed", sCompleteJSON))
        ' A cross value starting with "X" appends X to the breed code, e.g. "FR|Friesian" with
        ' cross "X" gives "FRX".
        If ExtractJSONfield("cross", sCompleteJSON).StartsWith("X") Then
            sBreed = sBreed & "X"
        End If
        XMLTemplate = XMLTemplate.Replace("{6}", sBreed) 'breed
        XMLTemplate = XMLTemplate.Replace("{7}", sNewTag) ' general
        XMLTemplate = XMLTemplate.Replace("{8}", "") ' passport
        ' When there is no stored date of birth, one is estimated from age fields. The date is
        ' then reparsed and formatted as dd/MM/yyyy.
        Dim sDOB As String = ExtractJSONfield("date-of-birth", sCompleteJSON)
        If sDOB = "" Then
            sDOB = CalcDOB(ExtractJSONfield("AgeY", sCompleteJSON), ExtractJSONfield("AgeM", sCompleteJSON), ExtractJSONfield("AgeYear", sCompleteJSON), ExtractJSONfield("AgeMonth", sCompleteJSON))
        End If
        If sDOB <> "" Then
            sDOB = pelritoUtils.ToDate(sDOB).ToString("dd/MM/yyyy")
        End If

        XMLTemplate = XMLTemplate.Replace("{9}", sDOB) 'dob
        XMLTemplate = XMLTemplate.Replace("{10}", "")
        ' A missing class result defaults to "C".
        Dim sResultCode As String = JustFieldVal(GetClassResultCode(ExtractJSONfield("animal-class-result", sCompleteJSON)))
        If sResultCode = "" Then sResultCode = "C"

        XMLTemplate = XMLTemplate.Replace("{11}", sResultCode)
        ' The call counter is inserted as text by implicit conversion.
        XMLTemplate = XMLTemplate.Replace("{12}", icnt) 'group number?
        XMLTemplate = XMLTemplate.Replace("{13}", "")
        XMLTemplate = XMLTemplate.Replace("{14}", GetRecationCode(ExtractJSONfield("ReactorDescriptionA", sCompleteJSON)))
        XMLTemplate = XMLTemplate.Replace("{15}", GetRecationCode(ExtractJSONfield("ReactorDescriptionB", sCompleteJSON)))
        XMLTemplate = XMLTemplate.Replace("{16}", ExtractJSONfield("InitialSkinA", sCompleteJSON))
        XMLTemplate = XMLTemplate.Replace("{17}", ExtractJSONfield("InitialSkinB", sCompleteJSON))
        XMLTemplate = XMLTemplate.Replace("{18}", ExtractJSONfield("72SkinA", sCompleteJSON))
        XMLTemplate = XMLTemplate.Replace("{19}", ExtractJSONfield("72SkinB", sCompleteJSON))
        XMLTemplate = XMLTemplate.Replace("{20}", GetPVPResultCode(ExtractJSONfield("NewReactor", sCompleteJSON))) 'new reactor
        Dim sREactor As String = ExtractJSONfield("ReactorTag", sCompleteJSON)
        ' A value of "NA" is treated as no reactor tag, and the remark text below is treated the
        ' same way.
        If sREactor = "NA" Then sREactor = ""
        XMLTemplate = XMLTemplate.Replace("{21}", sREactor) 'new reactor  Tag Attribute!

        Dim sRemarkType As String = GetRemarkCodeType(ExtractJSONfield("CLRemarkType", sCompleteJSON))
        Dim sRemarkText As String = ExtractJSONfield("CLRemark", sCompleteJSON)
        If sRemarkText = "NA" Then sRemarkText = ""
        XMLTemplate = XMLTemplate.Replace("{22}", sRemarkType)
        XMLTemplate = XMLTemplate.Replace("{23}", sRemarkText)
        XMLTemplate = XMLTemplate.Replace("{24}", ExtractJSONfield("UNK", sCompleteJSON))
        XMLTemplate = XMLTemplate.Replace("{25}", ExtractJSONfield("UNK", sCompleteJSON))
        ' Each distinct Group value gets a character from CalcGroupNumber; {27} gets the raw group
        ' text prefixed with "location ".
        Dim sGroupNum As String = CalcGroupNumber(ExtractJSONfield("Group", sCompleteJSON))
        XMLTemplate = XMLTemplate.Replace("{26}", sGroupNum) 'New Location ID !!!
        XMLTemplate = XMLTemplate.Replace("{27}", "location " & ExtractJSONfield("Group", sCompleteJSON))

        Return XMLTemplate
    End Function

End Class
