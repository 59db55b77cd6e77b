' Stands in for the outside PFTCoordinateTransformer: a small working replacement whose settings
' text is the OGC WKT of a coordinate system, converted to and from WGS84 with ProjNET.

Namespace PFTCoordinateTransformer
    Public Enum CoordinateTransformerErrorCode
        pfCoordinateTransformerSuccess = 0
        pfCoordinateTransformerInvalidSettings = 1
    End Enum
    Public Class CoordinateTransformer
        Private sMySettings As String = ""
        Private myToWGS84, myFromWGS84 As MathTransform

        Public Function LoadTransformerSettings(sSettings As String) As CoordinateTransformerErrorCode
            Try
                Dim oCS As CoordinateSystem = New CoordinateSystemFactory().CreateFromWkt(sSettings)
                Dim oFactory As New CoordinateTransformationFactory
                myToWGS84 = oFactory.CreateFromCoordinateSystems(oCS, GeographicCoordinateSystem.WGS84).MathTransform
                myFromWGS84 = oFactory.CreateFromCoordinateSystems(GeographicCoordinateSystem.WGS84, oCS).MathTransform
            Catch
                Return CoordinateTransformerErrorCode.pfCoordinateTransformerInvalidSettings
            End Try
            sMySettings = sSettings
            Return CoordinateTransformerErrorCode.pfCoordinateTransformerSuccess
        End Function

        ' A person types or pastes the WKT; True only when OK is pressed on text that loads.
        Public Function ShowCoordinateSystemDialog() As Boolean
            Dim frmDialog As New Windows.Forms.Form With {.Text = "Coordinate system (OGC WKT)", .Width = 600, .Height = 240}
            Dim txtWKT As New Windows.Forms.TextBox With {.Multiline = True, .Dock = Windows.Forms.DockStyle.Fill}
            Dim btnOK As New Windows.Forms.Button With {.Text = "OK", .Dock = Windows.Forms.DockStyle.Bottom, .DialogResult = Windows.Forms.DialogResult.OK}
            frmDialog.Controls.Add(txtWKT)
            frmDialog.Controls.Add(btnOK)
            If frmDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return False
            Return LoadTransformerSettings(txtWKT.Text) = CoordinateTransformerErrorCode.pfCoordinateTransformerSuccess
        End Function

        Public Sub GetTransformerSettings(ByRef sSettings As String)
            sSettings = sMySettings
        End Sub

        ' ProjNET's transforms here are 2D: heights pass through unchanged.
        Public Sub TransformToWGS84(dE As Double, dN As Double, dZ As Double, ByRef dLat As Double, ByRef dLng As Double, ByRef dAlt As Double)
            Dim d() As Double = myToWGS84.Transform(New Double() {dE, dN})
            dLng = d(0) : dLat = d(1) : dAlt = dZ
        End Sub

        Public Sub TransformFromWGS84(dLat As Double, dLng As Double, dAlt As Double, ByRef dE As Double, ByRef dN As Double, ByRef dZ As Double)
            Dim d() As Double = myFromWGS84.Transform(New Double() {dLng, dLat})
            dE = d(0) : dN = d(1) : dZ = dAlt
        End Sub
    End Class
End Namespace
