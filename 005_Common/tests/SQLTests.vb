''' <summary>
''' Database tests for the SQL text builders: each test builds an INSERT or UPDATE with an SQL4
''' function, asserts the exact text, then runs it through Row and checks what was stored. The
''' constructor, which xUnit runs before every test, creates the shared CText once and deletes PIDs
''' 5000 to 5099 so rows from earlier runs don't interfere. Compare covers the value helpers and
''' MakeLike.
''' </summary>
Public Class SQLTests
    ''' <summary>
    ''' The port comes from SQLSERVER_PORT, else 14330; Friend so that VariousTests reaches the same
    ''' database.
    ''' </summary>
    Friend Shared ReadOnly CS As String = "Data Source=127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330") & ";Initial Catalog=medfasop;User ID=sa;Password=sa"
    ''' <summary>
    ''' Shared, so the CText built from CS is made once although xUnit creates a new instance for
    ''' each test.
    ''' </summary>
    Private Shared ut As CText.CText

    ' The row's values, or the statement's effect when sql is given first.
    Private Shared Function Row(pid As Integer, Optional sql As String = "SELECT 1") As String
        Using cn As New SqlClient.SqlConnection(CS)
            cn.Open()
            ' Runs sql first; the default SELECT 1 changes nothing, so Row then only reads.
            Call New SqlClient.SqlCommand(sql, cn).ExecuteNonQuery()
            Dim q As New SqlClient.SqlCommand("SELECT Name, Born, Dead, Weight FROM T_Patient WHERE PID=@pid", cn)
            q.Parameters.AddWithValue("@pid", pid)
            Dim r = q.ExecuteReader()
            If Not r.Read() Then Return "none"
            ' Invariant culture makes dates read back as 02/09/1950 00:00:00 and decimals as 72.5;
            ' DBNull becomes NULL.
            Return String.Join("|", {r(0), r(1), r(2), r(3)}.Select(Function(o) If(IsDBNull(o), "NULL", Convert.ToString(o, CultureInfo.InvariantCulture))))
        End Using
    End Function

    Public Sub New()
        If ut Is Nothing Then ut = New CText.CText(CS)
        Row(0, "DELETE FROM T_Patient WHERE PID BETWEEN 5000 AND 5099")
    End Sub

    <Fact>
    Public Sub RowInsertAndUpdate()
        Dim t As New DataTable("T_Patient")
        t.Columns.Add("PID", GetType(Long))
        t.Columns.Add("Name")
        t.Columns.Add("Born", GetType(Date))
        t.Columns.Add("Dead", GetType(Boolean))
        t.Columns.Add("Weight", GetType(Decimal))
        t.Columns.Add("Street")
        t.Rows.Add(5000, "O'Neil", #2/9/1950#, True, 72.5D, DBNull.Value)
        ' With the key column named, PID is written as dbo.uf_NEWIDS() instead of 5000, and
        ' Street, which is DBNull here, is left out of the column list.
        Dim sql = SQL4TableRowInsert(t, 0, ut, "PID")
        Assert.StartsWith("INSERT INTO [dbo].[T_Patient] ([PID],[Name],[Born],[Dead],[Weight]) VALUES(dbo.uf_NEWIDS(),'O''Neil','", sql)
        ' GetNEWIDS takes a new id from the database and puts it into sql in place of
        ' dbo.uf_NEWIDS(); with empty sql it still returns a fresh id.
        Dim id = GetNEWIDS(sql, CS)
        Assert.Contains("VALUES(" & id & ",'O''Neil'", sql)
        Assert.NotEqual(id, GetNEWIDS("", CS))
        Assert.EndsWith("',1,72.5)", sql)
        Assert.Equal("O'Neil|02/09/1950 00:00:00|True|72.5", Row(5000, SQL4TableRowInsert(t, 0, ut)))
        t.AcceptChanges()
        Assert.Equal("", SQL4TableRowUpdate(t, 0, ut))
        t.Rows(0).ItemArray = {5000, "Meier", #2/9/1950#, False, DBNull.Value, ""}
        sql = SQL4TableRowUpdate(t, 0, ut)
        ' Only changed columns appear, so Born stays out; DBNull and the empty Street both become
        ' NULL, and the WHERE clause is the caller's to add.
        Assert.Equal("UPDATE [dbo].[T_Patient] SET [Name]='Meier',[Dead]=0,[Weight]=NULL,[Street]=NULL", sql)
        Assert.Equal("Meier|02/09/1950 00:00:00|False|NULL", Row(5000, sql & " WHERE PID=5000"))
    End Sub

    <Fact>
    Public Sub InsertUpdateAndLastUpdate()
        Dim cols = "", vals = "", sets = "", user = ""
        ' Each call appends one column and its value to cols and vals by the column's type: True
        ' becomes 1, empty becomes NULL, and text is quoted.
        For Each c In {("PID", "5001"), ("Name", "A'b"), ("Dead", "True"), ("Weight", ""), ("UpdateUser", "me"), ("UpdateTime", "2024-02-09 10:11:12")}
            SQL4TableInsert("T_Patient", ut, c.Item1, c.Item2, cols, vals)
        Next
        Dim sql = SQL4InsertFinish("T_Patient", cols, vals)
        Assert.Equal("INSERT INTO [dbo].[T_Patient] ([PID],[Name],[Dead],[Weight],[UpdateUser],[UpdateTime]) VALUES(5001,'A''b',1,NULL,'me','2024-02-09 10:11:12')", sql)
        Assert.Equal("A'b|NULL|True|NULL", Row(5001, sql))
        SQL4TableUpdate("T_Patient", ut, "Dead", "0", sets)
        SQL4TableUpdate("T_Patient", ut, "Name", "", sets)
        sql = SQL4UpdateFinish("T_Patient", sets, "[PID]=5001")
        Assert.Equal("UPDATE [dbo].[T_Patient] SET [Dead]=0,[Name]=NULL WHERE [PID]=5001", sql)
        Assert.Equal("NULL|NULL|False|NULL", Row(5001, sql))
        ' UpdateTime still equals the given time, so the check passes and user stays empty; one
        ' second off, it fails and user gets the stored UpdateUser.
        Assert.True(CheckLastUpdate(CS, "T_Patient", "[PID]=5001", #2/9/2024 10:11:12 AM#, user))
        Assert.Equal("", user)
        Assert.False(CheckLastUpdate(CS, "T_Patient", "[PID]=5001", #2/9/2024 10:11:13 AM#, user))
        Assert.Equal("me", user)
    End Sub

    <Fact>
    Public Sub Compare()
        Dim v As String = "-"
        Assert.True(DbEqual(DBNull.Value, DBNull.Value, v))
        Assert.Equal("", v)
        Assert.False(DbEqual(DBNull.Value, 1))
        Assert.False(DbEqual(1, DBNull.Value, v))
        Assert.Equal("1", v)
        Assert.True(DbEqual("a", "a"))
        Assert.False(DbEqual("a", "b"))
        Assert.True(EntryEqual(DBNull.Value, ""))
        Assert.True(EntryEqual("", DBNull.Value))
        Assert.False(EntryEqual("x", DBNull.Value))
        Assert.True(BoolEqual(False, False))
        Assert.False(BoolEqual(True, False))
        Assert.Equal("O''Ne''il", Quote39("O'Ne'il"))
        ' Words split on spaces, and runs of spaces collapse; the first word must start the
        ' column, and each later word must follow a space.
        Assert.Equal("[Name] IS NOT NULL AND [Name] LIKE 'ab%' AND [Name] LIKE '% O''c%'", MakeLike(CS, "Name", "ab  O'c", False))
        Assert.Equal("[Name] IS NOT NULL AND [Name] LIKE 'ABC%' AND [Name] LIKE '% D%'", MakeLike(CS, "Name", "ab-c - d", True))
    End Sub
End Class
