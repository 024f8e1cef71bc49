' Lists the SQL Server databases whose names begin with fruitbox and lets the user drop the
' selected one. On load, the form builds a connection from server.txt beside the executable and
' the stored credentials, opens it, and fills the list through FillData. The delete button reuses
' that same open Connection, so it depends on the load having run first.
Imports System.Data.SqlClient
Public Class Form1
    Public Property Connection As SqlClient.SqlConnection
    Public Function Startup_Path() As String
        Return Application.StartupPath
    End Function

    ''' <summary>
    ''' Runs Command as a query on the shared Connection and returns every row; Fill leaves an
    ''' already open connection open.
    ''' </summary>
    Public Function FillData(ByVal Command As String) As DataTable
        Dim Da As New SqlDataAdapter
        Dim DT As New DataTable

        Da.SelectCommand = New SqlClient.SqlCommand
        Da.SelectCommand.Connection = Connection
        Da.SelectCommand.CommandText = Command
        Da.Fill(DT)
        Return DT
    End Function

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim serverName As String = String.Empty
        Dim instanceName = String.Empty
        ' Without server.txt the target is the local server "." with instance fruitbox. Otherwise
        ' the first line sets the server and the second the instance, so lines "srv" and "sql1"
        ' give srv\sql1. An empty file leaves the server name empty.
        If Not System.IO.File.Exists(Startup_Path & "\server.txt") Then
            serverName = "."
            instanceName = "fruitbox"
        Else
            Dim SourceLines() As String = System.IO.File.ReadAllLines(Startup_Path & "\server.txt")
            If SourceLines.Length > 0 Then serverName = SourceLines(0)
            If SourceLines.Length > 1 Then instanceName = SourceLines(1) Else instanceName = "fruitbox"

        End If
        ' Connects to master so that the listing and the later drop run outside any fruitbox
        ' database.
        Me.Connection = New SqlClient.SqlConnection("Data Source=" & serverName & "\" & instanceName & ";Initial Catalog=master;Persist Security Info=True;User ID=" & My.Settings.UserID & ";Password=" & My.Settings.Password)
        Connection.Open()

        Dim DT As DataTable = FillData("select * from sys.databases where name like 'fruitbox%' order by name")

        For Each DR As DataRow In DT.Rows
            txt_database.Items.Add(DR("name"))
        Next

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If txt_database.SelectedItem IsNot Nothing Then
            If MsgBox(" میباشید؟ " & txt_database.SelectedItem & " آیا مایل به حذف بانک اطلاعاتی ", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim cmd As New SqlCommand

                cmd.Connection = Me.Connection
                cmd.Parameters.AddWithValue("@dbname", txt_database.SelectedItem.ToString)
                ' A cursor kills every session connected to the chosen database, since open
                ' sessions would block the drop. The batch then switches to master and drops the
                ' database, with quotename bracketing the name inside the dynamic DROP.
                cmd.CommandText = "declare @cmd varchar(20);declare @spid varchar(4);declare cur cursor for select cast(spid as varchar(4)) from master.dbo.sysprocesses  where dbid=db_id(@dbname) open cur  fetch next from cur into @spid while @@fetch_status=0 begin  set @cmd='kill ' + @spid exec (@cmd)  fetch next from cur into @spid  end close cur deallocate cur  use master;declare @drop nvarchar(300);set @drop=N'drop database ' + quotename(@dbname);exec (@drop)"
                cmd.ExecuteNonQuery()
                ' The shared connection is not reopened anywhere, so the form closes right after
                ' the drop.
                Connection.Close()
                MsgBox("سال مالی حذف گردید")
                Me.Close()
            End If

        End If
    End Sub
End Class
