''' <summary>
''' Survey geometry helpers. Bearings are grid bearings in radians, clockwise from north (+Y);
''' distances and chainages are plan (X/Y) distances; offsets are positive to the right of the
''' line's direction. WKT is the JFL geometry text: POINT(x y z), LINESTRING(x y z,...) and
''' POLYGON((x y z,...)).
''' </summary>
Public Module pelritoMaths
    Public Class dPT3d
        Public X As Double
        Public Y As Double
        Public Z As Double
        Public Sub New()
        End Sub
        Public Sub New(ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double)
            X = dX : Y = dY : Z = dZ
        End Sub
        ''' <summary>
        ''' Reads the first coordinate of WKT such as "POINT(1 2 3)" or "POINT (1 2)", or of bare
        ''' "1 2 3". A missing Z is 0.
        ''' </summary>
        Public Sub New(ByVal sWKT As String)
            Dim sXYZ() As String = sWKT.Substring(sWKT.IndexOf("(") + 1).Replace("(", "").Replace(")", "").Split(","c)(0).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If sXYZ.Length > 0 Then X = Val(sXYZ(0))
            If sXYZ.Length > 1 Then Y = Val(sXYZ(1))
            If sXYZ.Length > 2 Then Z = Val(sXYZ(2))
        End Sub
        Public Sub New(ByVal pt As dPT3d)
            X = pt.X : Y = pt.Y : Z = pt.Z
        End Sub
        ''' <summary>"x y z" to 3 decimals, one WKT vertex.</summary>
        Friend Function asWKTcoord() As String
            Return X.ToString("0.000") & " " & Y.ToString("0.000") & " " & Z.ToString("0.000")
        End Function
        Public Function asWKT() As String
            Return "POINT(" & asWKTcoord() & ")"
        End Function
        ''' <summary>For latitude/longitude: X and Y to 7 decimals, Z to 3.</summary>
        Public Function asWKT7dp() As String
            Return "POINT(" & X.ToString("0.0000000") & " " & Y.ToString("0.0000000") & " " & Z.ToString("0.000") & ")"
        End Function
        ''' <summary>"x,y,z" to 3 decimals, for CSV and MX input rows.</summary>
        Public Function asXYZ() As String
            Return X.ToString("0.000") & "," & Y.ToString("0.000") & "," & Z.ToString("0.000")
        End Function
    End Class
    Public Class dPT
        Public X As Double
        Public Y As Double
        Public Sub New(ByVal dX As Double, ByVal dY As Double)
            X = dX : Y = dY
        End Sub
    End Class

    Public Function asDegs(ByVal dRads As Double) As Double
        Return dRads * 180 / Math.PI
    End Function
    Public Function asRads(ByVal dDegs As Double) As Double
        Return dDegs * Math.PI / 180
    End Function

    ''' <summary>Grid bearing from point 1 to point 2, in radians from 0 up to 2 pi.</summary>
    Public Function GetBearing(ByVal dX1 As Double, ByVal dY1 As Double, ByVal dX2 As Double, ByVal dY2 As Double) As Double
        Dim dBrg As Double = Math.Atan2(dX2 - dX1, dY2 - dY1)
        If dBrg < 0 Then dBrg += 2 * Math.PI
        Return dBrg
    End Function
    Public Function GetDist(ByVal dX1 As Double, ByVal dY1 As Double, ByVal dX2 As Double, ByVal dY2 As Double) As Double
        Return Math.Sqrt((dX2 - dX1) ^ 2 + (dY2 - dY1) ^ 2)
    End Function
    ''' <summary>The point dDist along grid bearing dBrg (radians) from (dX, dY).</summary>
    Public Sub BrgDistCalc2D(ByVal dX As Double, ByVal dY As Double, ByVal dBrg As Double, ByVal dDist As Double, ByRef dNewX As Double, ByRef dNewY As Double)
        dNewX = dX + dDist * Math.Sin(dBrg)
        dNewY = dY + dDist * Math.Cos(dBrg)
    End Sub

    ''' <summary>Plan length of the line, plus the closing edge when bClosed.</summary>
    Public Function CalcTotalLength(ByVal pts As List(Of dPT3d), ByVal bClosed As Boolean) As Double
        Dim dTotal As Double = 0
        For i As Integer = 1 To pts.Count - 1
            dTotal += GetDist(pts(i - 1).X, pts(i - 1).Y, pts(i).X, pts(i).Y)
        Next
        If bClosed And pts.Count > 1 Then dTotal += GetDist(pts.Last.X, pts.Last.Y, pts.First.X, pts.First.Y)
        Return dTotal
    End Function
    ''' <summary>Signed plan area of the ring (positive anticlockwise); closed or not.</summary>
    Public Function CalcTotalArea(ByVal pts As List(Of dPT3d)) As Double
        Dim dArea As Double = 0
        For i As Integer = 0 To pts.Count - 1
            Dim pNext As dPT3d = pts((i + 1) Mod pts.Count)
            dArea += pts(i).X * pNext.Y - pNext.X * pts(i).Y
        Next
        Return dArea / 2
    End Function

    ''' <summary>
    ''' Index of the segment holding chainage dDist, leaving in dDist the distance along it. Before
    ''' the start and past the end the first and last segments are extended.
    ''' </summary>
    Private Function FindSegmentDownLine(ByVal pts As List(Of dPT3d), ByRef dDist As Double) As Integer
        Dim i As Integer = 0
        Do While i < pts.Count - 2
            Dim dLen As Double = GetDist(pts(i).X, pts(i).Y, pts(i + 1).X, pts(i + 1).Y)
            If dDist <= dLen Then Exit Do
            dDist -= dLen
            i += 1
        Loop
        Return i
    End Function
    ''' <summary>
    ''' The point at chainage dDist down the line, moved dOffset square to the right of it (left
    ''' when negative). Z is interpolated along the segment.
    ''' </summary>
    Public Function CalcXYDownLine(ByVal pts As List(Of dPT3d), ByVal dDist As Double, ByVal dOffset As Double) As dPT3d
        Dim i As Integer = FindSegmentDownLine(pts, dDist)
        Dim p1 As dPT3d = pts(i), p2 As dPT3d = pts(i + 1)
        Dim dBrg As Double = GetBearing(p1.X, p1.Y, p2.X, p2.Y)
        Dim pt As New dPT3d(0, 0, p1.Z + (p2.Z - p1.Z) * dDist / GetDist(p1.X, p1.Y, p2.X, p2.Y))
        BrgDistCalc2D(p1.X, p1.Y, dBrg, dDist, pt.X, pt.Y)
        BrgDistCalc2D(pt.X, pt.Y, dBrg + Math.PI / 2, dOffset, pt.X, pt.Y)
        Return pt
    End Function
    ''' <summary>Grid bearing (radians) of the segment at chainage dDist.</summary>
    Public Function CalcBearingDownLine(ByVal pts As List(Of dPT3d), ByVal dDist As Double) As Double
        Dim i As Integer = FindSegmentDownLine(pts, dDist)
        Return GetBearing(pts(i).X, pts(i).Y, pts(i + 1).X, pts(i + 1).Y)
    End Function
    ''' <summary>
    ''' Projects pt square onto the line: dChainage is the distance down the line to the foot and
    ''' dOffset the distance right of the line (negative left). Of the segments the foot falls
    ''' within, the nearest is taken; the first segment is extended before the start (a negative
    ''' chainage) and the last past the end. False, with both left as they were, for a line of
    ''' fewer than two points.
    ''' </summary>
    Public Function CalcChainageDownLine(ByVal pts As List(Of dPT3d), ByVal pt As dPT3d, ByRef dChainage As Double, ByRef dOffset As Double) As Boolean
        Dim bFound As Boolean = False
        Dim dSoFar As Double = 0
        For i As Integer = 0 To pts.Count - 2
            Dim dLen As Double = GetDist(pts(i).X, pts(i).Y, pts(i + 1).X, pts(i + 1).Y)
            Dim dUX As Double = (pts(i + 1).X - pts(i).X) / dLen
            Dim dUY As Double = (pts(i + 1).Y - pts(i).Y) / dLen
            Dim dAlong As Double = (pt.X - pts(i).X) * dUX + (pt.Y - pts(i).Y) * dUY
            Dim dAcross As Double = (pt.X - pts(i).X) * dUY - (pt.Y - pts(i).Y) * dUX
            If (dAlong >= 0 Or i = 0) And (dAlong <= dLen Or i = pts.Count - 2) And (Not bFound Or Math.Abs(dAcross) < Math.Abs(dOffset)) Then
                dChainage = dSoFar + dAlong
                dOffset = dAcross
                bFound = True
            End If
            dSoFar += dLen
        Next
        Return bFound
    End Function

    ''' <summary>
    ''' A field worked out from the geometry: names ending Easting or Northing give X or Y, to 3
    ''' decimals, of the first vertex, of the last for names starting End, or of the centre for
    ''' names starting Central (half way down a LINESTRING, the middle of the extent otherwise).
    ''' Other names, and geometry without points, give sValue back.
    ''' </summary>
    Public Function CalulateGeometryField(ByVal sFieldName As String, ByVal sGEOM As String, ByVal sValue As String) As String
        Dim pts As New List(Of dPT3d)
        If WKTtoPTS(sGEOM, pts) = 0 Then Return sValue
        Dim pt As dPT3d = pts.First
        If sFieldName.StartsWith("End") Then pt = pts.Last
        If sFieldName.StartsWith("Central") Then
            If sGEOM.StartsWith("LINESTRING") And pts.Count > 1 Then
                pt = CalcXYDownLine(pts, CalcTotalLength(pts, False) / 2, 0)
            Else
                Dim dMinX As Double = pts(0).X, dMaxX As Double = pts(0).X, dMinY As Double = pts(0).Y, dMaxY As Double = pts(0).Y
                For Each p As dPT3d In pts
                    dMinX = Math.Min(dMinX, p.X) : dMaxX = Math.Max(dMaxX, p.X)
                    dMinY = Math.Min(dMinY, p.Y) : dMaxY = Math.Max(dMaxY, p.Y)
                Next
                pt = New dPT3d((dMinX + dMaxX) / 2, (dMinY + dMaxY) / 2, 0)
            End If
        End If
        If sFieldName.EndsWith("Easting") Then Return pt.X.ToString("0.000")
        If sFieldName.EndsWith("Northing") Then Return pt.Y.ToString("0.000")
        Return sValue
    End Function

    Public Function PTtoWKT(ByVal pt As dPT3d) As String
        Return pt.asWKT
    End Function
    Public Function WKTtoPT(ByVal sWKT As String) As dPT3d
        Return New dPT3d(sWKT)
    End Function
    ''' <summary>
    ''' Fills pts with every vertex of POINT, LINESTRING or POLYGON WKT (all rings, in order) and
    ''' returns the count.
    ''' </summary>
    Public Function WKTtoPTS(ByVal sWKT As String, ByVal pts As List(Of dPT3d)) As Integer
        pts.Clear()
        For Each sPT As String In sWKT.Substring(sWKT.IndexOf("(") + 1).Replace("(", "").Replace(")", "").Split(","c)
            If sPT.Trim <> "" Then pts.Add(New dPT3d(sPT))
        Next
        Return pts.Count
    End Function
    ''' <summary>
    ''' LINESTRING of the points, or when bClosed a POLYGON closed by repeating the first point.
    ''' </summary>
    Public Function PolyLinetoWKT(ByVal pts As List(Of dPT3d), ByVal bClosed As Boolean) As String
        Dim sCoords As String = ""
        For Each p As dPT3d In pts
            sCoords &= If(sCoords = "", "", ",") & p.asWKTcoord()
        Next
        ' A closed ring ends on its first point, which is added when the points don't already.
        If bClosed And pts.Last.asWKTcoord() = pts.First.asWKTcoord() Then Return "POLYGON((" & sCoords & "))"
        If bClosed Then Return "POLYGON((" & sCoords & "," & pts.First.asWKTcoord() & "))"
        Return "LINESTRING(" & sCoords & ")"
    End Function
End Module
