' A Windows form drives a three-step flow: it downloads a list of published updates into the combo
' box, loads the selected update's address into the grid through an Excel-backed query table, and
' imports the grid's table into the database under the combo box's date text. The Excel query
' table starts on the first load, and later loads reuse it until ClearEnvironment releases it. A
' batch button repeats load and import for each listed entry over one database connection. All
' progress goes to one status label, which the updater's completion event also writes to.
Imports RegionalCodeLibrary.Database
Imports RegionalCodeLibrary.NET

Public Class MainForm

    Private gNetInformation As New NetInformation
    Private gQueryTable As ExcelQueryTable
    ''' <summary>
    ''' WithEvents wires UpdateCompleted to the handler below, and assigning a new instance in
    ''' ClearEnvironment moves that wiring to the new object.
    ''' </summary>
    Private WithEvents gUpdateDatabase As New UpdateDatabase

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        If Not CheckNetworkIsAvailable() Then Return

        ShowMessage("正在下载数据信息...")
        gNetInformation.DownloadInformationsFromNet()
        With ComboBox1
            ' Binding a table makes each item a DataRowView, which Button2 casts to read the
            ' Address column, while the box's text shows LastDate.
            .DataSource = gNetInformation.UpdateInformationsTable
            .DisplayMember = "LastDate"
        End With
        ShowMessage("")
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        Dim lstrAddress As String
        If String.IsNullOrEmpty(ComboBox1.Text) Then Return
        If Not CheckNetworkIsAvailable() Then Return
        ' Excel starts only when no query table exists yet.
        If gQueryTable Is Nothing Then
            ShowMessage("正在启动Excel...")
            gQueryTable = New ExcelQueryTable
        End If
        lstrAddress = DirectCast(ComboBox1.SelectedItem, DataRowView).Row("Address").ToString
        ShowMessage(String.Format("正在下载{0}数据...", ComboBox1.Text))
        DataGridView1.DataSource = gQueryTable.Query(lstrAddress)
        ' Reading the count back through a DataTable cast requires Query to return a DataTable,
        ' which Button4 and Button5 also cast.
        ShowMessage(String.Format("{0}共有数据{1}项", ComboBox1.Text, DirectCast(DataGridView1.DataSource, DataTable).Rows.Count))

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ClearEnvironment()
    End Sub

    ''' <summary>
    ''' The local link is checked first, then the ping; each failure writes its own message and
    ''' returns False, so callers only need to return.
    ''' </summary>
    Private Function CheckNetworkIsAvailable() As Boolean
        Dim lblAvailable As Boolean = False
        With My.Computer.Network
            lblAvailable = .IsAvailable
            If Not lblAvailable Then
                ShowMessage("本地连接无效")
                Return lblAvailable
            End If
            lblAvailable = .Ping(NetConst.GOV_DEFAULT)
            If Not lblAvailable Then
                ShowMessage(String.Format("本机没有连接Internet或发布网址{0}无效", NetConst.GOV_ADDRESS))
            End If
            Return lblAvailable
        End With
    End Function

    Private Sub ShowMessage(ByVal msg As String)
        ' An empty message shows the idle text, so ShowMessage("") resets the label after each
        ' operation.
        If msg = "" Then msg = "待命"
        Label1.Text = String.Format("消息:{0}", msg)
        ' Refresh repaints at once, because downloads and imports run on the UI thread and would
        ' otherwise delay the repaint.
        Label1.Refresh()
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ClearEnvironment()
    End Sub

    Private Sub ClearEnvironment()
        ' Excel and the database updater are released only if Excel was started. A second call
        ' does nothing. A fresh updater takes the released one's place, so later updates still work.
        If gQueryTable Is Nothing Then Return
        gQueryTable.Close()
        gQueryTable = Nothing
        gUpdateDatabase.Dispose()
        gUpdateDatabase = New UpdateDatabase
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        '更新到数据库
        Dim ltblDatatable As DataTable
        Dim lstrLastDate As String

        If DataGridView1.DataSource Is Nothing Then Return
        ltblDatatable = DirectCast(DataGridView1.DataSource, DataTable)
        ' The displayed date text is the date stamped on every imported row.
        lstrLastDate = ComboBox1.Text
        ShowMessage(String.Format("开始更新{0}数据到数据库...", lstrLastDate))
        ' Finally closes the connection even when Import throws; the exception still propagates
        ' and the closing ShowMessage is skipped.
        With gUpdateDatabase
            .OpenConnection()
            Try
                .Import(ltblDatatable, lstrLastDate)
            Finally
                .CloseConnection()
            End Try
        End With
        ShowMessage("")
    End Sub

    Private Sub gUpdateDatabase_UpdateCompleted(ByVal sender As Object, ByVal msg As String) Handles gUpdateDatabase.UpdateCompleted
        ShowMessage(msg)
        ' DoEvents lets the form process pending messages while Import is still running on the UI
        ' thread.
        Application.DoEvents()
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        ' Clearing the grid on every selection change stops Button4 from importing one entry's
        ' rows under another entry's date.
        DataGridView1.DataSource = Nothing
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        Dim lintCount As Integer

        ' PerformClick runs Button1's handler synchronously, so the list is reloaded before the
        ' loop reads its count.
        Button1.PerformClick()
        gUpdateDatabase.OpenConnection()
        Try
            ' Items are visited from last to first; with three items the indexes are 2, 1, 0.
            For lintCount = ComboBox1.Items.Count - 1 To 0 Step -1
                ' Setting SelectedIndex fires SelectedIndexChanged, which clears the grid, so Button2
                ' must reload it before DataSource is read below. When its network check fails, it
                ' loads nothing and the update stops, leaving its message on the label.
                ComboBox1.SelectedIndex = lintCount
                Me.Refresh()
                Button2.PerformClick()
                If DataGridView1.DataSource Is Nothing Then Exit For
                Me.Refresh()
                Dim ltblDatatable As DataTable
                Dim lstrLastDate As String
                ltblDatatable = DirectCast(DataGridView1.DataSource, DataTable)
                lstrLastDate = ComboBox1.Text
                ShowMessage(String.Format("开始更新{0}数据到数据库...", lstrLastDate))
                gUpdateDatabase.Import(ltblDatatable, lstrLastDate)
                ShowMessage("")
                Me.Refresh()
                System.Threading.Thread.Sleep(1000)
            Next
        Finally
            gUpdateDatabase.CloseConnection()
        End Try
    End Sub
End Class
