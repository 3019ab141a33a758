' The program's jobs, pressed through Form1 as the program creates it, each in a fresh working folder,
' against the SQL Server stand-in of stubs/ started here.
Public Class FormTests
    Shared Sub New()
        Call New Threading.Thread(Sub() SqlServer.Main({"14330", "sa", "welsatix"})) With {.IsBackground = True}.Start()
        Threading.Thread.Sleep(1000)
    End Sub

    ' Form1 shown in a fresh working folder whose Config.xml is the shipped one, with port 14330 and this password.
    Private Shared Function Start(Optional password As String = "welsatix") As Form1
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Dim config = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config.xml"))
        ' The replacements only take effect if the shipped Config.xml holds ",1433<" and
        ' ">welsatix<" literally; otherwise the copy keeps the shipped port and password.
        File.WriteAllText(Path.Combine(folder, "Config.xml"), config.Replace(",1433<", ",14330<").Replace(">welsatix<", ">" & password & "<"))
        Directory.SetCurrentDirectory(folder)
        SqlClient.SqlConnection.ClearAllPools()
        Dim f As New Form1
        f.Show()
        Return f
    End Function

    ' Types the SQL, presses the button and returns the texts of the message boxes that this shows, a line apart, closing them, or "".
    Private Shared Function Press(f As Form, button As String, Optional sql As String = "") As String
        f.Controls("RichTextBox1").Text = sql
        Dim shown = ""
        ' PerformClick blocks until the click handler returns, and a message box keeps it waiting.
        ' The ticks still run on the UI thread during that wait, and each tick reads one box's
        ' private msgbox_text and closes it.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms
                                       If box.GetType().Name = "MessageBoxForm" Then
                                           shown &= If(shown = "", "", vbLf) & box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)
                                           box.Close()
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
        CType(f.Controls(button), Button).PerformClick()
        timer.Dispose()
        Return shown
    End Function

    ''' <summary>
    ''' This cast holds only while Form1 binds a DataTable to the grid.
    ''' </summary>
    Private Shared Function Grid(f As Form) As DataTable
        Return CType(f.Controls("DataGridView1"), DataGridView).DataSource
    End Function

    <Fact>
    Public Sub StartEncryptsThePasswordAndTheNextStartReadsIt()
        Dim f = Start()
        Dim ds As New DataSet
        ds.ReadXml("Config.xml")
        Dim stored = ds.Tables(0).Rows(0)("Password")
        Assert.NotEqual("welsatix", stored)
        ' The stored value must be ciphertext that Decrypt, given this passphrase and salt, turns
        ' back into the plain password.
        Assert.Equal("welsatix", f.Decrypt(stored, "YOUR_PASSPHRASE", "YOUR_SALT"))
        Dim second As New Form1
        second.Show()
        Assert.Contains(";pwd=welsatix;", second.sql_conn.ConnectionString)
    End Sub

    <Fact>
    Public Sub SqliteShowsTheRowsOrTheError()
        Dim f = Start()
        Press(f, "Button1", "create table t(id integer primary key, name text)")
        Press(f, "Button1", "insert into t(name) values('a'), ('b')")
        ' The text comes from SQLite's exception message.
        Assert.Contains("syntax error", Press(f, "Button1", "selec * from t"))
        Assert.Equal("", Press(f, "Button1", "select * from t"))
        Assert.Equal(2, Grid(f).Rows.Count)
        Assert.Equal({2L, "b"}, Grid(f).Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub SqlServerShowsTheRowsOrTheError()
        Dim f = Start()
        Press(f, "Button2", "create table t(id int, name nvarchar(20), d datetime, image image)")
        Press(f, "Button2", "insert into t values(1, 'a', '2021-03-04 05:06:07', x'0102')")
        Assert.Contains("syntax error", Press(f, "Button2", "selec * from t"))
        Assert.Equal("", Press(f, "Button2", "select * from t"))
        ' Int columns come back as Int64 because Rows sends every integer as an 8-byte value. The
        ' blob written as x'0102' comes back as bytes 1 and 2.
        Assert.Equal({1L, "a", New Date(2021, 3, 4, 5, 6, 7), New Byte() {1, 2}}, Grid(f).Rows(0).ItemArray)
        ' Login sends error 18456 when the password from Config.xml does not match.
        Assert.Contains("Login failed for user 'sa'.", Press(Start("wrong"), "Button2", "select 1"))
    End Sub

    <Fact>
    Public Sub TransferCopiesTheRowsOfTheTablesThatSqlServerHasAndTellsWhatItCouldNot()
        Dim f = Start()
        Press(f, "Button1", "create table items(id integer primary key, name text, d integer, image blob)")
        Press(f, "Button1", "insert into items values(1, 'a', 1609459200, x'0102'), (2, '', 1614859567, x'03')")
        Press(f, "Button1", "create table notes(id integer)")
        ' This inserts 1 through 32768 and then 1 again, 32769 rows. The second 1 hits the SQL
        ' Server table's primary key.
        Press(f, "Button1", "insert into notes with recursive n(x) as (select 1 union all select x + 1 from n where x < 32768) select x from n union all select 1")
        Press(f, "Button1", "create table gone(id integer)")
        Press(f, "Button2", "create table items(id int identity(1,1), name nvarchar(20), d datetime, image image)")
        Press(f, "Button2", "create table notes(id int primary key)")
        Assert.Matches("^notes: [^\n]*\nUNIQUE constraint failed: notes.id\n[\s\S]*no such table: gone\n[\s\S]*\nDone$", Press(f, "btTransfer"))
        Press(f, "Button2", "select * from items order by id")
        Assert.Equal({1L, "a", New Date(2021, 1, 1), New Byte() {1, 2}}, Grid(f).Rows(0).ItemArray)
        ' The empty name comes back as null. 1614859567 − 1609459200 = 5400367 seconds = 62 days
        ' 12:06:07, which lands on 4 March at 12:06:07.
        Assert.Equal({2L, DBNull.Value, New Date(2021, 3, 4, 12, 6, 7), New Byte() {3}}, Grid(f).Rows(1).ItemArray)
        Press(f, "Button2", "select count(*) from notes")
        ' Only the duplicate row is refused, and the other 32768 rows still arrive.
        Assert.Equal(32768L, Grid(f).Rows(0)(0))
    End Sub
End Class
