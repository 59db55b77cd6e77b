' Stand-in for the outside pelrito PostGIS library: runs a query against PostgreSQL/PostGIS
' through Npgsql and writes the rows as a JFL (a job header, then one feature a line).

Namespace pelrito
    Public Class clsJFLtoPostGIS
        ''' <summary>
        ''' The connection file holds Host=, Port=, Database=, Username= and Password= lines.
        ''' The query returns foid, geometry as WKT, class and a json column, in that order.
        ''' Returns the number of rows written, or -1 when the query fails.
        ''' </summary>
        Public Function RebuildJFLfromPostGISDBquery(sConnectFile As String, sTable As String, sClass As String, sQuery As String, sJFL As String) As Integer
            Dim sConnect As String = String.Join(";", File.ReadAllLines(sConnectFile).Where(Function(s) s.Contains("=")))
            Dim iCount As Integer = 0
            Try
                Using myConn As New NpgsqlConnection(sConnect)
                    myConn.Open()
                    Using myCmd As New NpgsqlCommand(sQuery, myConn), myReader As NpgsqlDataReader = myCmd.ExecuteReader()
                        Using sw As New StreamWriter(sJFL)
                            Dim sName As String = Path.GetFileNameWithoutExtension(sJFL)
                            sw.WriteLine("{""name"":""" & sName & """,""jobname"":""" & sName & """,""source"":""" & sTable & """},")
                            Do While myReader.Read()
                                Dim sLine As String = "{""_FOID"":""" & myReader.GetValue(0).ToString & """,""_CLASS"":""" & myReader.GetValue(2).ToString & """,""_GEOM"":""" & myReader.GetValue(1).ToString & """"
                                Dim sFields As String = If(myReader.IsDBNull(3), "", myReader.GetValue(3).ToString.Trim.TrimStart("{"c).TrimEnd("}"c).Trim)
                                If sFields <> "" Then sLine &= "," & sFields
                                sw.WriteLine(sLine & "},")
                                iCount += 1
                            Loop
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Return -1
            End Try
            Return iCount
        End Function
    End Class
End Namespace
