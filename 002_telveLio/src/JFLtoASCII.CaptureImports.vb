' Converts survey camera CSV exports into JFL files, which hold a job header line followed by one
' JSON object per data row. ConvertMX7toJFL and ConvertiStartoJFL open the CSV and write the
' header. They treat the first non-blank line as the column header, which also fixes the
' delimiter, and then pass every later row, with a running pano number, to a per-row converter.
' Each converter maps known columns to a time stamp, coordinates, pano folder and number, and
' copies the other columns as JSON pairs. It then wraps them in an object led by _CLASS, _FOID,
' _GEOM and _STYLE. The file-level methods reset and read the shared fields _sDefaultClass and
' _iNullCoordPointsEncountered, which the converters use while rows are processed, and they set
' _sConversionWarning when the file is done.
Option Explicit On
Imports System.IO
Imports System.Text
Imports Ionic.Zip

Imports pelritoUtils.jsonPartnerHelper
Imports pelritoMaths
Imports pelritoUTM
Imports fenveNia


Partial Public Class JFLtoASCII


#Region "iStart Conversion"


    ''' <summary>
    ''' Columns are matched to values by position. "[deg]" is stripped from header names.
    ''' systemtime_sec becomes both the _FOID and the DateStamp. lat, lon and altitude are held back
    ''' for the geometry, and frame_index sets the pano fields. Every other column is copied through
    ''' unchanged. iPanoNum is ByVal, so a frame_index value replaces it only for this row and the
    ''' caller's counter is unaffected.
    ''' </summary>
    Private Function ConvertSingleLineiStartoJSON(ByVal sHeader() As String, ByVal sPanoBatch As String, ByVal iPanoNum As Long, sVehicleConfig As String,
                            ByVal sCSV As String, ByVal sDelimiter As String)

        Dim bDoubleQuotes As Boolean = False
        Dim sFOID As String = ""
        ' "POINT(0 0)" is the placeholder geometry, and the final check counts a row as a null
        ' coordinate by comparing against this exact text.
        Dim sWKT As String = "POINT(0 0)"
        Dim sClass As String = _sDefaultClass
        Dim lat As Double
        Dim lon As Double
        Dim alt As Double
        Dim sJSON As String = ""
        ' Epoch used for systemtime_sec, which is read as seconds after this moment.
        Dim srDateTime As DateTime = New DateTime(1970, 1, 1, 0, 0, 0)
        Dim sPanoFolder As String = ""

        ' Extended characters are replaced first. A line that still holds Unicode afterwards is
        ' reported through ShowError, but it is still converted.
        sCSV = pelritoUtils.ReplaceExtendedChars(sCSV)
        If pelritoUtils.ContainsUnicodeCharacter(sCSV) = True Then pelritoUtils.ShowError("Problem CSV Line:" & sCSV)

        ' Quotes are stripped before splitting, in the same way as in ConvertMX7toJFL, so quoted
        ' text does not shift the columns.
        If sCSV.Contains(Chr(34)) Then
            sCSV = RemoveQuotes(sCSV)

            bDoubleQuotes = True
        End If

        ' vals lines up with sHeader by index. A short row yields "" for its missing columns, and
        ' values past the last header are ignored.
        Dim vals() As String = sCSV.Split(sDelimiter)


        For i As Integer = 0 To sHeader.Count - 1
            Dim headerName As String = sHeader(i)
            Dim sval As String = ""
            If i < vals.Length Then sval = vals(i)

            ' A blank header name, such as one left by a trailing delimiter, drops its whole
            ' column from the output.
            If headerName = "" Then Continue For
            ' Stripping the suffix lets "lat[deg]" and "lon[deg]" match the plain names tested
            ' below.
            headerName = headerName.Replace("[deg]", "")

            If headerName = "systemtime_sec" Then
                sFOID = sval

                Dim sDate As String = ""
                Try
                    ' 17 seconds are subtracted before adding. For example, 100 gives 83 seconds
                    ' after the epoch, which is 00:01:23 on the epoch day. If parsing or
                    ' formatting throws, sDate stays "".
                    Dim datetime = srDateTime.AddSeconds(pelritoUtils.ToDouble(sFOID) - 17)

                    sDate = pelritoUtils.StandardDate(datetime, True)
                Catch
                End Try

                ' DateStamp is written even when the time could not be converted, in which case it
                ' holds an empty value.
                sJSON = sJSON & pelritoUtils.mkJSONpair("DateStamp", sDate) & ","

            ElseIf headerName = "lat" Then
                lat = pelritoUtils.ToDouble(sval)
            ElseIf headerName = "lon" Then
                lon = pelritoUtils.ToDouble(sval)
            ElseIf headerName = "altitude" Then
                alt = pelritoUtils.ToDouble(sval)
            ElseIf headerName = "frame_index" Then
                ' The folder is always the batch plus "/pano", whatever the frame value is. For
                ' example, batch "Run1" with frame 42 gives PanoBatch "Run1/pano" and PanoNum 42.
                sPanoFolder = sPanoBatch & "/pano"
                iPanoNum = pelritoUtils.ToInt(sval)
            Else
                sJSON = sJSON & pelritoUtils.mkJSONpair(headerName, sval) & ","
            End If

        Next

        ' Alt is written as 0.000 when the row has no altitude column.
        sJSON = sJSON & pelritoUtils.mkJSONpair("Alt", alt.ToString("0.000")) & ","

        sJSON = sJSON & pelritoUtils.mkJSONpair("VehConf", sVehicleConfig) & ","

        ' Without a frame_index column, PanoNum is the caller's row counter and PanoBatch stays
        ' "".
        sJSON = sJSON & pelritoUtils.mkJSONpair("PanoNum", iPanoNum.ToString) & ","
        sJSON = sJSON & pelritoUtils.mkJSONpair("PanoBatch", sPanoFolder) & ","

        ' lon is passed as the first (X) argument and lat as the second. The converted point
        ' supplies both the geometry and the Z pair below.
        Dim xyz As dPT3d = quickLatLngtoEN(New dPT3d(lon, lat, alt))
        sWKT = xyz.asWKT

        ' When both converted values are under 180 in magnitude, the seven-decimal WKT form
        ' replaces the default asWKT text.
        If Math.Abs(xyz.X) < 180 And Math.Abs(xyz.Y) < 180 Then
            sWKT = xyz.asWKT7dp
        End If
        ' A row without lat/lon keeps the placeholder, counted below.
        If lat = 0 And lon = 0 Then sWKT = "POINT(0 0)"

        ' Z comes from the converted point, while Alt above is the raw altitude value.
        sJSON = sJSON & pelritoUtils.mkJSONpair("Z", xyz.Z.ToString("0.000")) & ","

        ' Removes the comma left after the last pair.
        If sJSON.Length > 0 Then sJSON = sJSON.Substring(0, sJSON.Length - 1)

        Dim sStyle As String = FindAppropiateStyle(sClass, "NA")

        ' The four metadata pairs always lead the object. The object ends in "}," and is written
        ' to the JFL line exactly as returned.
        sJSON = "{" &
            mkJSONpair("_CLASS", sClass) & "," &
            mkJSONpair("_FOID", sFOID) & "," &
            mkJSONpair("_GEOM", sWKT) & "," &
            mkJSONpair("_STYLE", sStyle) & "," &
            sJSON & "},"


        ' The check is on the final WKT text, so any row whose geometry is still the placeholder
        ' is counted.
        If sWKT = "POINT(0 0)" Then _iNullCoordPointsEncountered += 1

        Return sJSON
    End Function

#End Region

#Region "MX8 Conversion"

    ''' <summary>
    ''' Looks for a folder named "PC_" plus the CSV's file name, beside the CSV. For example,
    ''' C:\d\run1.csv checks C:\d\PC_run1. It returns that full path if the folder exists and "" if
    ''' not.
    ''' </summary>
    Private Function FindPointCloudFolder(ByVal sSourceCSVFile As String, sBatch As String) As String
        Dim sOutPath As String = Path.GetDirectoryName(sSourceCSVFile) & "\PC_" & Path.GetFileNameWithoutExtension(sSourceCSVFile)
        If Directory.Exists(sOutPath) = False Then
            Return ""
        Else
            Return sOutPath

        End If
    End Function

    ''' <summary>
    ''' Looks for a "BD_" folder named after the CSV and, inside it, for "BD_" plus the image name
    ''' without "_panorama", plus ".JPG". For example, C:\d\run1.csv with image "A_B_0005_panorama"
    ''' checks C:\d\BD_run1\BD_A_B_0005.JPG. It returns "" if either the folder or the file is
    ''' absent.
    ''' </summary>
    Private Function FindBackDownImage(ByVal sSourceCSVFile As String, sBatch As String, ByVal sPanoImage As String) As String
        Dim sBD_RootFolder As String = "BD_" & Path.GetFileNameWithoutExtension(sSourceCSVFile)

        Dim sOutPath As String = Path.GetDirectoryName(sSourceCSVFile) & "\" & sBD_RootFolder

        If Directory.Exists(sOutPath) = False Then
            Return ""
        End If

        sOutPath = sOutPath & "\BD_" & sPanoImage.Replace("_panorama", "") & ".JPG"
        If File.Exists(sOutPath) = False Then
            Return ""
        End If

        ' The result is relative to the CSV's folder ("BD_run1\BD_A_B_0005.JPG"), not the full
        ' path that was checked.
        sOutPath = sBD_RootFolder & "\" & Path.GetFileName(sOutPath)

        Return sOutPath
    End Function

    ''' <summary>
    ''' Unlike the iStart converter, this one does no character replacement or quote removal here,
    ''' since quoted lines are already unquoted by the caller. Every non-blank column, including the
    ''' position, time and image columns, is also copied into the JSON. H-Veh, P-Veh and R-Veh are
    ''' renamed, and H-Veh's value is rotated.
    ''' </summary>
    Private Function ConvertSingleLineMX8toJSON(ByVal sHeader() As String, ByVal sPanoBatch As String, ByVal iPanoNum As Long,
                                                sVehicleConfig As String, ByVal sCSV As String, ByVal sDelimiter As String,
                                                sSourceCSVFile As String)


        Dim sFOID As String = ""
        Dim sWKT As String = "POINT(0 0)"
        Dim sClass As String = _sDefaultClass
        Dim x As Double
        Dim y As Double
        Dim z As Double
        Dim sJSON As String = ""
        ' This epoch differs from the iStart and Pegasus converters. GpsSeconds values count from
        ' here, less 17 seconds.
        Dim srDateTime As DateTime = New DateTime(1980, 1, 6, 0, 0, 0)
        Dim sPanoFolder As String = ""


        Dim vals() As String = sCSV.Split(sDelimiter)

        Dim sPointCloud As String, sBD As String
        Dim xyz As dPT3d
        Dim sStyle As String

        For i As Integer = 0 To sHeader.Count - 1
            Dim headerName As String = sHeader(i)
            Dim sval As String = ""
            If i < vals.Length Then sval = vals(i)

            If headerName = "" Then Continue For
            headerName = headerName.Replace("[deg]", "")

            ' Either header spelling is accepted. There is no Try here, so a time value that makes
            ' AddSeconds or StandardDate throw ends the whole file conversion in ConvertMX7toJFL's
            ' Catch.
            If headerName = "GpsSeconds" Or headerName = "gps_seconds[s]" Then
                sFOID = sval

                Dim datetime = srDateTime.AddSeconds(pelritoUtils.ToDouble(sFOID) - 17)
                Dim sDate As String = pelritoUtils.StandardDate(datetime, True)

                sJSON = sJSON & pelritoUtils.mkJSONpair("DateStamp", sDate) & ","

            ElseIf headerName = "X-Sensor" Then
                x = pelritoUtils.ToDouble(sval)
            ElseIf headerName = "Y-Sensor" Then
                y = pelritoUtils.ToDouble(sval)
            ElseIf headerName = "Z-Sensor" Then
                z = pelritoUtils.ToDouble(sval)
            ElseIf headerName = "ImageName" Then

                'sPanoNum is expected to be a 4 digit number at least + Face e.g 0000L = Left Pane
                'North, East, South, West, Down
                Dim sImage = sval
                ' A value containing ":", such as a full path with a drive letter, is cut down to
                ' its bare file name.
                If sImage.Contains(":") Then sImage = Path.GetFileNameWithoutExtension(sImage)
                sImage = sImage.Replace(".jpg", "")

                ' sBD keeps the cleaned image name for the back-down image lookup after the loop.
                sBD = sImage


                ' With more than two underscores, the first three fields form the folder and field
                ' 3 (0-based) is the pano number. For example, "R1_C2_S3_0042_L" gives
                ' batch/R1_C2_S3 and field "0042". With two underscores, "R1_C2_0042" gives
                ' batch/R1_C2 and field 2.
                If pelritoUtils.getCharCount(sImage, "_") > 2 Then
                    sPanoFolder = sPanoBatch & "/" & (pelritoUtils.getCSVField(0, sImage, "_") & "_" & pelritoUtils.getCSVField(1, sImage, "_") & "_" & pelritoUtils.getCSVField(2, sImage, "_"))
                    iPanoNum = pelritoUtils.getCSVFieldI(3, sImage, "_")
                Else
                    sPanoFolder = sPanoBatch & "/" & (pelritoUtils.getCSVField(0, sImage, "_") & "_" & pelritoUtils.getCSVField(1, sImage, "_"))
                    iPanoNum = pelritoUtils.getCSVFieldI(2, sImage, "_")
                End If
            ElseIf headerName = "H-Veh" Then
                ' The heading is turned by 180 degrees and wrapped. For example, 90 gives -90 and
                ' then 270, and 200 gives 20. Inputs from 0 to 360 stay within 0 to 360.
                headerName = "heading"
                Dim fVal As Double = pelritoUtils.ToDouble(sval)
                fVal -= 180.0
                If fVal < 0.0 Then fVal += 360.0
                sval = fVal.ToString("0.000")
            End If
            ' These renames sit outside the If chain, so the renamed pairs still reach the shared
            ' append below.
            If headerName = "P-Veh" Then headerName = "pitch"
            If headerName = "R-Veh" Then headerName = "roll"


            ' Every non-blank column reaches this append, so the raw X-Sensor, GpsSeconds and
            ' ImageName values appear in the JSON as well as in the derived fields.
            sJSON = sJSON & pelritoUtils.mkJSONpair(headerName, sval) & ","

        Next

        ' Z repeats the Z-Sensor value, formatted to three decimals.
        sJSON = sJSON & pelritoUtils.mkJSONpair("Z", z.ToString("0.000")) & ","
        sJSON = sJSON & pelritoUtils.mkJSONpair("VehConf", sVehicleConfig) & ","
        sJSON = sJSON & pelritoUtils.mkJSONpair("PanoNum", iPanoNum.ToString) & ","
        sJSON = sJSON & pelritoUtils.mkJSONpair("PanoBatch", sPanoFolder) & ","

        ' The folder depends only on the CSV path, so every row of one file gets the same
        ' pointcloud flag. The disk is checked again for each row.
        sPointCloud = FindPointCloudFolder(sSourceCSVFile, sPanoFolder)
        If sPointCloud <> "" Then
            sJSON = sJSON & pelritoUtils.mkJSONpair("pointcloud", "MX8") & ","
        End If


        sBD = FindBackDownImage(sSourceCSVFile, sPanoFolder, sBD)
        If sBD <> "" Then
            sJSON = sJSON & pelritoUtils.mkJSONpair("BD", sBD) & ","
        End If

        ' Sensor coordinates are used as they are, without any projection. A row with both X and Y
        ' equal to zero keeps the placeholder geometry.
        xyz = New dPT3d(x, y, z)
        If x <> 0 Or y <> 0 Then sWKT = xyz.asWKT


        If sJSON.Length > 0 Then sJSON = sJSON.Substring(0, sJSON.Length - 1)

        sStyle = FindAppropiateStyle(sClass, "NA")

        sJSON = "{" &
            mkJSONpair("_CLASS", sClass) & "," &
            mkJSONpair("_FOID", sFOID) & "," &
            mkJSONpair("_GEOM", sWKT) & "," &
            mkJSONpair("_STYLE", sStyle) & "," &
            sJSON & "},"


        ' Counts rows left with placeholder geometry, for the warning that ConvertMX7toJFL builds.
        If sWKT = "POINT(0 0)" Then _iNullCoordPointsEncountered += 1

        Return sJSON
    End Function


