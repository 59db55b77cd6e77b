Public Class ExportHelper
    Public Class FieldDefEntry
    End Class
    Public Class ClassSummaryType
    End Class
End Class
