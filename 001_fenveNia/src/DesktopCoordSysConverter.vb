' Converts between grid easting/northing/height and WGS84 latitude/longitude/altitude through one
' of two backends, chosen once in the constructor from the sDAT string. If sDAT contains
' "Integrated" it is treated as a selector for the pelrito.UKCoordSys backend; otherwise it is a
' path to a settings file for the PFTCoordinateTransformer backend. The two conversion methods
' share that choice. They return False whenever the chosen backend could not be set up or throws.
Imports System.IO

Public Class DesktopCoordSysConverter
    Private myTrimbleConverter As PFTCoordinateTransformer.CoordinateTransformer
    Private myPELRITOConvertor As pelrito.UKCoordSys
    ''' <summary>
    ''' Defaults to True, so a settings path pointing to no file leaves no converter, and every
    ''' conversion returns False.
    ''' </summary>
    Private _bUsePFTools As Boolean = True

    Public Sub New(ByVal sDAT As String)
        If sDAT.Contains("Integrated") Then
            _bUsePFTools = False
            myPELRITOConvertor = New pelrito.UKCoordSys
            Dim sOSTNFromPath As String = pelritoUtils.GetMyDaldarixFolder & "\Resources\OSTN02.TRN"
            ' Later checks override earlier ones: "Integrated ITM OSTN" yields 3. If no keyword
            ' matches, the value stays 0.
            Dim iCoordSys As Integer = 0
            If (sDAT.Contains("OSTN")) Then
                iCoordSys = 1
            End If
            If (sDAT.Contains("75")) Then
                iCoordSys = 2
            End If
            If (sDAT.Contains("ITM")) Then
                iCoordSys = 3
            End If
            ' A rejected coordinate system leaves the backend Nothing, so conversions report False
            ' instead of using an unconfigured object.
            If (Not myPELRITOConvertor.SetCoordSystem(iCoordSys, sOSTNFromPath)) Then
                myPELRITOConvertor = Nothing
            End If
            Return
        End If

        _bUsePFTools = True
        If (Not File.Exists(sDAT)) Then Return


        ' This read sits outside the Try, so an unreadable file raises out of the constructor.
        Dim sr As New StreamReader(sDAT)
        Dim sSettings As String = sr.ReadToEnd()
        sr.Close()
        Try

            myTrimbleConverter = New PFTCoordinateTransformer.CoordinateTransformer()
            ' actually try to fininsht initializing this thing
            Dim ivStartErr As PFTCoordinateTransformer.CoordinateTransformerErrorCode = myTrimbleConverter.LoadTransformerSettings(sSettings)
            ' On success the method falls through with the loaded converter kept.
            If (ivStartErr <> PFTCoordinateTransformer.CoordinateTransformerErrorCode.pfCoordinateTransformerSuccess) Then
                ' Settings the user confirms in the dialog overwrite the file, so the next
                ' construction loads them; a cancelled dialog leaves no converter, so
                ' conversions return False.
                If (myTrimbleConverter.ShowCoordinateSystemDialog) Then
                    myTrimbleConverter.GetTransformerSettings(sSettings)
                    Dim writer As StreamWriter = New StreamWriter(sDAT)
                    writer.Write(sSettings)
                    writer.Close()
                Else
                    myTrimbleConverter = Nothing
                End If
                Return
            End If
        Catch eX As Exception
            ' Any setup exception discards the converter rather than leaving it half-initialised.
            myTrimbleConverter = Nothing
        End Try

    End Sub

    Function ENZtoLatLngAlt(ByVal dE As Double, ByVal dN As Double, ByVal dZ As Double, ByRef dLat As Double, ByRef dLng As Double, ByRef dAlt As Double) As Boolean
        Try
            ' Outputs are zeroed first, so an early False return leaves 0, 0, 0.
            dLat = 0
            dLng = 0
            dAlt = 0
            If (_bUsePFTools) Then
                If (myTrimbleConverter Is Nothing) Then
                    Return False
                End If
                myTrimbleConverter.TransformToWGS84(dE, dN, dZ, dLat, dLng, dAlt)

            Else
                If (myPELRITOConvertor Is Nothing) Then
                    Return False
                End If

                myPELRITOConvertor.ENZToLatLngAlt(dE, dN, dZ, dLat, dLng, dAlt)
            End If
        Catch
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Inverse of ENZtoLatLngAlt, with the same backend selection, zeroing and failure rules.
    ''' </summary>
    Function LatLngAlttoENZ(ByVal dLat As Double, ByVal dLng As Double, ByVal dAlt As Double, ByRef dE As Double, ByRef dN As Double, ByRef dZ As Double) As Boolean
        Try
            dE = 0
            dN = 0
            dZ = 0
            If (_bUsePFTools) Then
                If (myTrimbleConverter Is Nothing) Then
                    Return False
                End If
                myTrimbleConverter.TransformFromWGS84(dLat, dLng, dAlt, dE, dN, dZ)
            Else
                If (myPELRITOConvertor Is Nothing) Then
                    Return False
                End If

                myPELRITOConvertor.LatLngAltToENZ(dLat, dLng, dAlt, dE, dN, dZ)
            End If
        Catch
            Return False
        End Try
        Return True
    End Function
End Class
