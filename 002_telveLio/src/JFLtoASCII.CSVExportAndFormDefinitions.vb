' Converts JFL files, in which each line is one JSON feature with fields such as _CLASS, _GEOM and
' _FOID, into delimited tables and XYZ vertex listings, and builds form definition files from a
' CSV header or a text data dictionary. ConvertJFLtoCSV takes classes from the export helper's
' class list and builds a header and column definition for each. It then passes every matching
' line through ConvertSingleLineJSONtoCSV, which turns each column name into a value, deriving
' special columns from the WKT geometry. Shared fields such as the delimiter and the hyperlink
' flags are set by ConvertJFLtoCSV before any rows are built. ConvertTXTtoFormDefinition consumes
' dictionary lines as a queue and hands each field line to a DDF builder; the list builder also
' removes its own entry lines from that queue.
Imports System.IO
Imports System.Text.Encoding
Imports fenveNia
Imports fenveNia.pelritoMaths

Partial Public Class JFLtoASCII
    ''' <summary>
    ''' Builds a spreadsheet hyperlink formula to a static map with a marker on a point geometry;
    ''' any other geometry gives an empty string. The WKT easting/northing is converted by
    ''' quickENtoLatLng, and the marker takes latitude (Y) first, then longitude (X), each to six
    ''' decimals.
    ''' </summary>
    Private Function mkStaticMapUrl(ByVal sGEOM As String) As String
        Dim sURL = ""
        If sGEOM.StartsWith("POINT") Then
            Dim ptLL As New dPT3d
            Dim ptEN As New dPT3d(sGEOM)
            ptLL = quickENtoLatLng(ptEN)
            sURL = "https://maps.googleapis.com/maps/api/staticmap?zoom=14&size=800x800&markers=color:red%7C" + ptLL.Y.ToString("0.000000") + "," + ptLL.X.ToString("0.000000")
        End If
        ' Wraps the URL as =hyperlink("url","map") so a spreadsheet shows a clickable "map" label.
        ' This is skipped when no URL was built.
        If sURL <> "" Then sURL = "=hyperlink(" + Chr(34) + sURL + Chr(34) + "," + Chr(34) + "map" + Chr(34) + ")"
        Return sURL
    End Function
    ''' <summary>
    ''' Splits a "+"-joined selection and returns the items found in the fixed crossing list (bValid
    ''' True) or the remaining items, rejoined with "+". For example, "Field+Bog+Road" gives
    ''' "Field+Road" when valid and "Bog" otherwise; an empty result becomes "NA".
    ''' </summary>
    Private Function GetValidCrossingOptions(ByVal sSelectedList As String, ByVal bValid As Boolean) As String
        ' The leading and trailing commas let each item be tested as ",item,", so only whole
        ' entries match.
        Dim sCrossings As String = ",Field,Garden,Footpath,Road,Through/Over  Forestry,Building,River,Canal,Waterway,Rail,Mountainous Terrain,"
        Dim sSelectedArray As String() = sSelectedList.Split("+")
        Dim sValid As String = ""
        Dim sNonValid As String = ""
        For Each sSelected In sSelectedArray
            If sCrossings.Contains("," + sSelected + ",") Then
                sValid += sSelected + "+"
            Else
                sNonValid += sSelected + "+"
            End If
        Next
        ' Removes the "+" appended after the last kept item.
        sValid = sValid.Trim("+")
        sNonValid = sNonValid.Trim("+")
        If sValid = "" Then sValid = "NA"
        If sNonValid = "" Then sNonValid = "NA"
        If bValid Then Return sValid Else Return sNonValid
    End Function
    ''' <summary>
    ''' Produces one delimited row. Each column name in the definition is first looked up in the
    ''' JSON line, then rewritten by the branches below. Values are quoted only when they contain
    ''' the delimiter.
    ''' </summary>
    Private Function ConvertSingleLineJSONtoCSV(ByVal sJSON As String, ByVal sCSVexportdefintion As String) As String
        Dim sCSVArray As List(Of String) = sCSVexportdefintion.Split(_sDelimiter).ToList
        Dim sCSVLine As String = ""
        For Each sCSVField In sCSVArray
            Dim sCSVvalue As String = ExtractJSONfield(sCSVField, sJSON)
            ' In _bISESB mode, empty values fall back to alternative field names, and crossing
            ' values are split: CrossingTerrain keeps the listed items and OtherCrossing keeps the
            ' rest.
            If _bISESB Then
                If sCSVField = "UniqueQRCode" And sCSVvalue = "" Then
                    sCSVvalue = ExtractJSONfield("UniqueQRCodeNumber", sJSON)
                End If
                If sCSVField = "CrossingTerrain" And sCSVvalue = "" Then
                    sCSVvalue = ExtractJSONfield("Crossing", sJSON)
                End If
                If sCSVField = "CrossingTerrain" Then
                    sCSVvalue = GetValidCrossingOptions(sCSVvalue, True)
                End If
                ' OtherCrossing is derived only when it has no value of its own (empty or "NA").
                ' It uses the same source CrossingTerrain used and keeps the items not in the
                ' list.
                If sCSVField = "OtherCrossing" Then
                    If sCSVvalue = "" Or sCSVvalue = "NA" Then
                        sCSVvalue = ExtractJSONfield("CrossingTerrain", sJSON)
                        If sCSVvalue = "" Then
                            sCSVvalue = ExtractJSONfield("Crossing", sJSON)
                        End If
                        sCSVvalue = GetValidCrossingOptions(sCSVvalue, False)
                    End If
                End If
            End If
            ' A value with exactly two slashes is treated as a date, and a " 00:00:00" time part
            ' is dropped from it.
            If getCharCount(sCSVvalue, "/") = 2 Then sCSVvalue = sCSVvalue.Replace(" 00:00:00", "")
            ' Image names are expanded to a full path by the export helper. When hyperlinks are
            ' on, they are wrapped in a formula labelled with the file name without its extension.
            If sCSVvalue.ToUpper.IndexOf(".JPG") > 0 Then
                sCSVvalue = _myExportHelper.ExpandPathToJPG(sCSVvalue)
                If _bEportHyperLinks Then sCSVvalue = "=hyperlink(" + Chr(34) + sCSVvalue + Chr(34) + "," + Chr(34) + Path.GetFileNameWithoutExtension(sCSVvalue) + Chr(34) + ")"
            ElseIf sCSVvalue.ToUpper.IndexOf(".MP4") > 0 Then
                ' Video names get a fixed web prefix; their hyperlink formula has no label
                ' argument, so the spreadsheet shows the URL itself.
                sCSVvalue = "https://media.example/~exampleuser/public/" + sCSVvalue
                If _bEportHyperLinks Then sCSVvalue = "=hyperlink(" + Chr(34) + sCSVvalue + Chr(34) + ")"
            ElseIf sCSVField = "_GEOM" Then
            ElseIf sCSVField = "StartLat" Or sCSVField = "StartLng" Then
                ' Start latitude and longitude come from the first vertex of the geometry,
                ' converted from easting/northing and printed to six decimals.
                Dim lPts As New List(Of pelritoMaths.dPT3d)
                WKTtoPTS(ExtractJSONfield("_GEOM", sJSON), lPts)
                Dim ptStart As New dPT3d
                ptStart = lPts.First
                ptStart = quickENtoLatLng(ptStart)
                If sCSVField = "StartLat" Then sCSVvalue = ptStart.Y.ToString("0.000000")
                If sCSVField = "StartLng" Then sCSVvalue = ptStart.X.ToString("0.000000")
            ElseIf sCSVField = "StartEasting" Or sCSVField = "StartNorthing" Or sCSVField = "EndEasting" Or sCSVField = "EndNorthing" Then
                ' Start columns use the first vertex and End columns the last, printed to three
                ' decimals. For a point, both are the same vertex.
                Dim lPts As New List(Of pelritoMaths.dPT3d)
                WKTtoPTS(ExtractJSONfield("_GEOM", sJSON), lPts)
                Dim dPT As New dPT3d
                If sCSVField.StartsWith("Start") Then dPT = lPts.First Else dPT = lPts.Last
                If sCSVField.Contains("East") Then sCSVvalue = dPT.X.ToString("0.000")
                If sCSVField.Contains("North") Then sCSVvalue = dPT.Y.ToString("0.000")
            ElseIf sCSVField = "Easting" Or sCSVField = "Northing" Or sCSVField = "Level" Or sCSVField = "X" Or sCSVField = "Y" Or sCSVField = "Z" Then
                ' These columns are filled from the geometry only when the JSON has no value under
                ' that name.
                If sCSVvalue = "" Then
                    Dim sGEOM As String = ExtractJSONfield("_GEOM", sJSON)
                    Dim pt As dPT3d = WKTtoPT(sGEOM)
                    Dim sDP As String = "0.000"
                    ' An X magnitude under 180 is taken as a longitude, so six decimals are kept
                    ' instead of three. For example, X = -1.5 prints as "-1.500000" and X =
                    ' 412345.6 as "412345.600"; Z always uses three decimals.
                    If Math.Abs(pt.X) < 180.0 Then
                        sDP = "0.000000" 'Geometry is in lat longs
                    End If
                    If sCSVField = "Easting" Or sCSVField = "X" Then sCSVvalue = pt.X.ToString(sDP)
                    If sCSVField = "Northing" Or sCSVField = "Y" Then sCSVvalue = pt.Y.ToString(sDP)
                    If sCSVField = "Level" Or sCSVField = "Z" Then sCSVvalue = pt.Z.ToString("0.000")
                End If
            ElseIf sCSVField = "Geometry" Then
                ' Maps the WKT type prefix to a label; other geometry types keep the value
                ' extracted under "Geometry".
                Dim sGEOM As String = ExtractJSONfield("_GEOM", sJSON)
                If sGEOM.StartsWith("POINT") Then sCSVvalue = "Point"
                If sGEOM.StartsWith("LINESTRING") Then sCSVvalue = "Linear"
                If sGEOM.StartsWith("POLYGON") Then sCSVvalue = "Area"
            ElseIf sCSVField = "llcentre" Then
                ' With _bReverseCSVLatLng set, the point's X and Y are swapped and rewritten as
                ' WKT to seven decimals, with Z kept. Empty values are left alone.
                If _bReverseCSVLatLng And sCSVvalue <> "" Then
                    Dim ll As New dPT3d(sCSVvalue)
                    Dim pLL As New dPT3d(ll.Y, ll.X, ll.Z)
                    sCSVvalue = pLL.asWKT7dp
                End If
            ElseIf sCSVField = "MapLink" Then
                Dim sGEOM As String = ExtractJSONfield("_GEOM", sJSON)
                sCSVvalue = mkStaticMapUrl(sGEOM)
            Else
                ' A column name such as "A+B" joins the values of A and B, each followed by a
                ' space. The value starts from whatever was extracted for the whole name, and Trim
                ' removes the final space.
                If getCharCount(sCSVField, "+") > 0 Then 'sign to concatenate fields
                    Dim sFields As String() = sCSVField.Split("+")
                    For Each sCSVSubFields In sFields
                        sCSVvalue += ExtractJSONfield(sCSVSubFields, sJSON) + " "
                    Next
                    sCSVvalue = sCSVvalue.Trim
                End If
            End If
            ' With _bCommitLookups, a lookup value stored as "code|description" is cut to the part
            ' before the first "|".
            If _bCommitLookups AndAlso sCSVvalue.Contains("|") Then
                sCSVvalue = getCSVField(0, sCSVvalue, "|")
            End If
            'quote CSV fields that contain the delimiter
            If sCSVvalue.Contains(_sDelimiter) Then sCSVvalue = Chr(34) + sCSVvalue + Chr(34)
            ' Every value is followed by the delimiter; the extra one after the last value is
            ' removed below.
            sCSVLine += sCSVvalue + _sDelimiter
        Next
        If sCSVLine.Length > 0 Then sCSVLine = sCSVLine.Substring(0, sCSVLine.Length - 1)
        Return sCSVLine
    End Function
    ''' <summary>
    ''' Writes all features as delimited text, with one section per class in a single file, or one
    ''' file per class when the SEPARATECSV setting is "1". Each class's header is built from its
    ''' JSON lines when its first line is met, may be replaced by templates, and becomes the
    ''' definition that drives every row. Any exception returns False with sErrorMsg filled in.
    ''' </summary>
    Public Function ConvertJFLtoCSV(ByVal sJFL As String, ByVal sCSV As String,
                                    ByVal bExcel As Boolean, ByVal bAsXYZ As Boolean, ByVal bIncludeSpecialFields As Boolean,
                                    ByRef sErrorMsg As String) As Boolean
        ' iPRIstep records how far the method got, so the catch can say which file could not be
        ' opened.
        Dim iPRIstep As Integer = 0
        Dim swCSV As StreamWriter = Nothing
        Dim bSeparateCSV = False
        Dim bIncludeCSVheader = True
        Dim sOutputFolder As String = Path.GetDirectoryName(sCSV)
        ' XYZ output is written without a header row.
        If bAsXYZ Then
            bIncludeCSVheader = False
        End If
        If pelritoUtils.GetConfigSetting("SEPARATECSV") = "1" Then
            bSeparateCSV = True
            ' In separate mode, each class file goes into a folder beside the output, named after
            ' the output file without its extension.
            sOutputFolder = Path.GetDirectoryName(sCSV) + "\" + Path.GetFileNameWithoutExtension(sCSV)
            Directory.CreateDirectory(sOutputFolder)
        End If
        ' A configured company value with a fixed prefix turns on the _bISESB column handling in
        ' ConvertSingleLineJSONtoCSV.
        If pelritoUtils.GetConfigSetting("COMPANY").ToUpper.StartsWith("BRIRERA") Then _bISESB = True
        ' JPG options are read from the output folder, which is the per-class subfolder in
        ' separate mode.
        _myExportHelper.ReadJPGOptions(sOutputFolder)

        ' Excel mode switches to tab delimiting and hyperlink formulas. These shared fields are
        ' not reset afterwards, so later calls on the same object keep them.
        If bExcel Then
            _bEportHyperLinks = True
            _sDelimiter = vbTab
            _myExportHelper.ForceHyperLinkExport()
        End If
        Dim classList As List(Of ExportHelper.ClassSummaryType) = _myExportHelper.ExtractClassList(sJFL)
        Dim singleClass As ExportHelper.ClassSummaryType
        ' The whole file is held in memory and scanned once per class, so every line is tested
        ' against each class in the list.
        Dim asJFLlines As String() = IO.File.ReadAllLines(sJFL)
        Try
            iPRIstep = 1

            iPRIstep = 2
            ' In single-file mode, one writer spans all classes; separate mode opens a writer per
            ' class inside the loop.
            If bSeparateCSV = False Then
                swCSV = New StreamWriter(sCSV)
            End If
            Dim bSeparatorNeeded As Boolean = True
            iPRIstep = 3
            For Each singleClass In classList
                Dim bHeaderWritten As Boolean = False
                If bSeparateCSV Then
                    ' Each class file is named with the class name plus the original extension,
                    ' inside the output folder. sCSV is overwritten, and only its extension
                    ' carries over to the next class.
                    sCSV = sOutputFolder + "\" + singleClass.sClass + Path.GetExtension(sCSV)
                    swCSV = New StreamWriter(sCSV)
                    bSeparatorNeeded = True
                End If
                Dim sCSVheader = ""
                Dim sCSVdefinition = ""
                For Each sJFLline In asJFLlines
                    ' Class names are compared without regard to case.
                    Dim sClass = ExtractJSONfield("_CLASS", sJFLline)
                    Dim sGeometry = ExtractJSONfield("_GEOM", sJFLline)
                    If sClass.ToUpper = singleClass.sClass.ToUpper Then
                        ' The header and definition are built from the first matching line, so
                        ' that line's geometry type decides the columns for the whole class.
                        If Not bHeaderWritten Then
                            sCSVheader = OutputCSVheaderFromJSONs(sClass, asJFLlines)
                            ' For point classes, the _GEOM column becomes X and Y, plus Z when
                            ' _b3DCSVExport is set. ConvertSingleLineJSONtoCSV fills these from
                            ' the geometry.
                            If sGeometry.StartsWith("POINT") Then
                                Dim sXYZ As String = "X" + _sDelimiter + "Y"
                                If _b3DCSVExport Then
                                    sXYZ = sXYZ + _sDelimiter + "Z"
                                End If
                                sCSVheader = sCSVheader.Replace("_GEOM", sXYZ)
                            End If
                            ' Without special fields, _CLASS and _GEOM are removed only where a
                            ' delimiter follows them, so an occurrence in the last column stays.
                            If bIncludeSpecialFields = False Then
                                sCSVheader = sCSVheader.Replace("_CLASS" + _sDelimiter, "").Replace("_GEOM" + _sDelimiter, "")
                            End If
                            ' The definition starts as a copy of the header; the template checks
                            ' may change either one by reference.
                            sCSVdefinition = sCSVheader
                            CheckForWellDefinedTemplate(sClass, sCSVheader, sCSVdefinition, _sDelimiter)
                            CheckForReportTemplate(sJFL, sCSVheader, sCSVdefinition)
                            ' XYZ mode replaces the definition with a fixed, comma-separated
                            ' column list.
                            If bAsXYZ Then sCSVdefinition = "Point Number,X,Y,Z,Attribute"

                            ' A blank line separates class sections in one file; the first
                            ' section, and each separate file, gets none.
                            If bSeparatorNeeded Then
                                bSeparatorNeeded = False
                            Else
                                swCSV.WriteLine("")
                            End If
                            If bIncludeCSVheader Then swCSV.WriteLine(sCSVheader)
                            bHeaderWritten = True
                        End If
                        Dim sCSVline As String = ConvertSingleLineJSONtoCSV(sJFLline, sCSVdefinition)
                        swCSV.WriteLine(sCSVline)
                    End If
                Next
                ' In separate mode, each class file is closed once its pass over the lines ends.
                If bSeparateCSV Then swCSV.Close()
            Next
            If bSeparateCSV = False Then swCSV.Close()

            Return True
        Catch ex As Exception
            ' Closes any open writer. The exception text is appended to the step message, or
            ' stands alone when no step message applies.
            If swCSV IsNot Nothing Then swCSV.Close()
            If iPRIstep = 1 Then sErrorMsg = "Input " + sJFL + " is Locked, unable to convert at this time"
            If iPRIstep = 2 Then sErrorMsg = "Output " + sCSV + " is Locked, unable to convert at this time"
            sErrorMsg += ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes every feature vertex as a numbered row "PointNum,X,Y,Z,Code". Point numbers run from
    ''' 1 across all features. Points use the class as their code, while each vertex of a line or
    ''' area gets the class with a running shape number, e.g. the second non-point feature of class
    ''' "Kerb" writes "Kerb2". The Excel, XYZ and special-field parameters are not read.
    ''' </summary>
    Public Function ConvertJFLtoSimpleXYZ(ByVal sJFL As String, ByVal sCSV As String,
                                    ByVal bExcel As Boolean, ByVal bAsXYZ As Boolean, ByVal bIncludeSpecialFields As Boolean,
                                    ByRef sErrorMsg As String) As Boolean
        Dim iPRIstep As Integer = 0
        Dim srJFL As StreamReader = Nothing
        ' The output file is created and its title row written before the try block.
        Dim swCSV As New StreamWriter(sCSV)

        Dim iPointNumber As Integer = 1
        Dim iPolygonNumber As Integer = 1
        Dim sTitle As String = "PointNum,X,Y,Z,Code"
        swCSV.WriteLine(sTitle)


        Try
            iPRIstep = 1
            srJFL = New StreamReader(sJFL)


            iPRIstep = 2
            Dim sJFLline = srJFL.ReadLine
            Do While (Not sJFLline Is Nothing)

                Dim sCode As String = ExtractJSONfield("_CLASS", sJFLline)
                Dim sGeometry As String = ExtractJSONfield("_GEOM", sJFLline)
                Dim sLine As String = ""
                ' Lines without a class or a geometry are skipped and use up no point number.
                If sCode <> "" And sGeometry <> "" Then
                    If sGeometry.StartsWith("POINT") Then
                        Dim pt As New dPT3d(sGeometry)
                        sLine = iPointNumber.ToString + "," + pt.asXYZ + "," + sCode
                        swCSV.WriteLine(sLine)
                        iPointNumber += 1
                    Else
                        Dim spts As New List(Of dPT3d)
                        WKTtoPTS(sGeometry, spts)
                        For Each pt In spts
                            sLine = iPointNumber.ToString + "," + pt.asXYZ + "," + sCode + iPolygonNumber.ToString
                            swCSV.WriteLine(sLine)
                            iPointNumber += 1
                        Next
                        ' The shape number advances once per non-point feature, not once per
                        ' vertex.
                        iPolygonNumber += 1
                    End If
                End If
                sJFLline = srJFL.ReadLine
            Loop
            srJFL.Close()
            swCSV.Close()
            Return True
        Catch
            If srJFL IsNot Nothing Then srJFL.Close()
            swCSV.Close()
            If iPRIstep = 1 Then sErrorMsg = "Input " + sJFL + " is Locked, unable to convert at this time"
            If iPRIstep = 2 Then sErrorMsg = "Output " + sCSV + " is Locked, unable to convert at this time"
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists each vertex with its feature id, class and a 1-based node number that restarts for
    ''' each feature; a point is written as node 1.
    ''' </summary>
    Public Function ConvertJFLtoXYZNodeList(ByVal sJFL As String, ByVal sCSV As String,
                                    ByVal bExcel As Boolean, ByVal bAsXYZ As Boolean, ByVal bIncludeSpecialFields As Boolean,
                                    ByRef sErrorMsg As String) As Boolean
        Dim iPRIstep As Integer = 0
        Dim srJFL As StreamReader = Nothing
        Dim swCSV As New StreamWriter(sCSV)

        Dim sTitle As String = "Foid,FeatClass,NodeNumber,X,Y,Z"
        swCSV.WriteLine(sTitle)


        Try
            iPRIstep = 1
            srJFL = New StreamReader(sJFL)

            iPRIstep = 2
            Dim sJFLline = srJFL.ReadLine
            Do While (Not sJFLline Is Nothing)
                Dim sClass As String = ExtractJSONfield("_CLASS", sJFLline)
                Dim sGeometry As String = ExtractJSONfield("_GEOM", sJFLline)
                Dim sFoid As String = ExtractJSONfield("_FOID", sJFLline)
                Dim sLine As String = ""
                If sClass <> "" And sGeometry <> "" Then
                    If sGeometry.StartsWith("POINT") Then
                        Dim pt As New dPT3d(sGeometry)
                        ' Fields are joined with plain commas and are not quoted.
                        sLine = sFoid + "," + sClass + ",1," + pt.asXYZ
                        swCSV.WriteLine(sLine)
                    Else
                        Dim spts As New List(Of dPT3d)
                        WKTtoPTS(sGeometry, spts)
                        Dim iNode As Integer = 1
                        For Each pt In spts
                            sLine = sFoid + "," + sClass + "," + CStr(iNode) + "," + pt.asXYZ
                            swCSV.WriteLine(sLine)
                            iNode += 1
                        Next
                    End If
                End If
                sJFLline = srJFL.ReadLine
            Loop
            srJFL.Close()
            swCSV.Close()
            Return True
        Catch
            If srJFL IsNot Nothing Then srJFL.Close()
            swCSV.Close()
            If iPRIstep = 1 Then sErrorMsg = "Input " + sJFL + " is Locked, unable to convert at this time"
            If iPRIstep = 2 Then sErrorMsg = "Output " + sCSV + " is Locked, unable to convert at this time"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads only the first line. Each column not starting with "_" becomes a Text field of length
    ''' 32, under a Point header named after the form file. The split is on a plain comma, so a
    ''' quoted header containing a comma is split. An empty file returns False before the output is
    ''' created.
    ''' </summary>
    Public Function ConvertCSVtoFormDefinition(ByVal sCSVFile As String, ByVal sForm As String) As Boolean
        Dim srCSV As New StreamReader(sCSVFile)
        Dim sHeader As String = srCSV.ReadLine
        srCSV.Close()
        If sHeader Is Nothing Then Return False
        Dim swJSON As New StreamWriter(sForm)
        ' The short name is the first character of the form file name.
        swJSON.WriteLine("{FeatureType:" + Chr(34) + "Point" + Chr(34) + ",FeatureStyling:" + Chr(34) + "Blue,4" + Chr(34) + ",Preview:" + Chr(34) + "_FOID" + Chr(34) + ",FeatureShortName:" + Chr(34) + Path.GetFileNameWithoutExtension(sForm).Substring(0, 1) + Chr(34) + "},")
        swJSON.WriteLine("[")
        Dim asHeaders As String() = sHeader.Split(",")
        For Each sField In asHeaders
            ' Quotes are removed before the underscore test, so a quoted "_FOID" header is also
            ' skipped.
            sField = sField.Replace(Chr(34), "")
            If sField.StartsWith("_") Then
                Continue For
            End If
            Dim sOutputLine As String = "{FieldName:" + Chr(34) + sField + Chr(34) + ",FieldType:" + Chr(34) + "Text" + Chr(34) + ",FieldLength:" + Chr(34) + "32" + Chr(34) + "},"
            swJSON.WriteLine(sOutputLine)
        Next
        swJSON.WriteLine("]")
        swJSON.Close()
        Return True
    End Function

    ''' <summary>
    ''' Builds a text field from a dictionary line. Column 2 gives the length, "required" in column
    ''' 3 sets Mandatory, and column 4 gives a description that is dropped when it equals the field
    ''' name. Every piece ends in a comma, which the caller trims before wrapping the result in
    ''' braces.
    ''' </summary>
    Private Function DDFTextField(ByVal sLine As String, ByVal sFieldName As String) As String
        Dim bMandatory As Boolean = False
        Dim iLength As Integer = getCSVFieldI(2, sLine, ",")
        If getCSVField(3, sLine, ",").Trim = "required" Then bMandatory = True
        Dim sTidyName As String = getCSVField(4, sLine, ",").Replace(Chr(34), "").Trim
        If sTidyName = sFieldName Then
            sTidyName = ""
        End If

        Dim sOut As String = "FieldName:" + Chr(34) + sFieldName + Chr(34) + ","
        If sTidyName <> "" Then
            sOut += "FieldDesc:" + Chr(34) + sTidyName + Chr(34) + ","
        End If
        sOut += "FieldType:" + Chr(34) + "Text" + Chr(34) + ","
        sOut += "FieldLength:" + Chr(34) + CStr(iLength) + Chr(34) + ","
        If bMandatory Then
            sOut += "Mandatory:" + Chr(34) + "True" + Chr(34) + ","
        End If
        Return sOut
    End Function

    ''' <summary>
    ''' Builds a photo field: column 2 is the required flag and column 3 the description. No length
    ''' is written.
    ''' </summary>
    Private Function DDFPhotoField(ByVal sLine As String, ByVal sFieldName As String) As String
        Dim bMandatory As Boolean = False
        If getCSVField(2, sLine, ",").Trim = "required" Then bMandatory = True

        Dim sTidyName As String = getCSVField(3, sLine, ",").Replace(Chr(34), "").Trim
        If sTidyName = sFieldName Then
            sTidyName = ""
        End If
        Dim sOut As String = "FieldName:" + Chr(34) + sFieldName + Chr(34) + ","
        If sTidyName <> "" Then
            sOut += "FieldDesc:" + Chr(34) + sTidyName + Chr(34) + ","
        End If
        sOut += "FieldType:" + Chr(34) + "Photo" + Chr(34) + ","
        If bMandatory Then
            sOut += "Mandatory:" + Chr(34) + "True" + Chr(34) + ","
        End If
        Return sOut
    End Function

    ''' <summary>
    ''' Consumes the lines after the menu line that are indented by six spaces, starting at index 1.
    ''' Index 0 is the current line, which the caller removes. Removing the entries here keeps the
    ''' caller from reading them as fields. "name,[code]" becomes "code| name", and an entry marked
    ''' "default" sets the default, with the last one winning. The entries may run to the end of the
    ''' file.
    ''' </summary>
    Private Function DDFListField(ByVal sLine As String, ByVal sFieldName As String, ByVal sLines As List(Of String)) As String
        Dim bMandatory As Boolean = False
        If getCSVField(2, sLine, ",").Trim = "required" Then bMandatory = True
        Dim sTidyName As String = getCSVField(3, sLine, ",").Replace(Chr(34), "").Trim

        Dim sListEntries As String = ""
        If sTidyName = sFieldName Then
            sTidyName = ""
        End If
        Dim sListDefault As String = ""
        ' Entries continue while the next line starts with six spaces and stop at the first line
        ' that does not.
        Do While sLines.Count > 1 AndAlso sLines(1).StartsWith("      ")
            Dim sEntry As String = sLines(1).Replace(Chr(34), "").Trim
            sEntry = ReplaceExtendedChars(sEntry)
            ' An entry without a comma is kept as its trimmed text. For example, "Oak,[OK]"
            ' becomes "OK| Oak", while an entry whose second part contains "default" is stored by
            ' name and also becomes the default.
            If sEntry.Contains(",") Then
                Dim sEntryName As String = getCSVField(0, sEntry, ",")
                Dim sEntryMeta As String = getCSVField(1, sEntry, ",")
                If sEntryMeta.StartsWith("[") Then
                    'pick list
                    sEntry = sEntryMeta.Replace("[", "").Replace("]", "") + "| " + sEntryName
                Else
                    If sEntryMeta.Contains("default") Then
                        sEntry = sEntryName
                        sListDefault = sEntry
                    Else
                        sEntry = sEntryName
                    End If
                End If
            End If
            sListEntries += sEntry + ","
            sLines.RemoveAt(1)
        Loop

        Dim sOut As String = "FieldName:" + Chr(34) + sFieldName + Chr(34) + ","
        If sTidyName <> "" Then
            sOut += "FieldDesc:" + Chr(34) + sTidyName + Chr(34) + ","
        End If
        sOut += "FieldType:" + Chr(34) + "List" + Chr(34) + ","
        ' All entries go into one quoted, comma-separated string, with the trailing comma trimmed.
        sOut += "ListEntries:" + Chr(34) + sListEntries.Trim(",") + Chr(34) + ","
        If sListDefault <> "" Then
            sOut += mkJSONpair("Default", sListDefault) + ","
        End If
        If bMandatory Then
            sOut += "Mandatory:" + Chr(34) + "True" + Chr(34) + ","
        End If
        Return sOut
    End Function

    ''' <summary>
    ''' Builds a numeric field with its length fixed at 10. Column 2 gives the decimals, 3 the min,
    ''' 4 the max, 5 the default, 6 the required flag and 7 the description. A min or max of zero is
    ''' left out, so a zero bound is never written.
    ''' </summary>
    Private Function DDFNumericField(ByVal sLine As String, ByVal sFieldName As String) As String
        Dim bMandatory As Boolean = False
        Dim iLength As Integer = 10
        Dim iDP As Integer = getCSVFieldI(2, sLine, ",")
        Dim dMin As Double = getCSVFieldN(3, sLine, ",")
        Dim dMax As Double = getCSVFieldN(4, sLine, ",")
        Dim sDefault As String = getCSVField(5, sLine, ",").Trim
        If getCSVField(6, sLine, ",").Trim = "required" Then bMandatory = True
        Dim sTidyName As String = getCSVField(7, sLine, ",").Replace(Chr(34), "").Trim
        If sTidyName = sFieldName Then
            sTidyName = ""
        End If
        Dim sOut As String = "FieldName:" + Chr(34) + sFieldName + Chr(34) + ","
        If sTidyName <> "" Then
            sOut += "FieldDesc:" + Chr(34) + sTidyName + Chr(34) + ","
        End If
        sOut += "FieldType:" + Chr(34) + "Numeric" + Chr(34) + ","
        sOut += "FieldLength:" + Chr(34) + CStr(iLength) + Chr(34) + ","
        sOut += "FieldDecimals:" + Chr(34) + CStr(iDP) + Chr(34) + ","
        If dMin <> 0 Then
            sOut += "Min:" + Chr(34) + CStr(dMin) + Chr(34) + ","
        End If
        If dMax <> 0 Then
            sOut += "Max:" + Chr(34) + CStr(dMax) + Chr(34) + ","
        End If
        If sDefault <> "" Then
            sOut += "Default:" + Chr(34) + sDefault + Chr(34) + ","
        End If
        If bMandatory Then
            sOut += "Mandatory:" + Chr(34) + "True" + Chr(34) + ","
        End If
        Return sOut
    End Function

    ''' <summary>
    ''' Caption lines become a 32-character text field whose name has " Section" appended; the rest
    ''' of the line is not read.
    ''' </summary>
    Private Function DDFSectionField(ByVal sLine As String, ByVal sFieldName As String) As String
        Dim sOut As String = "FieldName:" + Chr(34) + sFieldName + " Section" + Chr(34) + ","
        sOut += "FieldType:" + Chr(34) + "Text" + Chr(34) + ","
        sOut += "FieldLength:" + Chr(34) + "32" + Chr(34) + ","
        Return sOut
    End Function

    ''' <summary>
    ''' Builds a date field. "auto" in column 2 together with "dmy" in column 3 gives the default
    ''' "!D"; the description comes from column 6.
    ''' </summary>
    Private Function DDFDateField(ByVal sLine As String, ByVal sFieldName As String) As String
        Dim sDefault As String = ""
        If getCSVField(2, sLine, ",").Trim = "auto" Then
            If getCSVField(3, sLine, ",").Trim = "dmy" Then
                sDefault = "!D"
            End If
        End If
        Dim sTidyName As String = getCSVField(6, sLine, ",").Replace(Chr(34), "").Trim
        If sTidyName = sFieldName Then
            sTidyName = ""
        End If
        Dim sOut As String = "FieldName:" + Chr(34) + sFieldName + Chr(34) + ","
        If sTidyName <> "" Then
            sOut += "FieldDesc:" + Chr(34) + sTidyName + Chr(34) + ","
        End If
        sOut += "FieldType:" + Chr(34) + "Date/Time" + Chr(34) + ","
        If sDefault <> "" Then
            sOut += "Default:" + Chr(34) + sDefault + Chr(34) + ","
        End If
        Return sOut
    End Function

    ''' <summary>
    ''' Treats the dictionary lines as a queue, reading oLines(0) and removing it on each pass. A
    ''' quoted header line with type point, line or area starts a feature and asks the user whether
    ''' to create it; Yes opens a form file at GetFormFilePath. Field lines are written only while a
    ''' form is open, and a blank line closes the form.
    ''' </summary>
    Public Function ConvertTXTtoFormDefinition(ByVal sTXTFile As String, ByVal sForm As String) As Boolean
        'read extended ascii
        Dim oLines As List(Of String) = File.ReadAllLines(sTXTFile, GetEncoding("iso-8859-1")).ToList
        Dim swJSON As StreamWriter = Nothing
        Dim bFeatureRecordStarted As Boolean = False
        Do
            Dim sLine As String = oLines(0)
            If sLine Is Nothing Then Exit Do
            sLine = sLine.TrimEnd
            ' A line starting with a quote is a feature header. Spaces in the name become
            ' underscores and brackets are dropped, e.g. "Tree (Single)" becomes "Tree_Single".
            If sLine.StartsWith(Chr(34)) Then
                bFeatureRecordStarted = False
                Dim sDefaultStyle As String = ""
                Dim sFeatureName As String = getCSVField(0, sLine, ",").Replace(Chr(34), "").Trim
                sFeatureName = sFeatureName.Replace(" ", "_")
                sFeatureName = sFeatureName.Replace("(", "").Replace(")", "")
                Dim sType As String = getCSVField(1, sLine, ",").Replace(Chr(34), "").Trim
                If sType = "point" Then
                    bFeatureRecordStarted = True
                    sType = "Point"
                    sDefaultStyle = "Blue" + "," + "4"
                End If
                If sType = "line" Then
                    bFeatureRecordStarted = True
                    sType = "Linear"
                    sDefaultStyle = "Green" + "," + "1"
                End If
                If sType = "area" Then
                    bFeatureRecordStarted = True
                    sType = "Area"
                    sDefaultStyle = "Purple" + "," + "1"
                End If
                If bFeatureRecordStarted Then
                    ' Declining leaves swJSON as Nothing, so the field lines that follow are
                    ' ignored until the next header.
                    If MsgBox("Create '" + sFeatureName + "' Form", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        swJSON = New StreamWriter(GetFormFilePath(sFeatureName))
                        Dim sHeaderLine = "{FeatureType:" + Chr(34) + sType + Chr(34) + ",FeatureStyling:" + Chr(34) + sDefaultStyle + Chr(34) + ",Preview:" + Chr(34) + "_FOID" + Chr(34) + ",FeatureShortName:" + Chr(34) + sFeatureName.Substring(0, 1) + Chr(34) + "},"
                        swJSON.WriteLine(sHeaderLine)
                        swJSON.WriteLine("[")
                    End If
                End If
            ElseIf sLine = "" Then
                bFeatureRecordStarted = False
                If Not swJSON Is Nothing Then
                    swJSON.WriteLine("]")
                    swJSON.Close()
                    swJSON = Nothing
                End If
            Else
                ' Field lines outside an open form are skipped.
                Dim bInARecord As Boolean = Not swJSON Is Nothing
                If bInARecord Then
                    Dim sDDFField As String = getCSVField(0, sLine, ",").Replace(Chr(34), "").Trim
                    Dim sDataType As String = getCSVField(1, sLine, ",").Trim
                    Dim sJSONoutputline As String = ""
                    If sDataType = "text" Then
                        sJSONoutputline = DDFTextField(sLine, sDDFField)
                    End If
                    If sDataType = "numeric" Then
                        sJSONoutputline = DDFNumericField(sLine, sDDFField)
                    End If
                    If sDataType = "date" Then
                        sJSONoutputline = DDFDateField(sLine, sDDFField)
                    End If
                    If sDataType = "caption" Then
                        sJSONoutputline = DDFSectionField(sLine, sDDFField)
                    End If
                    ' Menu lines receive the whole queue so DDFListField can remove their indented
                    ' entries before this loop reads them as fields.
                    If sDataType = "menu" Then
                        'menu|default Hatch
                        sJSONoutputline = DDFListField(sLine, sDDFField, oLines)
                    End If
                    If sDataType = "filename" Then
                        sJSONoutputline = DDFPhotoField(sLine, sDDFField)
                    End If

                    ' The builder's trailing comma is trimmed and the result is wrapped in braces
                    ' with a comma for the array. An unrecognised data type writes "{},".
                    sJSONoutputline = "{" + sJSONoutputline.Trim(",") + "},"
                    swJSON.WriteLine(sJSONoutputline)
                End If
            End If
            ' Removing the processed line makes the next one index 0, and the loop ends when the
            ' queue is empty.
            oLines.RemoveAt(0)
        Loop Until oLines.Count = 0
        ' Closes a form still open at the end of the file, so the last feature needs no trailing
        ' blank line.
        If Not swJSON Is Nothing Then
            swJSON.WriteLine("]")
            swJSON.Close()
        End If
        Return True
    End Function

End Class
