' Stand-in for the outside workbook converter pelritoJFLtoXLSXContainer.exe (a small working
' replacement reading workbooks through ExcelDataReader).
''' <summary>
''' Started with one argument "XLS2CSV|&lt;workbook&gt;": writes the first sheet of the workbook
''' (.xls or .xlsx) as tab-separated lines to &lt;workbook folder&gt;\CSVs\&lt;name&gt;.TXT.
''' </summary>
Module CSV2XLS
    Function Main(ByVal sArgs() As String) As Integer
        Dim sParts() As String = sArgs(0).Split("|"c)
        If sParts(0) <> "XLS2CSV" OrElse sParts.Length < 2 Then Return 1
        Dim sXLS As String = sParts(1)
        Dim sCSVFolder As String = Path.Combine(Path.GetDirectoryName(sXLS), "CSVs")
        Directory.CreateDirectory(sCSVFolder)
        Using oStream As FileStream = File.OpenRead(sXLS), oReader As ExcelDataReader.IExcelDataReader = ExcelDataReader.ExcelReaderFactory.CreateReader(oStream), sw As New StreamWriter(Path.Combine(sCSVFolder, Path.GetFileNameWithoutExtension(sXLS) & ".TXT"))
            ' The reader starts on the first sheet.
            Do While oReader.Read()
                Dim sCells(oReader.FieldCount - 1) As String
                For idx As Integer = 0 To oReader.FieldCount - 1
                    sCells(idx) = Convert.ToString(oReader.GetValue(idx), CultureInfo.InvariantCulture)
                Next
                sw.WriteLine(String.Join(vbTab, sCells))
            Loop
        End Using
        Return 0
    End Function
End Module
