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
End Class