#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns True only after every line has been read and written. Any exception inside the Try
    ''' returns False. The header line decides whether rows go to the MX7 or the MX8 row converter,
    ''' and that choice holds for the whole file.
    ''' </summary>
    Public Function ConvertMX7toJFL(ByVal sCSV As String, ByVal sJFL As String, sUser As String, bKellysSystem As Boolean) As Boolean
        'ithis conevrts the model of the camera source files

        _sConversionWarning = ""
        ' The shared counter and warning are reset so that the totals cover this file only.
        _iNullCoordPointsEncountered = 0

        ' The configured feature class is used when set, and "MX" otherwise. The bKellysSystem
        ' branch below overrides both.
        _sDefaultClass = pelritoUtils.GetConfigSetting("IMPORTCSVFEATURE")
        If _sDefaultClass = "" Then _sDefaultClass = "MX"

        _FoidField = "gps_seconds[s]"


        Dim lngFOID As Long = pelritoUtils.GenerateStartingFOID
        Dim iPanoNum As Integer = 1

        Dim bMDPX8 As Boolean = False

        'This is fixed here
        Dim sPanoBatch As String = Path.GetFileNameWithoutExtension(sCSV)
        ' Text after "~" in the file name is dropped. For example, "Run1~2.csv" gives batch
        ' "Run1".
        If sPanoBatch.Contains("~") Then sPanoBatch = pelritoUtils.getCSVField(0, sPanoBatch, "~")

        Dim sVehicleConfig As String

        ' In this mode, the batch becomes a path built from four folder levels of the CSV's
        ' directory with "/MX7/" inserted, and the class is fixed.
        If bKellysSystem Then

            Dim sSrcImagePath As String

            sSrcImagePath = Path.GetDirectoryName(sCSV)
            sPanoBatch = pelritoUtils.GetFolderLevel(4, sSrcImagePath) & "/MX7/" & pelritoUtils.GetFolderLevel(3, sSrcImagePath) & "/" & pelritoUtils.GetFolderLevel(1, sSrcImagePath) & "/" & pelritoUtils.GetFolderLevel(0, sSrcImagePath)

            _sDefaultClass = "Telberio-MX7"
        End If

        ' The vehicle config is looked up by batch name in SessionConfigs.txt beside the CSV. It
        ' uses the batch as it stands after any override above.
        sVehicleConfig = pelritoUtils.GetSetting(sPanoBatch, Path.GetDirectoryName(sCSV) & "\SessionConfigs.txt", -1)

        ' This runs before the Try, so a failure to create the output folder propagates to the
        ' caller instead of returning False.
        Directory.CreateDirectory(Path.GetDirectoryName(sJFL))

        Dim iStep As Integer = 0
        Dim sUserReference As String = ""


        ' iStep records progress. Only a failure while opening the CSV (step 1) is reported as
        ' locked. Later failures close both files and return False.
        Dim srCSV As StreamReader = Nothing
        Dim swJFL As StreamWriter = Nothing
        Try

            iStep = 1
            ' ASCII decoding turns any non-ASCII byte into "?".
            srCSV = New StreamReader(sCSV, System.Text.Encoding.ASCII)
            iStep = 2

            ' The StreamWriter overwrites any existing JFL file at this path.
            swJFL = New StreamWriter(sJFL)

            ' A user value of the form "user,ref" is split into the user name and a reference for
            ' the job header.
            If sUser.Contains(",") Then
                sUserReference = pelritoUtils.getCSVField(1, sUser, ",")
                sUser = pelritoUtils.getCSVField(0, sUser, ",")
            End If

            ' The job header is the first line of the JFL, written before any rows.
            swJFL.WriteLine(mkJobHeader(Path.GetFileNameWithoutExtension(sJFL), sUser, sUserReference))


            ' DEFINE VARIABLES
            Dim srLine As String
            Dim vHeaders() As String = Nothing
            Dim sDelimiter As String = vbTab


            Do
                srLine = srCSV.ReadLine()

                If srLine Is Nothing Then Exit Do
                ' Blank lines are skipped both before and after the header, and they do not
                ' advance lngFOID.
                If srLine = "" Then
                    Continue Do
                End If

                'Supporting CSV in MX8 Files
                If srLine.StartsWith(Chr(34)) Then
                    ' Every quote is removed, and commas inside quoted fields become ";".
                    srLine = RemoveQuotes(srLine)
                End If

                ' The first non-blank line is taken as the header, and every later line is a data
                ' row.
                If vHeaders Is Nothing Then
                    'Not able to find proper heading for CSV header

                    If srLine.StartsWith("T3DFrameNo") Then
                        sDelimiter = ","
                        bMDPX8 = True
                    Else
                        If srLine.Contains(vbTab) = False And pelritoUtils.getCharCount(srLine, ",") > 5 Then sDelimiter = ","
                        'Carry on as we allow unilliterated Macrosearch Exports to be imported to iStart

                    End If
                    ' The header is split with the same delimiter that every row will use.
                    vHeaders = srLine.Split(sDelimiter)
                Else
                    Dim sJSON As String = ""

                    If Not bMDPX8 Then
                        sJSON = ConvertSingleLineMX7toJSON(vHeaders, sPanoBatch, iPanoNum, sVehicleConfig, srLine, sDelimiter)
                    Else
                        sJSON = ConvertSingleLineMX8toJSON(vHeaders, sPanoBatch, iPanoNum, sVehicleConfig, srLine, sDelimiter, sCSV)
                    End If

                    ' iPanoNum counts data rows from 1. Pano numbers that the converters read from
                    ' image names do not feed back into it, because it is passed ByVal.
                    iPanoNum += 1

                    swJFL.WriteLine(sJSON)
                End If
                ' lngFOID counts the header line as well as the data rows.
                lngFOID += 1
            Loop

            srCSV.Close()

            swJFL.Close()

            ' For example, three placeholder rows give the warning "3 null coorindate records
            ' imported".
            If _iNullCoordPointsEncountered > 0 Then
                _sConversionWarning = _iNullCoordPointsEncountered & " null coorindate records imported"
            End If

            Return True


        Catch ex As Exception
            ' iStep is 1 only when opening the CSV failed, so only that case is reported through
            ' AddProgress. Any other exception closes whichever streams exist and falls through to
            ' return False.
            If iStep = 1 Then
                AddProgress(sCSV & " is Locked, unable to convert at this time")
            End If
            If srCSV IsNot Nothing Then srCSV.Close()
            If swJFL IsNot Nothing Then swJFL.Close()
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Follows the same flow as ConvertMX7toJFL, but the class is always "MX" and every row goes to
    ''' the iStart converter. There is also no comma-count test for the delimiter.
    ''' </summary>
    Public Function ConvertiStartoJFL(ByVal sCSV As String, ByVal sJFL As String,
                                      sUser As String, bKellysSystem As Boolean) As Boolean

        _sConversionWarning = ""
        _iNullCoordPointsEncountered = 0

        _sDefaultClass = "MX"

        _FoidField = "systemtime_sec"

        Dim lngFOID As Long = pelritoUtils.GenerateStartingFOID
        Dim iPanoNum As Integer = 1

        'This is fixed here

        Dim sPanoBatch As String = Path.GetFileNameWithoutExtension(sCSV)
        ' As in ConvertMX7toJFL, the batch is the CSV file name cut at the first "~", and the
        ' vehicle config is looked up by it in SessionConfigs.txt.
        If sPanoBatch.Contains("~") Then sPanoBatch = pelritoUtils.getCSVField(0, sPanoBatch, "~")

        Dim sVehicleConfig As String = pelritoUtils.GetSetting(sPanoBatch, Path.GetDirectoryName(sCSV) & "\SessionConfigs.txt", -1)


        ' This runs outside the Try, so a failure here reaches the caller as an exception.
        Directory.CreateDirectory(Path.GetDirectoryName(sJFL))

        Dim iStep As Integer = 0
        Dim sUserReference As String = ""

        Dim srCSV As StreamReader = Nothing
        Dim swJFL As StreamWriter = Nothing
        Try

            iStep = 1
            ' The file is read as ASCII, and the "is Locked" message below appears only if this
            ' open fails.
            srCSV = New StreamReader(sCSV, System.Text.Encoding.ASCII)
            iStep = 2

            swJFL = New StreamWriter(sJFL)

            If sUser.Contains(",") Then
                sUserReference = pelritoUtils.getCSVField(1, sUser, ",")
                sUser = pelritoUtils.getCSVField(0, sUser, ",")
            End If

            swJFL.WriteLine(mkJobHeader(Path.GetFileNameWithoutExtension(sJFL), sUser, sUserReference))


            ' DEFINE VARIABLES
            Dim sLine As String
            Dim vHeaders() As String = Nothing
            Dim sDelimiter As String = vbTab

            Do
                sLine = srCSV.ReadLine()
                If sLine Is Nothing Then Exit Do
                If sLine = "" Then
                    Continue Do
                End If


                ' A header starting with "systemtime_sec" switches the delimiter to comma. Any
                ' other header keeps tab, even when the line has no tabs.
                If vHeaders Is Nothing Then
                    'Find out which leapfrog we're working with

                    If sLine.StartsWith("systemtime_sec") Then sDelimiter = ","


                    vHeaders = sLine.Split(sDelimiter)
                Else
                    Dim sJSON As String = ""

                    sJSON = ConvertSingleLineiStartoJSON(vHeaders, sPanoBatch, iPanoNum, sVehicleConfig, sLine, sDelimiter)


                    ' The row counter is passed ByVal and used as PanoNum only when the row has no
                    ' frame_index column.
                    iPanoNum += 1

                    swJFL.WriteLine(sJSON)
                End If
                lngFOID += 1
            Loop

            srCSV.Close()

            swJFL.Close()

            If _iNullCoordPointsEncountered > 0 Then
                _sConversionWarning = _iNullCoordPointsEncountered & " null coorindate records imported"
            End If

            Return True

        Catch ex As Exception
            ' Only a failure to open the CSV is reported. Later failures close the streams and
            ' return False.
            If iStep = 1 Then
                AddProgress(sCSV & " is Locked, unable to convert at this time")
            End If
            If srCSV IsNot Nothing Then srCSV.Close()
            If swJFL IsNot Nothing Then swJFL.Close()
        End Try

        Return False

    End Function

#End Region

#Region "Pegasus Conversion"

    ''' <summary>
    ''' Time is read as seconds after the 1970 epoch less 17, and gives the _FOID and DateStamp. X1,
    ''' Y1 and Z1 give the geometry without projection. Start angle is converted by asDegs and
    ''' rounded to a whole number. The image file name gives the pano folder and number. These
    ''' mapped columns are not copied as pairs.
    ''' </summary>
    Private Function ConvertSingleLinePegasustoJSON(ByVal sHeader() As String, ByVal sPanoBatch As String, ByVal iPanoNum As Long, sVehicleConfig As String,
                            ByVal sCSV As String, ByVal sDelimiter As String)

        Dim bDoubleQuotes As Boolean = False
        Dim sFOID As String = ""
        Dim sWKT As String = "POINT(0 0)"
        Dim sClass As String = _sDefaultClass
        Dim sJSON As String = ""
        Dim srDateTime As DateTime = New DateTime(1970, 1, 1, 0, 0, 0)
        Dim sPanoFolder As String = ""

        sCSV = pelritoUtils.ReplaceExtendedChars(sCSV)
        If pelritoUtils.ContainsUnicodeCharacter(sCSV) = True Then pelritoUtils.ShowError("Problem CSV Line:" & sCSV)

        If sCSV.Contains(Chr(34)) Then
            sCSV = RemoveQuotes(sCSV)

            bDoubleQuotes = True
        End If

        Dim vals() As String = sCSV.Split(sDelimiter)

        Dim x As Double = 0
        Dim y As Double = 0
        Dim z As Double = 0
        Dim iHeading As Integer = 0

        Dim xyz As dPT3d
        Dim sStyle As String

        For i As Integer = 0 To sHeader.Count - 1
            Dim headerName As String = sHeader(i)
            Dim sval As String = ""
            If i < vals.Length Then sval = vals(i)

            If headerName = "" Then Continue For

            If headerName = "Time" Then
                sFOID = sval

                Dim sDate As String = ""
                ' A time that cannot be converted leaves DateStamp empty instead of failing the
                ' row.
                Try
                    Dim datetime = srDateTime.AddSeconds(pelritoUtils.ToDouble(sFOID) - 17)

                    sDate = pelritoUtils.StandardDate(datetime, True)
                Catch
                End Try

                sJSON = sJSON & pelritoUtils.mkJSONpair("DateStamp", sDate) & ","

            ElseIf headerName = "X1" Then
                x = pelritoUtils.ToDouble(sval)
            ElseIf headerName = "Y1" Then
                y = pelritoUtils.ToDouble(sval)
            ElseIf headerName = "Z1" Then
                z = pelritoUtils.ToDouble(sval)
            ElseIf headerName = "Start angle" Then
                ' CInt rounds to the nearest whole number, and halves go to the even number. For
                ' example, 12.5 becomes 12.
                iHeading = CInt(pelritoMaths.asDegs(pelritoUtils.ToDouble(sval)))
            ElseIf headerName = "Image filename" Then
                Dim sImage As String = sval
                sImage = sImage.Replace(".jpg", "")

                ' The image name is split after its last "-". For example, "CamA-0012.jpg" gives
                ' folder batch/"CamA-" and PanoNum 12. A name with no "-" leaves PanoBatch "" and
                ' the caller's counter.
                Dim iPos As Integer = sImage.LastIndexOf("-")
                If iPos > -1 Then
                    iPos += 1
                    sPanoFolder = sPanoBatch & "/" & sImage.Substring(0, iPos)
                    iPanoNum = pelritoUtils.ToInt(sImage.Substring(iPos))
                End If
            Else
                sJSON = sJSON & pelritoUtils.mkJSONpair(headerName, sval) & ","
            End If

        Next

        ' Alt and Z both come from Z1.
        sJSON = sJSON & pelritoUtils.mkJSONpair("Alt", z.ToString("0.000")) & ","
        sJSON = sJSON & pelritoUtils.mkJSONpair("VehConf", sVehicleConfig) & ","
        sJSON = sJSON & pelritoUtils.mkJSONpair("Heading", CStr(iHeading)) & ","
        sJSON = sJSON & pelritoUtils.mkJSONpair("PanoNum", iPanoNum.ToString) & ","
        sJSON = sJSON & pelritoUtils.mkJSONpair("PanoBatch", sPanoFolder) & ","

        xyz = New dPT3d(x, y, z)
        ' A row with both X1 and Y1 at zero, or missing, keeps the placeholder geometry and is
        ' counted.
        If x <> 0 Or y <> 0 Then sWKT = xyz.asWKT

        sJSON = sJSON & pelritoUtils.mkJSONpair("Z", z.ToString("0.000")) & ","

        If sJSON.Length > 0 Then sJSON = sJSON.Substring(0, sJSON.Length - 1)

        sStyle = FindAppropiateStyle(sClass, "NA")

        sJSON = "{" &
            mkJSONpair("_CLASS", sClass) & "," &
            mkJSONpair("_FOID", sFOID) & "," &
            mkJSONpair("_GEOM", sWKT) & "," &
            mkJSONpair("_STYLE", sStyle) & "," &
            sJSON & "},"


        If sWKT = "POINT(0 0)" Then _iNullCoordPointsEncountered += 1

        Return sJSON
    End Function

    ''' <summary>
    ''' Variant of the Pegasus converter that writes Pitch and Roll and takes the _FOID from the
    ''' Time, Date or GPSTime columns. Its heading is always computed from movement between rows,
    ''' not read from a column.
    ''' </summary>
    Private Function ConvertSingleLinePegasustoJSON2(ByVal sHeader() As String, ByVal sPanoBatch As String, ByVal iPanoNum As Long, sVehicleConfig As String,
                            ByVal sCSV As String, ByVal sDelimiter As String)

        Dim bDoubleQuotes As Boolean = False
        Dim sFOID As String = ""
        Dim sWKT As String = "POINT(0 0)"
        Dim sClass As String = _sDefaultClass
        Dim sJSON As String = ""
        Dim sPanoFolder As String = ""

        ' lastPt is Static, so it keeps the previous row's point between calls. It is updated at
        ' the end of each row, and goes back to (0,0) at a file's first row (iPanoNum 1).
        Static lastPt As dPT3d = New dPT3d(0, 0, 0)
        If iPanoNum = 1 Then lastPt = New dPT3d(0, 0, 0)

        sCSV = pelritoUtils.ReplaceExtendedChars(sCSV)
        If pelritoUtils.ContainsUnicodeCharacter(sCSV) = True Then pelritoUtils.ShowError("Problem CSV Line:" & sCSV)

        If sCSV.Contains(Chr(34)) Then
            sCSV = RemoveQuotes(sCSV)

            bDoubleQuotes = True
        End If

        Dim vals() As String = sCSV.Split(sDelimiter)

        Dim x As Double = 0
        Dim y As Double = 0
        Dim z As Double = 0
        Dim heading As Double = 0
        Dim pitch As Double = 0
        Dim roll As Double = 0

        Dim sTime As String
        Dim xyz As dPT3d
        Dim sStyle As String

        For i As Integer = 0 To sHeader.Count - 1
            Dim headerName As String = sHeader(i)
            Dim sval As String = ""
            If i < vals.Length Then sval = vals(i)

            If headerName = "" Then Continue For

            ' Header order matters. Date appends sTime only if the Time column came first, and the
            ' first of Time or Date fills sFOID.
            If headerName = "Time" Then
                If sFOID = "" Then sFOID = sval
                sTime = sval
            ElseIf headerName = "Date" Then
                ' sTime is Nothing until a Time column is seen, and VB treats Nothing as equal to
                ' "", so the date is used on its own in that case.
                If sTime <> "" Then sval = sval & " " & sTime
                If sFOID = "" Then sFOID = sval

                Dim dtDate As DateTime = pelritoUtils.ToDate(sval)
                Dim sDate As String = pelritoUtils.StandardDate(dtDate, True)

                sJSON = sJSON & pelritoUtils.mkJSONpair("DateStamp", sDate) & ","

                ' This is reached only when both the Time and Date text were empty. The ticks of
                ' whatever ToDate returned then become the FOID.
                If sFOID = "" Then sFOID = CStr(dtDate.Ticks)
            ElseIf headerName = "GPSTime" Then
                ' GPSTime always overrides any FOID taken from Time or Date, and is prefixed with
                ' "PGT-".
                sFOID = "PGT-" & sval
            ElseIf headerName = "X1" Then
                x = pelritoUtils.ToDouble(sval)
            ElseIf headerName = "Y1" Then
                y = pelritoUtils.ToDouble(sval)
            ElseIf headerName = "Z1" Then
                z = pelritoUtils.ToDouble(sval)
            ElseIf headerName = "PITCH" Then
                pitch = pelritoUtils.ToDouble(sval)
            ElseIf headerName = "ROLL" Then
                roll = pelritoUtils.ToDouble(sval)
            ElseIf headerName = "HEADING" Then
                heading = pelritoUtils.ToDouble(sval)
            ElseIf headerName = "Start angle" Then
                heading = pelritoMaths.asDegs(pelritoUtils.ToDouble(sval))
            ElseIf headerName = "Image filename" Then
                Dim sImage As String = sval
                ' Only the part after the last backslash is kept. For example, "D:\run\Cam-12.jpg"
                ' has two backslashes, so field 2, "Cam-12.jpg", is used.
                sImage = pelritoUtils.getCSVField(pelritoUtils.getCharCount(sval, "\"), sval, "\")
                sImage = sImage.Replace(".jpg", "")

                Dim iPos As Integer = sImage.LastIndexOf("-")
                If iPos > -1 Then
                    iPos += 1
                    ' For example, "Cam-A-0012" has its last "-" at 5, so iPos is 6. The prefix
                    ' "Cam-A" loses its dashes to become "CamA", the subfolder is "Cam-A-",
                    ' PanoBatch is batch & "-CamA/Cam-A-", and PanoNum is 12.
                    Dim sPrefix As String = sImage.Substring(0, iPos - 1)
                    Dim sSubFolder As String = sImage.Substring(0, iPos)
                    sPrefix = sPrefix.Replace("-", "")
                    sPanoFolder = sPanoBatch & "-" & sPrefix & "/" & sSubFolder
                    iPanoNum = pelritoUtils.ToInt(sImage.Substring(iPos))
                End If
            Else
                sJSON = sJSON & pelritoUtils.mkJSONpair(headerName, sval) & ","
            End If

        Next

        ' Any HEADING or Start angle value read above is replaced here by the bearing from the
        ' previous row's point to this one, converted with asDegs. For the first row of each file,
        ' the bearing is taken from (0,0).
        heading = pelritoMaths.asDegs(pelritoMaths.GetBearing(lastPt.X, lastPt.Y, x, y))

        sJSON = sJSON & pelritoUtils.mkJSONpair("Alt", z.ToString("0.000")) & ","
        sJSON = sJSON & pelritoUtils.mkJSONpair("VehConf", sVehicleConfig) & ","
        ' CStr formats the heading, pitch and roll without rounding and in the current culture's
        ' number format.
        sJSON = sJSON & pelritoUtils.mkJSONpair("Heading", CStr(heading)) & ","
        sJSON = sJSON & pelritoUtils.mkJSONpair("Pitch", CStr(pitch)) & ","
        sJSON = sJSON & pelritoUtils.mkJSONpair("Roll", CStr(roll)) & ","
        sJSON = sJSON & pelritoUtils.mkJSONpair("PanoNum", iPanoNum.ToString) & ","
        sJSON = sJSON & pelritoUtils.mkJSONpair("PanoBatch", sPanoFolder) & ","

        xyz = New dPT3d(x, y, z)
        If x <> 0 Or y <> 0 Then sWKT = xyz.asWKT

        sJSON = sJSON & pelritoUtils.mkJSONpair("Z", z.ToString("0.000")) & ","

        If sJSON.Length > 0 Then sJSON = sJSON.Substring(0, sJSON.Length - 1)

        sStyle = FindAppropiateStyle(sClass, "NA")

        sJSON = "{" &
            mkJSONpair("_CLASS", sClass) & "," &
            mkJSONpair("_FOID", sFOID) & "," &
            mkJSONpair("_GEOM", sWKT) & "," &
            mkJSONpair("_STYLE", sStyle) & "," &
            sJSON & "},"


        If sWKT = "POINT(0 0)" Then _iNullCoordPointsEncountered += 1

        ' The point is stored even when it is (0,0), so the next row's bearing is then measured
        ' from the origin.
        lastPt = xyz

        Return sJSON
    End Function

#End Region

End Class
