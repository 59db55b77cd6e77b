Imports fenveNia

' The JFL field rules every job rests on: quoted, bare and pre-quoted keys.
Public Class JsonFieldTests
    <Fact>
    Public Sub FieldsAreFoundInEachForm()
        Dim sLine As String = "{""_CLASS"":""Gully"",""_FOID"":""12"",""_GEOM"":""POINT(1 2)"",""Depth"":3.5,""List"":[1,2]},"
        Assert.Equal("Gully", pelritoUtils.ExtractJSONfield("_CLASS", sLine))
        Assert.Equal("POINT(1 2)", pelritoUtils.ExtractJSONfield("_GEOM", sLine))
        Assert.Equal("3.5", pelritoUtils.ExtractJSONfield("Depth", sLine))
        Assert.Equal("[1,2]", pelritoUtils.ExtractJSONfield("List", sLine))
        Assert.Equal("X", pelritoUtils.ExtractJSONfield("_CLASS", "{_CLASS:""X"",_FOID:""1""},"))
        Assert.Equal("abc", pelritoUtils.ExtractJSONfield("""job_id""", "{""job_id"": ""abc""}"))
        Assert.Equal("", pelritoUtils.ExtractJSONfield("FOID", sLine))
        Assert.Equal({"_CLASS", "_FOID", "_GEOM", "Depth", "List"}, pelritoUtils.ExtractJSONFieldNames(sLine).ToArray)
    End Sub

    <Fact>
    Public Sub ReplaceKeepsMissingFieldsOutAndUpdateAddsThem()
        Dim sLine As String = "{""_CLASS"":""Gully"",""_FOID"":""12""},"
        Assert.Equal("{""_CLASS"":""Pit"",""_FOID"":""12""},", pelritoUtils.ReplaceJSONfield("_CLASS", "Pit", sLine))
        Assert.Equal(sLine, pelritoUtils.ReplaceJSONfield("Depth", "1", sLine))
        Assert.Equal("{""_CLASS"":""Gully"",""_FOID"":""12"",""Depth"":""1""},", pelritoUtils.UpdateJSONField("Depth", "1", sLine))
    End Sub
End Class

Public Class WindowTests
    <Fact>
    Public Sub WindowStartsWithItsLinksAndStatusLine()
        Using oForm As New telveLio.frmUtils
            oForm.Show()
            Assert.Equal("1) MX OrthoMerge", oForm.LinkLabel32.Text)
            CallPrivate(oForm, "UpdateStatusMessage", "Working")
            Assert.Equal("Working", oForm.lblStatus.Text)
        End Using
    End Sub
End Class
