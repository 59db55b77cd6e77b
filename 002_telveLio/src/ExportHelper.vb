''' <summary>
''' Shared pieces of the JFL readers and writers: JSON pairs, the job header, class styles and
''' form definitions from the DaldaRix forms folder, the class list of a JFL and photo paths.
''' </summary>
Public Class ExportHelper

    Public Class FieldDefEntry
        Public sFieldName As String
        Public sFieldType As String
        Public iFieldLength As Integer
        Public iFieldDecs As Integer
        Public Sub New(ByVal sName As String, ByVal sType As String, ByVal iLength As Integer, ByVal iDecs As Integer)
            sFieldName = sName
            sFieldType = sType
            iFieldLength = iLength
            iFieldDecs = iDecs
        End Sub
    End Class

    Public Class ClassSummaryType
        Public sClass As String
    End Class

    Private _sJPGFolder As String = ""
    Private _sJPGPath As String = ""
    Private _bHyperLinks As Boolean = False

    Public Shared Function mkJSONpair(ByVal sName As String, ByVal sValue As String) As String
        Return pelritoUtils.mkJSONpair(sName, sValue)
    End Function

    ''' <summary>
    ''' The first line of a JFL: the job header, with the user and their reference.
    ''' </summary>
    Public Shared Function mkJobHeader(ByVal sJobName As String, ByVal sUser As String, ByVal sUserReference As String) As String
        Return pelritoUtils.mkExtendedJobHeader(sJobName, "", "", sUser, sUserReference, "", "")
    End Function

    ''' <summary>
    ''' The whole form file of a class, or "" when the class has no form.
    ''' </summary>
    Private Shared Function ReadForm(ByVal sClass As String) As String
        If Not IO.File.Exists(GetFormFilePath(sClass)) Then Return ""
        Return ReadCompleteFile(GetFormFilePath(sClass))
    End Function

    ''' <summary>
    ''' The class's FeatureStyling ("Blue,3" when there is no form or none is set), with MapAnno
    ''' appended when it is a positive number. Unless the caller passes "NA", sStyledOnAttribute
    ''' receives the form's StyleOnAttribute field name ("" when none).
    ''' </summary>
    Public Shared Function FindAppropiateStyle(ByVal sClass As String, ByRef sStyledOnAttribute As String) As String
        Dim sJSON As String = ReadForm(sClass)
        Dim sStyle As String = ExtractJSONfield("FeatureStyling", sJSON)
        If sStyle = "" Then sStyle = "Blue,3"
        If ToInt(ExtractJSONfield("MapAnno", sJSON)) > 0 Then sStyle &= "," & ExtractJSONfield("MapAnno", sJSON)
        If sStyledOnAttribute <> "NA" Then sStyledOnAttribute = ExtractJSONfield("StyleOnAttribute", sJSON)
        Return sStyle
    End Function

    ''' <summary>
    ''' When a form named class_value exists for the feature's value of sAttribute (for example
    ''' Pole_Poor), its style replaces _STYLE and the class style is kept in _OLDSTYLE.
    ''' </summary>
    Public Shared Sub RestyleOnAttribute(ByRef sJSON As String, ByVal sAttribute As String, ByVal sClass As String)
        Dim sSubClass As String = sClass & "_" & ExtractJSONfield(sAttribute, sJSON)
        If ReadForm(sSubClass) = "" Then Return
        Dim sOldStyle As String = ExtractJSONfield("_STYLE", sJSON)
        sJSON = "{" & mkJSONpair("_OLDSTYLE", sOldStyle) & "," & UpdateJSONField("_STYLE", FindAppropiateStyle(sSubClass, "NA"), sJSON).Substring(1)
    End Sub

    ''' <summary>
    ''' The form's FeatureType: Point, Linear or Area ("" when the class has no form).
    ''' </summary>
    Public Shared Function GetGeomType(ByVal sClass As String) As String
        Return ExtractJSONfield("FeatureType", ReadForm(sClass))
    End Function

    Public Function GetFormGeomType(ByVal sClass As String) As String
        Return GetGeomType(sClass)
    End Function

    ''' <summary>
    ''' Adds one entry per FieldName line of the class's form. Numeric gives N, Date/Time gives D and
    ''' every other type C; a field without a FieldLength gets 254, the widest MapInfo Char.
    ''' </summary>
    Public Sub LoadFormDefinition(ByVal sClass As String, ByVal myATP As List(Of FieldDefEntry))
        For Each sLine As String In ReadForm(sClass).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim sFieldName As String = ExtractJSONfield("FieldName", sLine)
            If sFieldName = "" Then Continue For
            Dim sType As String = "C"
            If ExtractJSONfield("FieldType", sLine) = "Numeric" Then sType = "N"
            If ExtractJSONfield("FieldType", sLine) = "Date/Time" Then sType = "D"
            Dim iLength As Integer = ToInt(ExtractJSONfield("FieldLength", sLine))
            If iLength = 0 Then iLength = 254
            myATP.Add(New FieldDefEntry(sFieldName, sType, iLength, ToInt(ExtractJSONfield("FieldDecimals", sLine))))
        Next
    End Sub

    ''' <summary>
    ''' The distinct _CLASS values of the JFL in order of first appearance; lines without a class
    ''' (the job header) are skipped.
    ''' </summary>
    Public Function ExtractClassList(ByVal sJFL As String) As List(Of ClassSummaryType)
        Dim myClasses As New List(Of ClassSummaryType)
        For Each sLine As String In IO.File.ReadLines(sJFL)
            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
            Dim bFound As Boolean = False
            For Each cs As ClassSummaryType In myClasses
                If cs.sClass = sClass Then bFound = True
            Next
            If sClass <> "" AndAlso Not bFound Then
                myClasses.Add(New ClassSummaryType With {.sClass = sClass})
            End If
        Next
        Return myClasses
    End Function

    ''' <summary>
    ''' Photo options of an output folder: JPGPATH in its JPGOPTIONS.TXT is the folder or web
    ''' address put in front of photo file names. Hyperlink export is switched off again.
    ''' </summary>
    Public Sub ReadJPGOptions(ByVal sFolder As String)
        _sJPGFolder = sFolder
        _sJPGPath = ""
        _bHyperLinks = False
        If IO.File.Exists(sFolder & "\JPGOPTIONS.TXT") Then _sJPGPath = GetSetting("JPGPATH", sFolder & "\JPGOPTIONS.TXT")
    End Sub

    ''' <summary>
    ''' Hyperlinks need a full path, so photos without a JPGPATH are taken from the output folder.
    ''' </summary>
    Public Sub ForceHyperLinkExport()
        _bHyperLinks = True
    End Sub

    ''' <summary>
    ''' "a.JPG" with JPGPATH "https://host/photos/" gives "https://host/photos/a.JPG". Without a
    ''' JPGPATH the value is returned unchanged, or under the output folder for hyperlinks.
    ''' </summary>
    Public Function ExpandPathToJPG(ByVal sJPG As String) As String
        Dim sPath As String = _sJPGPath
        If sPath = "" And _bHyperLinks Then sPath = _sJPGFolder & "\"
        If sPath = "" Then Return sJPG
        Return sPath & IO.Path.GetFileName(sJPG)
    End Function

End Class
