' The window starts with its links and its status line.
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
