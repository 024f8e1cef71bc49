' The program's jobs, through Form1 as the program shows it, against the SQL Server stand-in.
Public Class FormTests
    Implements IDisposable

    Private ReadOnly Server As New SqlServer.Server("fruitbox", "fruitbox1402", "fruitbox1401", "shop")

    Public Sub New()
        Server.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
        ' Drops the pooled connections to this server, so a later test, whose server listens on a
        ' new port, isn't handed one of them.
        SqlConnection.ClearAllPools()
    End Sub

    Private Shared Function Shown() As dropdb.Form1
        Dim form As New dropdb.Form1
        form.Show()
        Return form
    End Function

    ' Clicks Drop, answering the message boxes that open in turn; returns how many opened.
    Private Shared Function ClickDrop(form As dropdb.Form1, ParamArray answers As DialogResult()) As Integer
        ' PerformClick blocks until the handler returns, but each message box's modal loop still
        ' fires Tick on this thread. Each tick answers the first modal form not yet answered, and
        ' boxes beyond the given answers get Abort, so the click can't hang.
        Dim answered As New List(Of Form), timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal AndAlso Not answered.Contains(f))
                If box Is Nothing Then Return
                box.DialogResult = If(answered.Count < answers.Length, answers(answered.Count), DialogResult.Abort)
                answered.Add(box)
            End Sub
        timer.Start()
        CType(form.Controls("Button1"), Button).PerformClick()
        timer.Stop()
        Return answered.Count
    End Function

    <Fact>
    Public Sub ListsOnlyTheFruitboxDatabasesInOrder()
        Dim form = Shown()
        Assert.Equal({"fruitbox1401", "fruitbox1402"}, CType(form.Controls("txt_database"), ComboBox).Items.Cast(Of String))
        form.Close()
    End Sub

    <Fact>
    Public Sub DropCutsTheSessionsOnTheChosenDatabaseDropsItAndCloses()
        ' A separate session on fruitbox1401 that the drop has to cut. The failed query at the end
        ' shows its socket was closed.
        Dim other As New SqlConnection("Data Source=.\fruitbox;Initial Catalog=fruitbox1401;User ID=sa;Password=x;Pooling=False")
        other.Open()
        Dim form = Shown()
        CType(form.Controls("txt_database"), ComboBox).SelectedItem = "fruitbox1401"
        ' Two boxes open: the confirmation, answered Yes, and then a second one, answered OK.
        Assert.Equal(2, ClickDrop(form, DialogResult.Yes, DialogResult.OK))
        Assert.Equal({"fruitbox1402", "master", "shop"}, Server.Databases)
        Assert.True(form.IsDisposed)
        Assert.ThrowsAny(Of Exception)(Function() New SqlCommand("select * from sys.databases where name like '%' order by name", other).ExecuteScalar())
    End Sub

    <Fact>
    Public Sub DropDoesNothingWhenDeclinedOrWithNothingChosen()
        Dim form = Shown()
        ' With nothing chosen, clicking opens no box at all.
        Assert.Equal(0, ClickDrop(form, DialogResult.No))
        CType(form.Controls("txt_database"), ComboBox).SelectedItem = "fruitbox1401"
        Assert.Equal(1, ClickDrop(form, DialogResult.No))
        Assert.Equal({"fruitbox1401", "fruitbox1402", "master", "shop"}, Server.Databases)
        Assert.False(form.IsDisposed)
        form.Close()
    End Sub

    <Fact>
    Public Sub ServerTxtNamesTheInstance()
        Dim form As New dropdb.Form1, failure As Exception = Nothing
        Dim path = form.Startup_Path() & "/server.txt"
        Dim record As Threading.ThreadExceptionEventHandler = Sub(sender, e) failure = e.Exception
        ' The stub serves no instance named elsewhere, so its browser never answers and connecting
        ' fails. The test expects that SqlException to surface through Application.ThreadException
        ' during Show.
        File.WriteAllLines(path, {".", "elsewhere"})
        AddHandler Application.ThreadException, record
        Try
            form.Show()
        Finally
            RemoveHandler Application.ThreadException, record
            ' The file is removed even on failure, so later forms started from the same folder
            ' don't read it.
            File.Delete(path)
        End Try
        Assert.IsType(Of SqlException)(failure)
        form.Dispose()
    End Sub
End Class
