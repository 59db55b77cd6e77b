' Converts several field-definition sources into form definition files, turns JFL feature files
' into HTML, and provides helpers that build MID/MIF attribute, geometry, style and column text.
' JFL input is read one JSON record per line, and pelritoUtils pulls _CLASS, _GEOM and other
' values out of each line. The spreadsheet and JFL form writers emit a brace-wrapped header line,
' then "[", one brace-wrapped field entry per line, then "]". ConvertJFLtoFormDefinition shares
' one StreamReader with IntelligentFieldExamination, which rewinds it, so the caller must restore
' its position afterwards. The HTML table path writes a page header, then a table header and rows
' for each class, then the closing tags.
Imports System.IO

Partial Public Class JFLtoASCII

    ''' <summary>
    ''' Reads a tab-separated spreadsheet and writes one form file per feature class, taken from
    ''' column 0. Rows of a class must be contiguous, because each change of class closes the
    ''' current form and, after a Yes/No prompt, starts a new one. Columns used are 1 field name, 2
    ''' source type, 3 length, 4 edit flag, 7 geometry type and 8 list labels. A form that ends with
    ''' no editable fields is deleted. A class that reappears later is prompted for again, and its
    ''' form file is rewritten from the start. Always returns True.
    ''' </summary>
    Public Function ConvertSPREADSHEETtoFormDefinition(ByVal sTXTFile As String, sForm As String) As Boolean
        '*******************************************************************************
        'ONLY CURRENTLY WORKS FOR WHE SPREADSHEET IS FROM THE FEATURE SET UP TAB IN VROOM
        'Problematic...
        'At the moment just driving using the kmlid (very unsophisteciated)
        'Only creates new forms (no updates)
        '*******************************************************************************
        Dim myListBufferStage1 As List(Of String) = IO.File.ReadAllLines(sTXTFile, System.Text.Encoding.GetEncoding("iso-8859-1")).ToList
        ' Writer for the current class's form; Nothing while no form is open, which includes after
        ' the user declines a class.
        Dim swForm As System.IO.StreamWriter = Nothing
        Dim sClass As String = ""
        ' Count of editable fields written to the current form; zero at close means the form file
        ' is deleted.
        Dim iFields As Integer = 0

        Do
            ' Lines are consumed from the front of the list, so the loop ends once every line has
            ' been taken.
            Dim sLine As String = myListBufferStage1(0).TrimEnd
            myListBufferStage1.RemoveAt(0)

            ' Header row of the sheet, identified by its first column title; it never changes the
            ' current class.
            If sLine.StartsWith("Feature Name") Then
                Continue Do
            Else

                ' A row starting with a comma has an empty class, so blanking it changes the class
                ' to "". That closes the open form without opening another.
                If sLine.StartsWith(",") Then
                    sLine = ""
                End If

                Dim sNewClass As String = pelritoUtils.getCSVField(0, sLine, vbTab).Trim
                If sNewClass <> sClass Then
                    ' Closes the previous form by terminating the list with "]". If none of its
                    ' rows had edit flag Y, the file is removed so that empty forms are not left
                    ' behind.
                    If sClass <> "" And Not swForm Is Nothing Then
                        swForm.WriteLine("]")
                        swForm.Close()
                        swForm = Nothing
                        If iFields = 0 Then
                            pelritoUtils.DeleteFile(pelritoUtils.GetFormFilePath(sClass))
                        End If
                        sClass = ""
                    End If

                    If sNewClass <> "" Then
                        ' If the user declines, no form is opened and rows of that class are
                        ' ignored until the class changes.
                        If MsgBox("Create '" & sNewClass & "' Form", vbYesNo) = MsgBoxResult.Yes Then
                            Dim sStyle As String = ""
                            ' The geometry column is lowercased before matching: "point" or blank
                            ' gives Point with Blue,4, "line" or "linear" gives Linear with
                            ' Green,1, and "area" gives Area with Purple,1. Any other text, such
                            ' as "polygon", is written lowercased with an empty style.
                            Dim sFeature As String = pelritoUtils.getCSVField(7, sLine, vbTab).Trim.ToLower
                            If sFeature = "point" Or sFeature = "" Then
                                sFeature = "Point"
                                sStyle = "Blue,4"
                            End If
                            If sFeature = "line" Then
                                sFeature = "Linear"
                                sStyle = "Green,1"
                            End If
                            If sFeature = "linear" Or sFeature = "line" Then
                                sFeature = "Linear"
                                sStyle = "Green,1"
                            End If

                            If sFeature = "area" Then
                                sFeature = "Area"
                                sStyle = "Purple,1"
                            End If

                            swForm = New System.IO.StreamWriter(pelritoUtils.GetFormFilePath(sNewClass))
                            ' The short name is the first character of the class, so class "Valve"
                            ' gives FeatureShortName "V", and classes sharing a first letter share
                            ' a short name.
                            Dim sHdr As String = "{FeatureType:""" & sFeature & """,FeatureStyling:""" & sStyle & """,Preview:""_FOID"",FeatureShortName:""" & sNewClass.Substring(0, 1) & """},"
                            swForm.WriteLine(sHdr)
                            swForm.WriteLine("[")
                        End If
                        ' The class is recorded even when the prompt was declined, so later rows
                        ' of the same class are not prompted again; with swForm Nothing they are
                        ' ignored.
                        sClass = sNewClass
                        iFields = 0
                    End If
                End If

                If Not swForm Is Nothing Then
                    ' Quotes are stripped from the field name and the list labels because both are
                    ' placed inside double quotes in the output.
                    Dim sField As String = pelritoUtils.getCSVField(1, sLine, vbTab).Replace("""", "").Trim
                    Dim sDBaseType As String = pelritoUtils.getCSVField(2, sLine, vbTab).Trim
                    Dim sDBaseLen As String = pelritoUtils.getCSVField(3, sLine, vbTab).Trim
                    ' Decimal places default to 3, but only Numeric fields write them.
                    Dim sDBaseDecs As String = "3"
                    Dim sEdit As String = pelritoUtils.getCSVField(4, sLine, vbTab).Trim
                    Dim sLabelList As String = pelritoUtils.getCSVField(8, sLine, vbTab).Replace("""", "").Trim
                    Dim sDescription As String = sField
                    Dim KMTdefault As String = ""

                    ' Only rows marked Y in the edit column become fields and count toward
                    ' iFields.
                    If sEdit = "Y" Then
                        iFields = iFields + 1
                        ' Source type mapping: unsigned and signed integers become Numeric with 0
                        ' decimals, floats become Numeric with 3, dates become Date/Time with
                        ' default "!D", booleans become a Yes,No list, and anything else becomes
                        ' Text.
                        If sDBaseType = "ds_uint" Then
                            sDBaseType = "Numeric"
                            sDBaseDecs = "0"
                        ElseIf sDBaseType = "ds_int" Then
                            sDBaseType = "Numeric"
                            sDBaseDecs = "0"
                        ElseIf sDBaseType = "ds_float" Then
                            sDBaseType = "Numeric"
                            sDBaseDecs = "3"
                        ElseIf sDBaseType = "ds_date" Then
                            sDBaseType = "Date/Time"
                            KMTdefault = "!D"
                        ElseIf sDBaseType = "ds_bool" Then
                            sDBaseType = "List"
                            sLabelList = "Yes,No"
                        Else
                            sDBaseType = "Text"
                        End If

                        ' A non-empty label list turns any type into a List, so a ds_int row with
                        ' labels "A,B" is written as a List with entries A,B and no length.
                        If sLabelList <> "" Then
                            sDBaseType = "List"
                        End If

                        If sDBaseType <> "" Then
                            ' Each property is appended with a trailing comma; the Trim before
                            ' writing removes the last one before the entry is wrapped in braces.
                            Dim sFld As String = "FieldName:""" & sField & ""","
                            sFld = sFld & "FieldDesc:""" & sDescription & ""","
                            If sDBaseType = "Text" Then
                                sFld = sFld & "FieldType:""Text"","
                                sFld = sFld & "FieldLength:""" & sDBaseLen & ""","
                            End If
                            If sDBaseType = "List" Then
                                sFld = sFld & "FieldType:""List"","
                                sFld = sFld & "ListEntries:""" & sLabelList & ""","
                            End If
                            If sDBaseType = "Date/Time" Then
                                sFld = sFld & "FieldType:""Date/Time"","
                            End If
                            If sDBaseType = "Numeric" Then
                                sFld = sFld & "FieldType:""Numeric"","
                                sFld = sFld & "FieldLength:""" & sDBaseLen & ""","
                                sFld = sFld & "FieldDecimals:""" & sDBaseDecs & ""","
                            End If
                            If KMTdefault <> "" Then
                                sFld = sFld & "FieldDefault:""" & KMTdefault & ""","
                            End If

                            swForm.WriteLine("{" & sFld.Trim(","c) & "}")

                        End If
                    End If
                End If
            End If
        Loop While (myListBufferStage1.Count > 0)

        ' Closes the form still open at the end of the input, again deleting it when it received
        ' no fields.
        If Not swForm Is Nothing Then
            swForm.WriteLine("]")
            swForm.Close()
            If iFields = 0 Then pelritoUtils.DeleteFile(pelritoUtils.GetFormFilePath(sClass))
        End If
        Return True
    End Function
    ''' <summary>
    ''' Scans the whole JFL reader from the start and decides whether one field of one class should
    ''' be a List. It collects up to 20 distinct non-empty values while counting every record of the
    ''' class. The field becomes a List only when 2 to 19 distinct values were seen across at least
    ''' 10 records; otherwise sFieldType and sFieldList keep what the caller passed in. For example,
    ''' 12 records holding only "A" and "B" give List "A,B". The reader is left at its end.
    ''' </summary>
    Private Sub IntelligentFieldExamination(sr As System.IO.StreamReader, ByVal sClass As String, ByVal sField As String, ByRef sFieldType As String, ByRef sFieldList As String)
        Dim myList As New List(Of String)
        Dim iCount As Integer
        ' Rewinds to the first record regardless of where the caller had read to.
        sr.BaseStream.Seek(0, IO.SeekOrigin.Begin)
        sr.DiscardBufferedData()
        Do
            Dim sLine As String = sr.ReadLine
            If sLine Is Nothing Then
                Exit Do
            End If
            Dim sThisClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sThisClass = sClass Then
                Dim sValue As String = pelritoUtils.ExtractJSONfield(sField, sLine)
                If sValue <> "" Then
                    If Not myList.Contains(sValue) Then
                        ' Once 20 distinct values are held, no more are added, so the count stops
                        ' at 20 and that rules out a List below.
                        If myList.Count < 20 Then
                            myList.Add(sValue)
                        End If
                    End If
                End If
                ' Counts every record of the class, including those whose value is empty or
                ' already seen.
                iCount = iCount + 1
            End If
        Loop
        'Just work on what's been collected
        If myList.Count > 1 Then
            ' A count of 20 means there may be more distinct values than were kept, so such fields
            ' keep their incoming type.
            If myList.Count < 20 Then
                If iCount >= 10 Then
                    sFieldType = "List"
                    sFieldList = ""

                    For Each sVal As String In myList
                        sFieldList = sFieldList & sVal & ","
                    Next
                    sFieldList = sFieldList.Trim(","c)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes form definitions from JFL records, using the first qualifying record of a class as
    ''' the field template. With bMulti the form path must contain "\MULTIPLE.", which is replaced
    ''' by the class name so each class gets its own file. Without bMulti only one form is written,
    ''' to sForm, and the scan then stops. bExtended without bMulti restricts output to the class
    ''' whose name matches the form's file name, ignoring case. Always returns True.
    ''' </summary>
    Public Function ConvertJFLtoFormDefinition(sJFLFile As String, sForm As String, bMulti As Boolean, Optional ByVal bExtended As Boolean = False) As Boolean
        '*******************************************************************************
        'Problematic...
        'At the moment just driving using the kmlid (very unsophisteciated)
        'Very bodgy - as if something is present for just one line, treat as LWMIF
        'Only creates new forms (no updates)
        '*******************************************************************************
        Dim sLine As String = ""
        Dim srJFL As New StreamReader(sJFLFile)
        ' Number of lines read so far, used to skip back to this point after each field
        ' examination rewinds the reader.
        Dim main_pos As Long = 0
        Do

            'Loop through the JFL
            Dim sJFLLine As String = srJFL.ReadLine
            If sJFLLine Is Nothing Then
                Exit Do
            End If

            'Save where we are in case when get to examine single field values
            main_pos = main_pos + 1

            'Get the feature class
            Dim sFeatureClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sJFLLine)

            If bExtended And Not bMulti Then
                Dim sFormName As String = System.IO.Path.GetFileNameWithoutExtension(sForm)
                If sFeatureClass.ToUpper <> sFormName.ToUpper Then
                    sFeatureClass = ""
                End If
            End If

            ' Classes containing a colon are skipped.
            If sFeatureClass.Contains(":") Then
                sFeatureClass = ""
            End If
            If sFeatureClass <> "" Then
                sLine = sJFLLine
                Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sJFLLine)

                Dim sOutPutForm As String = sForm
                If bMulti Then
                    ' For class Pole a path ending "\MULTIPLE.x" becomes "\Pole.x". An existing
                    ' file is never overwritten, so later records of a class that already received
                    ' a form here are skipped.
                    sOutPutForm = sForm.Replace("\MULTIPLE.", "\" & sFeatureClass & ".")
                    If System.IO.File.Exists(sOutPutForm) Then
                        sOutPutForm = ""
                    End If
                End If
                If sOutPutForm <> "" Then

                    Dim sw As StreamWriter = New StreamWriter(sOutPutForm)

                    'Need to parse the example (first) line so we know the fields
                    Dim myKMTfields As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sLine)

                    'Write out a standard form header
                    Dim sFeature As String = "Point"
                    ' The geometry type comes from the WKT prefix of _GEOM: LINESTRING gives
                    ' Linear, POLYGON gives Area, and anything else, including a missing geometry,
                    ' gives Point.
                    If sGEOM.StartsWith("LINESTRING") Then sFeature = "Linear"
                    If sGEOM.StartsWith("POLYGON") Then sFeature = "Area"
                    ' Unlike the spreadsheet writer, this header uses quoted key names and sets
                    ' MapAnno to 0 with a fixed Blue,1 style.
                    Dim sHDR As String = """FeatureShortName"":""" & sFeatureClass.Substring(0, 1) & ""","
                    sHDR = sHDR & """FeatureType"":""" & sFeature & ""","
                    sHDR = sHDR & """FeatureStyling"":""Blue,1"","
                    sHDR = sHDR & """MapAnno"":""0"""
                    sHDR = "{" & sHDR & "},"
                    sw.Write(sHDR & Environment.NewLine & "[" & Environment.NewLine)

                    For Each sField As String In myKMTfields
                        ' Fields starting with an underscore and a fixed set of bookkeeping names
                        ' are left out of the form. Matching is by case-sensitive prefix, so
                        ' "projectcode" is dropped too.
                        If sField.StartsWith("_") Then Continue For
                        If sField.StartsWith("llgeom") Then Continue For
                        If sField.StartsWith("featclass") Then Continue For
                        If sField.StartsWith("company") Then Continue For
                        If sField.StartsWith("fielduser") Then Continue For
                        If sField.StartsWith("project") Then Continue For
                        If sField.StartsWith("jobname") Then Continue For
                        If sField.StartsWith("EDITTED") Then Continue For

                        ' Fields default to Text of length 32 unless the examination finds a short
                        ' value list.
                        Dim sType As String = "Text"
                        Dim sList As String = ""
                        Dim sField_text As String = ""

                        ' Each field triggers a full pass over the file, so the work grows with
                        ' fields times records.
                        IntelligentFieldExamination(srJFL, sFeatureClass, sField, sType, sList)
                        ' IntelligentFieldExamination rewinds this same reader and reads it to the
                        ' end, so rewind it and read past the main_pos lines already read.
                        ' DiscardBufferedData drops text already buffered from the old position.
                        srJFL.BaseStream.Seek(0, IO.SeekOrigin.Begin)
                        srJFL.DiscardBufferedData()
                        For iLine As Long = 1 To main_pos
                            srJFL.ReadLine()
                        Next

                        If sType = "Text" Then sField_text = "{FieldName:""" & sField & """,FieldType:""Text"",FieldLength:""32""},"
                        If sType = "List" Then sField_text = "{FieldName:""" & sField & """,FieldType:""List"",ListEntries:""" & sList & """},"
                        sw.WriteLine(sField_text)
                    Next
                    sw.WriteLine("]")
                    sw.Close()
                    ' In single-form mode, the first form written ends the scan.
                    If Not bMulti Then
                        'Only wanted first line
                        Exit Do
                    End If
                End If
            End If
        Loop
        srJFL.Close()
        Return True
    End Function

    ''' <summary>
    ''' Turns nested list text into extra form properties. The text is split on "}", and fields 0
    ''' and 1 of a colon split of each piece give a group name and its values; braces and commas are
    ''' dropped from the name. Each group becomes name List:"values", and the groups are joined with
    ''' commas.
    ''' </summary>
    Private Function ProcessNesting(sList As String) As String
        Dim sItems() = sList.Split("}"c)
        Dim sReturnString As String = ""
        For Each sItem As String In sItems
            Dim sGroupName As String = pelritoUtils.getCSVField(0, sItem, ":")
            Dim sVals As String = pelritoUtils.getCSVField(1, sItem, ":")
            If sGroupName <> "" Then
                sGroupName = sGroupName.Replace("{", "").Replace(",", "")
                sReturnString = sReturnString & sGroupName & " List:" & Chr(34) & sVals & Chr(34) & ","

            End If
        Next
        If sReturnString <> "" Then
            ' Drops the trailing comma left by the last group; an empty result stays empty.
            sReturnString = sReturnString.Substring(0, sReturnString.Length - 1)
        End If

        Return sReturnString
    End Function
    ''' <summary>
    ''' Converts an ATP definition file line by line into form field entries. Only lines that start
    ''' with "[" and are longer than 10 characters are read. Their first 7 characters are dropped,
    ''' then comma field 0 is the field name, field 1 is the type code, and the text after "=" is
    ''' the definition. Lines with no type code, or with a "!K" definition, produce no entry. Only
    ''' field entries are written, each ending in a comma, with no form header or brackets. Always
    ''' returns True.
    ''' </summary>
    Public Function ConvertATPtoFormDefinition(sATPFile As String, sForm As String) As Boolean
        Dim srATP As New StreamReader(sATPFile)
        Dim swForm As System.IO.StreamWriter = New System.IO.StreamWriter(sForm)
        Dim sLastField As String = ""

        Do
            Dim sATPLine As String = srATP.ReadLine
            If sATPLine Is Nothing Then
                Exit Do
            End If

            'just , fields
            If sATPLine.StartsWith("[") And sATPLine.Length > 10 Then
                Dim bSkipField As Boolean = False

                sATPLine = sATPLine.Substring(7)
                Dim sField As String = pelritoUtils.getCSVField(0, sATPLine, ",").Trim
                Dim sDBTypes As String = pelritoUtils.getCSVField(1, sATPLine, ",")
                If sDBTypes = "" Then

                    'End of form usually
                    bSkipField = True

                Else

                    'Extract things from the ATP line
                    ' The type code is a letter, a two-digit length, then two-digit decimals, read
                    ' only when the code has at least 6 characters. For example, "C30" gives type
                    ' C, length 30, decimals 0. The code must have at least 3 characters.
                    Dim iDBFieldLen As Integer = pelritoUtils.ToInt(sDBTypes.Substring(1, 2))
                    Dim iDBDec As Integer = 0
                    If sDBTypes.Length >= 6 Then
                        iDBDec = pelritoUtils.ToInt(sDBTypes.Substring(3, 2))
                    End If

                    ' The definition carries defaults, list entries and flags: "!K" marks the key
                    ' field, and a leading "*" marks a mandatory field.
                    Dim sATPDef As String = pelritoUtils.getCSVField(1, sATPLine, "=")
                    If sATPDef = "!K" Then
                        'key (id) field
                        bSkipField = True
                    End If

                    If Not bSkipField Then
                        Dim bMandatory As Boolean = False
                        If sATPDef.StartsWith("*") Then
                            bMandatory = True
                            sATPDef = sATPDef.Substring(1)
                        End If
                        Dim sFieldLine As String = "{" & ExportHelper.mkJSONpair("FieldName", sField) & ","
                        Dim sDefault As String = ""
                        Dim sNestedField As String = ""
                        Dim sNestedLists As String = ""
                        ' The first character of the type code picks the output: L gives a List, N
                        ' gives Numeric, and anything else gives Text, Photo or Sketch.
                        Select Case sDBTypes.Substring(0, 1)
                            Case "L"
                                ' A list definition may begin with a "!" default followed by a
                                ' comma and the entries. For example, "!A,A,B,C" gives default
                                ' "!A" and entries "A,B,C".
                                If sATPDef.StartsWith("!") Then
                                    sDefault = pelritoUtils.getCSVField(0, sATPDef, ",")
                                    Dim iComma As Integer = sATPDef.IndexOf(",")
                                    If iComma > 0 Then
                                        sATPDef = sATPDef.Substring(iComma + 1)
                                    End If
                                End If

                                If sATPDef.StartsWith(" ,") Then
                                    sATPDef = sATPDef.Substring(2)
                                End If

                                ' A definition opening with "{" holds lists that depend on the
                                ' previous field's value. This field is therefore tied to
                                ' sLastField as its NestedField, the lists become extra
                                ' properties, and ListEntries is left empty.
                                If sATPDef.StartsWith("{") Then
                                    sNestedField = sLastField
                                    sNestedLists = ProcessNesting(sATPDef)
                                    sATPDef = ""
                                End If


                                sFieldLine = sFieldLine & ExportHelper.mkJSONpair("FieldType", "List") & ","

                                If sNestedField <> "" Then
                                    sFieldLine = sFieldLine & ExportHelper.mkJSONpair("NestedField", sNestedField) & ","
                                    sFieldLine = sFieldLine & sNestedLists & ","
                                End If

                                sFieldLine = sFieldLine & ExportHelper.mkJSONpair("ListEntries", sATPDef)

                            Case "N"
                                sFieldLine = sFieldLine & ExportHelper.mkJSONpair("FieldType", "Numeric") & ","
                                sFieldLine = sFieldLine & ExportHelper.mkJSONpair("FieldLength", iDBFieldLen.ToString) & ","
                                sFieldLine = sFieldLine & ExportHelper.mkJSONpair("FieldDecimals", iDBDec.ToString)
                                ' For numbers, the whole definition is taken as the default value.
                                sDefault = sATPDef
                            Case Else
                                ' Photo and sketch markers clear the definition so that it is not
                                ' also written as a default.
                                If sATPDef = "!HOT" Then
                                    sFieldLine = sFieldLine & ExportHelper.mkJSONpair("FieldType", "Photo")
                                    sATPDef = ""
                                ElseIf sATPDef = "!HOTBMP" Then
                                    sFieldLine = sFieldLine & ExportHelper.mkJSONpair("FieldType", "Sketch")
                                    sATPDef = ""
                                Else
                                    sFieldLine = sFieldLine & ExportHelper.mkJSONpair("FieldType", "Text") & ","
                                    sFieldLine = sFieldLine & ExportHelper.mkJSONpair("FieldLength", iDBFieldLen.ToString)
                                End If
                                sDefault = sATPDef
                        End Select
                        If sDefault <> "" Then
                            ' A default naming an .AEF file becomes the same base name with .TXT,
                            ' so "!COLOURS.AEF" gives "COLOURS.TXT".
                            If sDefault.ToUpper.Contains(".AEF") Then
                                sDefault = pelritoUtils.getCSVField(0, sDefault.Replace("!", ""), ".") & ".TXT"
                            End If
                            sFieldLine = sFieldLine & "," & ExportHelper.mkJSONpair("Default", sDefault)
                        End If
                        If bMandatory Then
                            sFieldLine = sFieldLine & "," & ExportHelper.mkJSONpair("Mandatory", "True")
                        End If
                        sFieldLine = sFieldLine & "},"
                        swForm.WriteLine(sFieldLine)
                    End If
                    ' Set for every line that has a type code, including skipped "!K" key lines,
                    ' so a nested list always refers to the line just before it.
                    sLastField = sField
                End If
            End If
        Loop

        swForm.Close()
        srATP.Close()
        Return True
    End Function

    ''' <summary>
    ''' Fills the Station.html template from the resources folder with values from a JFL file and
    ''' writes it next to the input with an .HTML extension. Each placeholder "{column}" is replaced
    ''' by that column's value. Because Replace changes every occurrence, the first record that
    ''' fills a placeholder wins. Pole records are numbered in file order starting at 1 and fill
    ''' "{column_n}" instead.
    ''' </summary>
    Public Function ConvertJFLtoHTML(sJFL As String, ByRef sErrorMsg As String) As Boolean
        Dim iState As Integer = 0
        Dim srJFL As System.IO.StreamReader = Nothing

        Dim sHTML As String = IO.File.ReadAllText(pelritoUtils.GetMyDaldarixFolder() & "\Resources\Station.html")
        Dim sHTMLout As String = IO.Path.ChangeExtension(sJFL, ".HTML")

        Dim myColumns As List(Of String) = Nothing
        Dim iPoleCounter As Integer = 0

        Try
            ' iState is set before anything else in the block, so every exception caught below
            ' reports the input as locked.
            iState = 1
            srJFL = New IO.StreamReader(sJFL)
            Do
                Dim sLine As String = srJFL.ReadLine
                If sLine Is Nothing Then Exit Do
                Dim sFeatureClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)

                If sFeatureClass <> "" Then
                    ' Columns are taken from each record; the last record with a class supplies
                    ' the list used for clearing below.
                    myColumns = pelritoUtils.ExtractJSONFieldNames(sLine)

                    If sFeatureClass = "Pole" Then
                        iPoleCounter = iPoleCounter + 1
                    End If
                    For Each sColumn As String In myColumns
                        Dim sFld As String = "{" & sColumn & "}"
                        If sFeatureClass = "Pole" Then
                            sFld = "{" & sColumn & "_" & iPoleCounter & "}"
                        End If
                        Dim sColValue As String = pelritoUtils.ExtractJSONfield(sColumn, sLine)
                        sHTML = sHTML.Replace(sFld, sColValue)
                    Next
                End If
            Loop
            srJFL.Close()
            If Not myColumns Is Nothing Then
                ' Clears placeholders of unused pole slots up to 9. With 3 poles, suffixes 4 to 9
                ' are removed; with 9 or more, nothing is cleared.
                Do Until iPoleCounter >= 9
                    iPoleCounter = iPoleCounter + 1
                    For Each sColumn As String In myColumns
                        Dim sFld As String = "{" & sColumn & "_" & iPoleCounter & "}"
                        sHTML = sHTML.Replace(sFld, "")
                    Next
                Loop
            End If
            IO.File.WriteAllText(sHTMLout, sHTML)
            Return True
        Catch
            If srJFL IsNot Nothing Then srJFL.Close()
            If iState = 1 Then
                sErrorMsg = "Input " & sJFL & " is Locked, unable to convert at this time"
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Starts the page and sets table styling with collapsed black borders and 15px side padding;
    ''' the body is left open for the tables and is closed by the caller.
    ''' </summary>
    Private Sub WriteHTMLPageHeader(sw As System.IO.StreamWriter)
        sw.WriteLine("<html>")
        sw.WriteLine("<head>")
        sw.WriteLine("<style>")
        sw.WriteLine("table, th, td {")
        sw.WriteLine("  border: 1px solid black;")
        sw.WriteLine("  border-collapse: collapse;")
        sw.WriteLine("}")
        sw.WriteLine("th, td {")
        sw.WriteLine("  padding-left: 15px;")
        sw.WriteLine("  padding-right: 15px;")
        sw.WriteLine("}")
        sw.WriteLine("</style>")
        sw.WriteLine("</head>")
        sw.WriteLine("<body>")
    End Sub
    ''' <summary>
    ''' Writes column headings from one record's field names, with _CLASS, _FOID and _GEOM moved to
    ''' the front in that order and _STYLE omitted. The three are inserted even when the record
    ''' lacks them, so every table starts with those columns. tbody is left open for the rows, and
    ''' sClass is not used.
    ''' </summary>
    Private Sub WriteHTMLTableHeader(sw As System.IO.StreamWriter, ByVal sClass As String, ByVal sJSN As String)
        sw.WriteLine("<table>")
        sw.WriteLine("<thead><tr>")
        Dim myItems As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sJSN)
        myItems.Remove("_CLASS")
        myItems.Remove("_GEOM")
        myItems.Remove("_FOID")
        myItems.Insert(0, "_CLASS")
        myItems.Insert(1, "_FOID")
        myItems.Insert(2, "_GEOM")
        For Each sItem As String In myItems
            If sItem = "_STYLE" Then Continue For
            sw.WriteLine("<th>" & sItem & "</th>")
        Next
        sw.WriteLine("</tr></thead>")
        sw.WriteLine("<tbody>")
    End Sub
    ''' <summary>
    ''' Writes one record's values in the same column order as WriteHTMLTableHeader. Columns line up
    ''' only when this record has the same fields as the record that produced the header.
    ''' </summary>
    Private Sub WriteHTMLTableRow(sw As System.IO.StreamWriter, ByVal sClass As String, ByVal sJSN As String)
        sw.WriteLine("<tr>")
        Dim myItems As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sJSN)
        myItems.Remove("_CLASS")
        myItems.Remove("_GEOM")
        myItems.Remove("_FOID")
        myItems.Insert(0, "_CLASS")
        myItems.Insert(1, "_FOID")
        myItems.Insert(2, "_GEOM")
        For Each sItem As String In myItems
            If sItem = "_STYLE" Then Continue For
            Dim sVal As String = pelritoUtils.ExtractJSONfield(sItem, sJSN)
            ' Geometry is summarised rather than printed: lines and areas show their central
            ' easting and northing, and points show their coordinates without the POINT keyword. A
            ' point remainder of exactly "(0 0)" is shown as empty.
            If sItem = "_GEOM" Then
                If sVal.StartsWith("LINESTRING") Then
                    sVal = "LINE (" & pelritoMaths.CalulateGeometryField("CentralEasting", sVal, "") & "," & pelritoMaths.CalulateGeometryField("CentralNorthing", sVal, "") & ")"
                ElseIf sVal.StartsWith("POLYGON") Then
                    sVal = "AREA (" & pelritoMaths.CalulateGeometryField("CentralEasting", sVal, "") & "," & pelritoMaths.CalulateGeometryField("CentralNorthing", sVal, "") & ")"
                ElseIf sVal.StartsWith("POINT") Then
                    Dim sCoords As String = sVal.Replace("POINT", "")
                    If sCoords = "(0 0)" Then
                        sCoords = ""
                    End If
                    sVal = sCoords
                End If
            End If
            sw.WriteLine("<td>" & sVal & "</td>")
        Next
        sw.WriteLine("</tr>")
    End Sub
    ''' <summary>
    ''' Writes an HTML file at the path given in sHTML, with one table per class from the class
    ''' summary list. The whole file is scanned again for each class, and the first matching record
    ''' supplies the header. iLimitRows caps rows across all tables together, so once it is reached,
    ''' later classes get headers but no rows. Errors are written to the console and return False.
    ''' </summary>
    Public Function ConvertJFLtoHTMLTable(sJFL As String, ByRef sHTML As String, iLimitRows As Integer) As Boolean
        Dim sw As System.IO.StreamWriter = Nothing
        Try
            sw = New IO.StreamWriter(sHTML)
            WriteHTMLPageHeader(sw)

            Dim myClassList As List(Of ExportHelper.ClassSummaryType) = _myExportHelper.ExtractClassList(sJFL)

            Dim myJFL() As String = IO.File.ReadAllLines(sJFL)
            Dim iGrandCount As Integer = 0
            For Each [myClass] As ExportHelper.ClassSummaryType In myClassList
                Dim iCount As Integer = 0
                For Each sJSN As String In myJFL
                    Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sJSN)
                    If sClass = [myClass].sClass Then
                        If iCount = 0 Then WriteHTMLTableHeader(sw, sClass, sJSN)
                        ' The limit is checked against the running total over all classes, not
                        ' against this table.
                        If iGrandCount < iLimitRows Then WriteHTMLTableRow(sw, sClass, sJSN)
                        iCount = iCount + 1
                        iGrandCount = iGrandCount + 1
                    End If
                Next
                sw.WriteLine("</tbody>")
                sw.WriteLine("</table>")
            Next
            sw.WriteLine("</body>")
            sw.WriteLine("</html>")
            sw.Close()
        Catch ex As Exception
            If sw IsNot Nothing Then sw.Close()
            Console.WriteLine(ex.Message)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Takes characters 0-1 as the day, 3-4 as the month and 6-9 as the year, ignoring separators,
    ''' and returns year, month and day run together. Values shorter than 10 characters give "".
    ''' </summary>
    Private Function ConverttoYYYYMMDD(sFieldVal As String) As String
        If sFieldVal.Length < 10 Then Return ""
        Dim sDate As String = sFieldVal.Substring(6, 4) & sFieldVal.Substring(3, 2) & sFieldVal.Substring(0, 2)
        Return sDate
    End Function
    ''' <summary>
    ''' Builds one MID data line for a JSON record, one value per field definition in the given
    ''' order. Paths to .JPG files are expanded, date fields are reordered to year-month-day, and
    ''' fields whose names contain Easting or Northing are computed from the record's geometry, with
    ''' the stored value passed along. A value containing the delimiter is wrapped in double quotes.
    ''' </summary>
    Private Function ConvertSingleLineJSONtoMID(sJSON As String, myATP As List(Of ExportHelper.FieldDefEntry)) As String
        Dim sMIDline As String = ""

        For Each myATPentry As ExportHelper.FieldDefEntry In myATP

            Dim sFieldValue As String = pelritoUtils.ExtractJSONfield(myATPentry.sFieldName, sJSON)
            ' IndexOf above zero requires text before ".JPG", so a value that starts with it is
            ' left alone.
            If sFieldValue.ToUpper.IndexOf(".JPG") > 0 Then
                sFieldValue = _myExportHelper.ExpandPathToJPG(sFieldValue)
            End If
            If myATPentry.sFieldType = "D" Then
                sFieldValue = ConverttoYYYYMMDD(sFieldValue)
            End If
            If myATPentry.sFieldName.Contains("Easting") Or myATPentry.sFieldName.Contains("Northing") Then
                sFieldValue = pelritoMaths.CalulateGeometryField(myATPentry.sFieldName, pelritoUtils.ExtractJSONfield("_GEOM", sJSON), sFieldValue)
            End If

            If sFieldValue.Contains(_sDelimiter) Then sFieldValue = Chr(34) & sFieldValue & Chr(34)
            sMIDline = sMIDline & sFieldValue & _sDelimiter

        Next
        ' Removes one character, the final delimiter; an empty definition list gives "".
        If sMIDline.Length > 0 Then sMIDline = sMIDline.Substring(0, sMIDline.Length - 1)

        Return sMIDline
    End Function
    ''' <summary>
    ''' Gets the style line for a class from its MIF template under the forms folder: the text from
    ''' the first "Symbol" after "Data" to the end of that line, or from "Pen" when no Symbol
    ''' follows. Without a template or a match, a default symbol, pen, or pen and brush is chosen
    ''' from the WKT prefix of the geometry.
    ''' </summary>
    Private Function getMIDMIFStyle(sClass As String, sGEOM As String)
        Dim sStyle As String = ""
        Dim sMIFPath As String = pelritoUtils.GetMyDaldarixFormsFolder() & "\Templates\MidMif\" & sClass & ".MIF"
        If System.IO.File.Exists(sMIFPath) Then
            Dim sMIFfile As String = System.IO.File.ReadAllText(sMIFPath)
            Dim idx1 As Integer = sMIFfile.IndexOf("Data")
            ' "Data" at the very start of the file is not accepted, since the index must be above
            ' zero.
            If idx1 > 0 Then
                Dim idx2 As Integer = sMIFfile.IndexOf("Symbol", idx1)
                If idx2 = -1 Then idx2 = sMIFfile.IndexOf("Pen", idx1)
                If idx2 > 0 Then
                    Dim idx3 As Integer = sMIFfile.IndexOf(Environment.NewLine, idx2)
                    If idx3 > 0 Then
                        sStyle = sMIFfile.Substring(idx2, idx3 - idx2)
                    End If
                End If
            End If
        End If
        If sStyle = "" Then
            'empty in the template just add in some default
            sStyle = "Symbol (35, 255, 12)"
            If sGEOM.StartsWith("LINESTRING") Then
                sStyle = "Pen (1,2,12550144)"
            ElseIf sGEOM.StartsWith("POLYGON") Then
                ' Polygons get both a pen and a brush, with the brush on its own indented line.
                sStyle = "Pen(1, 1, 16576)" & Environment.NewLine & "    Brush (2,8388607,16777215)"
            End If
        End If
        Return sStyle
    End Function

    ''' <summary>
    ''' Builds the MIF geometry object for one WKT geometry, followed by the class style from
    ''' getMIDMIFStyle.
    ''' </summary>
    Private Function ConvertSingleLineJSONtoMIF(sGEOM As String, sClass As String)
        Dim sMIFline As String = ""
        Dim bIsRegion As Boolean = False
        Dim bIsPline As Boolean = False
        Dim sStyle As String = getMIDMIFStyle(sClass, sGEOM)
        If sGEOM.StartsWith("POLYGON") Then bIsRegion = True
        If sGEOM.StartsWith("LINESTRING") Then bIsPline = True

        ' Points use default number formatting while vertices use three decimals; both use a
        ' decimal point whatever the culture. Other geometry gives "".
        If sGEOM.StartsWith("POINT") Then
            Dim myPoint As pelritoMaths.dPT3d = pelritoMaths.WKTtoPT(sGEOM)
            sMIFline = "Point " & myPoint.X.ToString(CultureInfo.InvariantCulture) & " " & myPoint.Y.ToString(CultureInfo.InvariantCulture) & Environment.NewLine
            sMIFline = sMIFline & "    " & sStyle
        ElseIf bIsRegion Or bIsPline Then
            Dim myPTS As New List(Of pelritoMaths.dPT3d)
            Dim iPts As Integer = pelritoMaths.WKTtoPTS(sGEOM, myPTS)
            If bIsRegion Then
                ' Regions are written as a single polygon with the vertex count on the next line,
                ' while polylines put the count on the same line.
                sMIFline = "Region 1" & Environment.NewLine & "  " & iPts & Environment.NewLine
            End If
            If bIsPline Then
                sMIFline = "Pline " & iPts & Environment.NewLine
            End If
            For Each myPT As pelritoMaths.dPT3d In myPTS
                sMIFline = sMIFline & myPT.X.ToString("0.000", CultureInfo.InvariantCulture) & " " & myPT.Y.ToString("0.000", CultureInfo.InvariantCulture) & Environment.NewLine
            Next
            sMIFline = sMIFline & "    " & sStyle
        End If
        Return sMIFline
    End Function
    ''' <summary>
    ''' Builds a MIF column definition: spaces in the name become underscores, then the type
    ''' follows. F gives Float, D gives Date, and N gives Integer with no decimals or
    ''' Decimal(length,decimals) otherwise; anything else gives Char(length). For example, an N
    ''' field "Pipe Size" of length 10 with 2 decimals gives "Pipe_Size Decimal(10,2)".
    ''' </summary>
    Private Function MIFcolumdDef(myATPentry As ExportHelper.FieldDefEntry) As String
        Dim sField As String = myATPentry.sFieldName.Replace(" ", "_") & " "
        Select Case myATPentry.sFieldType
            Case "F"
                sField = sField & "Float"
            Case "D"
                sField = sField & "Date"
            Case "N"
                If myATPentry.iFieldDecs = 0 Then
                    sField = sField & "Integer"
                Else
                    sField = sField & "Decimal(" & myATPentry.iFieldLength & "," & myATPentry.iFieldDecs & ")"
                End If
            Case Else
                sField = sField & "Char(" & myATPentry.iFieldLength & ")"
        End Select
        Return sField
    End Function
End Class
