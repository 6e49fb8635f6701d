''' <summary>
''' Exercises MainForm end to end as xUnit tests. Each test instance creates and shows a fresh form,
''' clicks its buttons with PerformClick, and then reads back the grid, the date combo box, the
''' status label and the file named by REGIONALCODEWORKS_FILE. After each click the message loop is
''' pumped so that handlers finish before the assertions run. Dispose closes the form, so only the
''' records file carries over between tests. Tests therefore count its lines first and compare only
''' the lines added after that.
''' </summary>
Public Class MainFormTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own form.
    ''' </summary>
    Private gForm As New MainForm

    Public Sub New()
        gForm.Show()
        ' Lets the form's pending load and paint messages run before any control is inspected.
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
        ' Button1 through Button5 are all found by name, so renaming any of them fails this test.
        For lintCount As Integer = 1 To 5
            Assert.IsType(Of Button)(gForm.Controls("Button" & lintCount))
        Next
        Assert.Equal("消息:待命", gForm.Controls("Label1").Text)
    End Sub

    <Fact>
    Public Sub DownloadInformationListsEachPublishedDateOnce()
        ' The second click must rebuild the list rather than append to it, or the comparison would
        ' show duplicated dates.
        For lintCount As Integer = 1 To 2
            ClickButton("Button1")
            Assert.Equal({"20101031", "20091231"}, ListedDates())
            Assert.Equal("消息:待命", gForm.Controls("Label1").Text)
        Next
    End Sub

    <Fact>
    Public Sub DownloadShowsTheChosenDatesRowsAndCount()
        ClickButton("Button2")
        ' Before Button1 has listed any dates, Button2 leaves the grid unbound and the label idle.
        Assert.Null(Grid.DataSource)
        Assert.Equal("消息:待命", gForm.Controls("Label1").Text)

        ClickButton("Button1")
        ClickButton("Button2")
        Assert.Equal({"110000 北京市", "110101 东城区", "120000 天津市", "130000 河北省"}, GridRows())
        Assert.Equal("消息:20101031共有数据4项", gForm.Controls("Label1").Text)

        ' Changing the selected date empties the grid at once, before Button2 loads again.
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
        ' Button3 quits Excel, and the next Button2 must still succeed, so downloading has to
        ' start Excel again.
        ClickButton("Button3")
        Dates.SelectedIndex = 1
        ClickButton("Button2")
        Assert.Equal({"110000 北京市", "110103 崇文区", "120000 天津市"}, GridRows())
    End Sub

    <Fact>
    Public Sub UpdateSendsTheGridRowsWithTheChosenDate()
        ' Earlier tests may have already written to the records file, so only lines past this
        ' count are checked.
        Dim lintSent As Integer = DatabaseLines().Length
        Dim lstrMessages As New List(Of String)
        ' Records every label change, giving the full sequence of progress messages rather than
        ' just the last one.
        AddHandler gForm.Controls("Label1").TextChanged, Sub(sender, e) lstrMessages.Add(gForm.Controls("Label1").Text)
        ClickButton("Button4")
        Assert.Equal(lintSent, DatabaseLines().Length)
        ' With no rows loaded, Button4 writes nothing and never touches the label.
        Assert.Empty(lstrMessages)

        ClickButton("Button1")
        ClickButton("Button2")
        ClickButton("Button4")
        Dim lstrRows As String() = {"110000" & vbTab & "北京市" & vbTab & "20101031", "110101" & vbTab & "东城区" & vbTab & "20101031",
                                    "120000" & vbTab & "天津市" & vbTab & "20101031", "130000" & vbTab & "河北省" & vbTab & "20101031"}
        Assert.Equal(lstrRows, DatabaseLines().Skip(lintSent))
        Assert.Equal("消息:待命", gForm.Controls("Label1").Text)

        ' After 退出Excel updating the database still works.
        ClickButton("Button3")
        lstrMessages.Clear()
        ClickButton("Button4")
        ' A second update appends the same four rows again instead of replacing the earlier ones.
        Assert.Equal(lstrRows.Concat(lstrRows), DatabaseLines().Skip(lintSent))
        Assert.Equal({"消息:开始更新20101031数据到数据库...", "消息:已处理 区划码:110000 名称:北京市", "消息:已处理 区划码:110101 名称:东城区",
                      "消息:已处理 区划码:120000 名称:天津市", "消息:已处理 区划码:130000 名称:河北省", "消息:待命"}, lstrMessages)
    End Sub

    <Fact>
    Public Sub UpdateAllSendsEveryDatesRowsOnceFromTheLast()
        Dim lintSent As Integer = DatabaseLines().Length
        ClickButton("Button1")
        ClickButton("Button5")
        ' Rows for 20091231, the last listed date, come first, followed by those for 20101031.
        Assert.Equal({"110000" & vbTab & "北京市" & vbTab & "20091231", "110103" & vbTab & "崇文区" & vbTab & "20091231", "120000" & vbTab & "天津市" & vbTab & "20091231",
                      "110000" & vbTab & "北京市" & vbTab & "20101031", "110101" & vbTab & "东城区" & vbTab & "20101031", "120000" & vbTab & "天津市" & vbTab & "20101031",
                      "130000" & vbTab & "河北省" & vbTab & "20101031"}, DatabaseLines().Skip(lintSent))
    End Sub

    ' The records that the SQL Server stand-in has received, one a line.
    Private Function DatabaseLines() As String()
        Dim lstrFile As String = Environment.GetEnvironmentVariable("REGIONALCODEWORKS_FILE")
        ' A missing file counts as no records, so a count taken before the first write is zero.
        If Not IO.File.Exists(lstrFile) Then Return New String() {}
        Return IO.File.ReadAllLines(lstrFile)
    End Function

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
        ' Skips the placeholder row the grid shows for adding new rows, and expects columns named
        ' Code and Name.
        Return Grid.Rows.Cast(Of DataGridViewRow).Where(Function(row) Not row.IsNewRow) _
            .Select(Function(row) String.Format("{0} {1}", row.Cells("Code").Value, row.Cells("Name").Value)).ToArray()
    End Function

    Private Sub ClickButton(ByVal name As String)
        DirectCast(gForm.Controls(name), Button).PerformClick()
        ' Handles any messages queued by the click handler before the caller asserts.
        Application.DoEvents()
    End Sub

    Private Function ListedDates() As String()
        With Dates
            ' GetItemText returns the displayed text, so this works whether the items are strings
            ' or bound objects.
            Return .Items.Cast(Of Object).Select(Function(item) .GetItemText(item)).ToArray()
        End With
    End Function
End Class
