Namespace PFTCoordinateTransformer
    Public Enum CoordinateTransformerErrorCode
        pfCoordinateTransformerSuccess = 0
        pfCoordinateTransformerInvalidSettings = 1
    End Enum
    Public Class CoordinateTransformer
        Public Function LoadTransformerSettings(sSettings As String) As CoordinateTransformerErrorCode
            Return CoordinateTransformerErrorCode.pfCoordinateTransformerInvalidSettings
        End Function
        Public Function ShowCoordinateSystemDialog() As Boolean
            Return False
        End Function
        Public Sub GetTransformerSettings(ByRef sSettings As String)
        End Sub
        Public Sub TransformToWGS84(dE As Double, dN As Double, dZ As Double, ByRef dLat As Double, ByRef dLng As Double, ByRef dAlt As Double)
        End Sub
        Public Sub TransformFromWGS84(dLat As Double, dLng As Double, dAlt As Double, ByRef dE As Double, ByRef dN As Double, ByRef dZ As Double)
        End Sub
    End Class
End Namespace
