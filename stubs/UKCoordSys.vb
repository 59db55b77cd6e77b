' Stands in for pelrito's outside UKCoordSys: a small working replacement converting WGS84 to and
' from British National Grid (through an OSTN02 grid file), Irish Grid (TM75) or ITM, with ProjNET.

Namespace pelrito
    Public Class UKCoordSys
        ' 1: ETRS89 on the National Grid projection (GRS80), before the OSTN02 shifts; 2: TM75 / Irish
        ' Grid with its 7-parameter shift to WGS84 (EPSG 1954); 3: ITM (ETRS89 taken as WGS84).
        Private Shared sWKT() As String = {
            "PROJCS[""ETRS89 / National Grid"",GEOGCS[""ETRS89"",DATUM[""ETRS89"",SPHEROID[""GRS 1980"",6378137,298.257222101]],PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""latitude_of_origin"",49],PARAMETER[""central_meridian"",-2],PARAMETER[""scale_factor"",0.9996012717],PARAMETER[""false_easting"",400000],PARAMETER[""false_northing"",-100000],UNIT[""metre"",1]]",
            "PROJCS[""TM75 / Irish Grid"",GEOGCS[""TM75"",DATUM[""Geodetic_Datum_of_1965"",SPHEROID[""Airy Modified 1849"",6377340.189,299.3249646],TOWGS84[482.5,-130.6,564.6,-1.042,-0.214,-0.631,8.15]],PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""latitude_of_origin"",53.5],PARAMETER[""central_meridian"",-8],PARAMETER[""scale_factor"",1.000035],PARAMETER[""false_easting"",200000],PARAMETER[""false_northing"",250000],UNIT[""metre"",1]]",
            "PROJCS[""IRENET95 / Irish Transverse Mercator"",GEOGCS[""IRENET95"",DATUM[""IRENET95"",SPHEROID[""GRS 1980"",6378137,298.257222101]],PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""latitude_of_origin"",53.5],PARAMETER[""central_meridian"",-8],PARAMETER[""scale_factor"",0.99982],PARAMETER[""false_easting"",600000],PARAMETER[""false_northing"",750000],UNIT[""metre"",1]]"}
        Private iMyCoordSys As Integer
        Private myToGrid, myFromGrid As MathTransform
        ' OSTN02 nodes by record number: SE, SN, SG.
        Private myOSTN As Dictionary(Of Integer, Double())

        ' 0 is no transformation: WGS84 passes through unchanged (E = longitude, N = latitude).
        Public Function SetCoordSystem(iCoordSys As Integer, sOSTNFile As String) As Boolean
            iMyCoordSys = iCoordSys
            If iCoordSys = 0 Then Return True
            If iCoordSys = 1 Then
                If Not IO.File.Exists(sOSTNFile) Then Return False
                myOSTN = New Dictionary(Of Integer, Double())
                For Each sLine As String In IO.File.ReadLines(sOSTNFile)
                    Dim sFields() As String = sLine.Split(","c)
                    If sFields.Length >= 6 Then myOSTN(CInt(Val(sFields(0)))) = {Val(sFields(3)), Val(sFields(4)), Val(sFields(5))}
                Next
            End If
            Dim oGrid As ProjectedCoordinateSystem = New CoordinateSystemFactory().CreateFromWkt(sWKT(iCoordSys - 1))
            Dim oLL As GeographicCoordinateSystem = If(iCoordSys = 2, GeographicCoordinateSystem.WGS84, oGrid.GeographicCoordinateSystem)
            Dim oFactory As New CoordinateTransformationFactory
            myToGrid = oFactory.CreateFromCoordinateSystems(oLL, oGrid).MathTransform
            myFromGrid = oFactory.CreateFromCoordinateSystems(oGrid, oLL).MathTransform
            Return True
        End Function

        ' ProjNET's transforms here are 2D: heights pass through unchanged except for OSTN02's SG.
        ' Outputs are written only once the conversion has worked.
        Public Sub ENZToLatLngAlt(dE As Double, dN As Double, dZ As Double, ByRef dLat As Double, ByRef dLng As Double, ByRef dAlt As Double)
            If iMyCoordSys = 0 Then dLng = dE : dLat = dN : dAlt = dZ : Return
            Dim dShift() As Double = {0.0, 0.0, 0.0}, dLast() As Double
            If iMyCoordSys = 1 Then
                ' The shifts belong to the ETRS89 position, so look them up again where the last
                ' estimate lands until they settle.
                dShift = OSTNShift(dE, dN)
                Do
                    dLast = dShift
                    dShift = OSTNShift(dE - dShift(0), dN - dShift(1))
                Loop While Math.Abs(dShift(0) - dLast(0)) + Math.Abs(dShift(1) - dLast(1)) > 0.0001
            End If
            Dim d() As Double = myFromGrid.Transform(New Double() {dE - dShift(0), dN - dShift(1)})
            dLng = d(0) : dLat = d(1) : dAlt = dZ + dShift(2)
        End Sub

        Public Sub LatLngAltToENZ(dLat As Double, dLng As Double, dAlt As Double, ByRef dE As Double, ByRef dN As Double, ByRef dZ As Double)
            If iMyCoordSys = 0 Then dE = dLng : dN = dLat : dZ = dAlt : Return
            Dim d() As Double = myToGrid.Transform(New Double() {dLng, dLat})
            Dim dShift() As Double = If(iMyCoordSys = 1, OSTNShift(d(0), d(1)), {0.0, 0.0, 0.0})
            dE = d(0) + dShift(0) : dN = d(1) + dShift(1) : dZ = dAlt - dShift(2)
        End Sub

        ' Bilinear interpolation of SE, SN, SG between the 4 nodes of the 1 km cell holding the ETRS89
        ' grid position; a node missing from the file throws.
        Private Function OSTNShift(dE As Double, dN As Double) As Double()
            Dim iCol As Integer = CInt(Math.Floor(dE / 1000)), iRow As Integer = CInt(Math.Floor(dN / 1000))
            Dim dX As Double = dE / 1000 - iCol, dY As Double = dN / 1000 - iRow
            Dim iRec As Integer = iCol + iRow * 701 + 1
            Dim d0() As Double = myOSTN(iRec), d1() As Double = myOSTN(iRec + 1), d2() As Double = myOSTN(iRec + 702), d3() As Double = myOSTN(iRec + 701)
            Dim dShift(2) As Double
            For i As Integer = 0 To 2
                dShift(i) = (1 - dX) * (1 - dY) * d0(i) + dX * (1 - dY) * d1(i) + dX * dY * d2(i) + (1 - dX) * dY * d3(i)
            Next
            Return dShift
        End Function
    End Class
End Namespace
