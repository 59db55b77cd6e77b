Namespace pelrito
    Public Class UKCoordSys
        Public Function SetCoordSystem(iCoordSys As Integer, sOSTNFile As String) As Boolean
            Return False
        End Function
        Public Sub ENZToLatLngAlt(dE As Double, dN As Double, dZ As Double, ByRef dLat As Double, ByRef dLng As Double, ByRef dAlt As Double)
        End Sub
        Public Sub LatLngAltToENZ(dLat As Double, dLng As Double, dAlt As Double, ByRef dE As Double, ByRef dN As Double, ByRef dZ As Double)
        End Sub
    End Class
End Namespace
