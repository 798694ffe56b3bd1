''' <summary>
''' Runs against the SQL Server stand-in named by the setting DBDLL_CONNECTIONSTRING. The tests share
''' one class because StoredProcedures keeps its state in GlobalItems.
''' </summary>
Public Class DBDLLTests

    Private ReadOnly connection As String = Environment.GetEnvironmentVariable("DBDLL_CONNECTIONSTRING")

    ''' <summary>
    ''' Makes the table afresh, with an identity key, a name and an age.
    ''' </summary>
    Private Function NewTable(ByVal table As String) As DBDLL.DatabaseTools
        Dim db As New DBDLL.DatabaseTools
        db.connectionstring = connection
        ' Dropping the table first gives each test an empty table whose identity restarts at 1,
        ' which the id asserts rely on.
        db.execuresql("DROP TABLE IF EXISTS " & table)
        db.execuresql("CREATE TABLE " & table & " (id INT IDENTITY(1,1) PRIMARY KEY, name NVARCHAR(50), age INT)")
        Return db
    End Function

    <Fact>
    Public Sub InjectedPairsAreSentAsParametersThenEmptied()
        Dim db = NewTable("dbdll_injected")
        db.AddarrayValue("@name", "Ada")
        db.AddarrayValue("@age", 36)
        ' add_edit_record goes through buildcommand, which empties the pairs after adding them as
        ' parameters, so both checks below see nothing left.
        db.add_edit_record("INSERT INTO dbdll_injected (name, age) VALUES (@name, @age)")
        Assert.Equal(0, db.injectarraylistcounter)
        Assert.Empty(db.injectarraylist)

        ' A list handed in directly needs its counter set by hand to 2. buildcommand loops on the
        ' counter, not on the list length.
        db.injectarraylist = New ArrayList From {"@name", "Brian", "@age", 41}
        db.injectarraylistcounter = 2
        db.execuresql("INSERT INTO dbdll_injected (name, age) VALUES (@name, @age)")
        Dim rows = db.dt("SELECT name, age FROM dbdll_injected ORDER BY id").Rows
        Assert.Equal("Ada 36 Brian 41", rows(0)(0) & " " & rows(0)(1) & " " & rows(1)(0) & " " & rows(1)(1))
        ' ManualClearArray swaps in a new ArrayList, so the list built here keeps its four items,
        ' and only the property is emptied.
        Assert.Equal(0, db.injectarraylistcounter)
    End Sub

    <Fact>
    Public Sub ANothingValueIsSentAsNull()
        Dim db = NewTable("dbdll_null")
        db.AddarrayValue("@name", Nothing)
        db.AddarrayValue("@age", 3)
        ' buildcommand sends the Nothing in @name as DBNull, so the row is stored with name NULL.
        db.add_edit_record("INSERT INTO dbdll_null (name, age) VALUES (@name, @age)")
        Assert.Equal(1, db.RecordCount("SELECT id FROM dbdll_null WHERE name IS NULL AND age = 3"))
    End Sub

    <Fact>
    Public Sub ManualClearArrayEmptiesThePairsWithoutRunning()
        Dim db = NewTable("dbdll_cleared")
        db.AddarrayValue("@name", "Ada")
        db.ManualClearArray()
        Assert.Equal(0, db.injectarraylistcounter)
        Assert.Empty(db.injectarraylist)
        ' With the pairs gone, @name is never supplied, so the insert fails and no row is added.
        Assert.Throws(Of SqlException)(Sub() db.execuresql("INSERT INTO dbdll_cleared (name) VALUES (@name)"))
        Assert.Equal(0, db.RecordCount("SELECT id FROM dbdll_cleared"))
    End Sub

    <Fact>
    Public Sub RAddEditRecordGivesTheNewIdOrTheRowsAffected()
        Dim db = NewTable("dbdll_ids")
        ' returnidoninsert defaults to True, so "; SELECT SCOPE_IDENTITY()" is appended, and the
        ' new ids 1 and then 2 come back.
        Dim first = db.r_add_edit_record("INSERT INTO dbdll_ids (name, age) VALUES ('Ada', 36)")
        Dim second = db.r_add_edit_record("INSERT INTO dbdll_ids (name, age) VALUES ('Brian', 41)")
        Assert.Equal(1, first)
        Assert.Equal(2, second)
        ' With False, ExecuteNonQuery's count of rows the UPDATE touched comes back: both rows, 2.
        Assert.Equal(2, db.r_add_edit_record("UPDATE dbdll_ids SET age = age + 1", False))
    End Sub

    <Fact>
    Public Sub DtGivesTheRowsOfTheQuery()
        Dim db = NewTable("dbdll_rows")
        db.execuresql("INSERT INTO dbdll_rows (name, age) VALUES ('Ada', 36)")
        Dim table = db.dt("SELECT id, name, age FROM dbdll_rows")
        Assert.Equal({"id", "name", "age"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({1, "Ada", 36}, table.Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub RecordCountCountsTheRowsTheQueryReturns()
        Dim db = NewTable("dbdll_count")
        db.execuresql("INSERT INTO dbdll_count (name, age) VALUES ('Ada', 36); INSERT INTO dbdll_count (name, age) VALUES ('Brian', 41)")
        Assert.Equal(2, db.RecordCount("SELECT id FROM dbdll_count"))
        Assert.Equal(1, db.RecordCount("SELECT id FROM dbdll_count WHERE age > 40"))
    End Sub

    <Fact>
    Public Sub AddblankrowInsertsThePromptRowAtItsPosition()
        Dim db = NewTable("dbdll_list")
        db.execuresql("INSERT INTO dbdll_list (name, age) VALUES ('Ada', 36)")
        ' The prompt row gets 0 in column 0 and the message in column 1 at position 0, which
        ' pushes Ada's row to index 1.
        Dim table = db.addblankrow(db.dt("SELECT id, name FROM dbdll_list"), "Please select", 0, 0)
        Assert.Equal({0, "Please select"}, table.Rows(0).ItemArray)
        Assert.Equal({1, "Ada"}, table.Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub ASqlErrorIsRaisedToTheCaller()
        Dim db As New DBDLL.DatabaseTools
        db.connectionstring = connection
        ' dt has no Try, so the SqlException reaches the caller unchanged.
        Assert.Contains("no such table: dbdll_missing", Assert.Throws(Of SqlException)(Function() db.dt("SELECT * FROM dbdll_missing")).Message)
    End Sub

    <Fact>
    Public Sub AStoredProcedureGivesItsReturnThenOutputValues()
        Dim db = NewTable("dbdll_people")
        db.execuresql("INSERT INTO dbdll_people (name, age) VALUES ('Ada', 36)")
        db.execuresql("DROP PROCEDURE IF EXISTS dbdll_birthday")
        db.execuresql("CREATE PROCEDURE dbdll_birthday @name NVARCHAR(50), @age INT OUTPUT, @next NVARCHAR(50) OUTPUT AS " &
                      "UPDATE dbdll_people SET age = age + 1 WHERE name = @name; SELECT @age = age FROM dbdll_people WHERE name = @name; " &
                      "SET @next = @name || '!'; RETURN (SELECT COUNT(*) FROM dbdll_people)")
        Dim sp As New DBDLL.StoredProcedures
        sp.connectionstring = connection
        sp.StoreProcedureName = "dbdll_birthday"
        sp.addparam("@name", SqlDbType.NVarChar, 50, "Ada")
        sp.outparam("@age", SqlDbType.Int, 0)
        sp.outparam("@next", SqlDbType.NVarChar, 50)
        sp.returnparam("@count", SqlDbType.Int, 0)
        ' The result lists the RETURN value first and then the output values in the order outparam
        ' added them: 1 person, Ada's new age 37, then "Ada!".
        Assert.Equal({1, 37, "Ada!"}, sp.execurestoreprocedure().ToArray())
    End Sub

    <Fact>
    Public Sub AMissingStoredProcedureIsRaisedToTheCaller()
        Dim sp As New DBDLL.StoredProcedures
        sp.connectionstring = connection
        sp.StoreProcedureName = "dbdll_missing"
        ' A missing procedure is expected to raise a SqlException rather than give an empty
        ' result.
        Assert.Contains("Could not find stored procedure 'dbdll_missing'.", Assert.Throws(Of SqlException)(Function() sp.execurestoreprocedure()).Message)
    End Sub

    <Fact>
    Public Sub AConnectionThatCannotOpenGivesOnlyFalse()
        Dim sp As New DBDLL.StoredProcedures
        ' Nothing is expected to listen on port 1, and Connect Timeout=5 caps the wait.
        ' GlobalItems.opensqlconnection catches the failure and sets bo_ok to False, and the
        ' result is expected to hold only that False.
        sp.connectionstring = "Data Source=localhost,1;User ID=sa;Password=sa;Connect Timeout=5"
        sp.StoreProcedureName = "dbdll_birthday"
        Assert.Equal({False}, sp.execurestoreprocedure().ToArray())
    End Sub

End Class
