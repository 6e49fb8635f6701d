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

    <Fact>
    Public Sub DownloadShowsTheChosenDatesRowsAndCount()
        ClickButton("Button2")
        Assert.Null(Grid.DataSource)
        Assert.Equal("消息:待命", gForm.Controls("Label1").Text)

        ClickButton("Button1")
        ClickButton("Button2")
        Assert.Equal({"110000 北京市", "110101 东城区", "120000 天津市", "130000 河北省"}, GridRows())
        Assert.Equal("消息:20101031共有数据4项", gForm.Controls("Label1").Text)

        Dates.SelectedIndex = 1
        Assert.Empty(GridRows())
        ClickButton("Button2")
        Assert.Equal({"110000 北京市", "110103 崇文区", "120000 天津市"}, GridRows())
        Assert.Equal("消息:20091231共有数据3项", gForm.Controls("Label1").Text)
    End Sub

    <Fact>
    Public Sub DownloadStartsExcelAgainAfterQuittingIt()
        ClickButton("Button1")
        ClickButton("Button2")
        ClickButton("Button3")
        Dates.SelectedIndex = 1
        ClickButton("Button2")
        Assert.Equal({"110000 北京市", "110103 崇文区", "120000 天津市"}, GridRows())
    End Sub

    Private ReadOnly Property Grid As DataGridView
        Get
            Return DirectCast(gForm.Controls("DataGridView1"), DataGridView)
        End Get
    End Property

    Private ReadOnly Property Dates As ComboBox
        Get
            Return DirectCast(gForm.Controls("ComboBox1"), ComboBox)
        End Get
    End Property

    Private Function GridRows() As String()
        Return Grid.Rows.Cast(Of DataGridViewRow).Where(Function(row) Not row.IsNewRow) _
            .Select(Function(row) String.Format("{0} {1}", row.Cells("Code").Value, row.Cells("Name").Value)).ToArray()
    End Function

    Private Sub ClickButton(ByVal name As String)
        DirectCast(gForm.Controls(name), Button).PerformClick()
        Application.DoEvents()
    End Sub

    Private Function ListedDates() As String()
        With Dates
            Return .Items.Cast(Of Object).Select(Function(item) .GetItemText(item)).ToArray()
        End With
    End Function
End Class
