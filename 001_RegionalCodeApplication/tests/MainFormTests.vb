Public Class MainFormTests
    Implements IDisposable

    Private gForm As New MainForm

    Public Sub New()
        gForm.Show()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        gForm.Close()
        gForm.Dispose()
    End Sub

    <Fact>
    Public Sub StartShowsGridDateListButtonsAndIdleLabel()
        Assert.IsType(Of DataGridView)(gForm.Controls("DataGridView1"))
        Assert.IsType(Of ComboBox)(gForm.Controls("ComboBox1"))
        For lintCount As Integer = 1 To 5
            Assert.IsType(Of Button)(gForm.Controls("Button" & lintCount))
        Next
        Assert.Equal("消息:待命", gForm.Controls("Label1").Text)
    End Sub

    <Fact>
    Public Sub DownloadInformationListsEachPublishedDateOnce()
        For lintCount As Integer = 1 To 2
            ClickButton("Button1")
            Assert.Equal({"20101031", "20091231"}, ListedDates())
            Assert.Equal("消息:待命", gForm.Controls("Label1").Text)
        Next
    End Sub

    Private Sub ClickButton(ByVal name As String)
        DirectCast(gForm.Controls(name), Button).PerformClick()
        Application.DoEvents()
    End Sub

    Private Function ListedDates() As String()
        With DirectCast(gForm.Controls("ComboBox1"), ComboBox)
            Return .Items.Cast(Of Object).Select(Function(item) .GetItemText(item)).ToArray()
        End With
    End Function
End Class
