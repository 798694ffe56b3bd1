''' <summary>
''' Adds two records through DatabaseTools, reads them back, then runs a stored procedure through
''' StoredProcedures. The connection string comes from the setting DBDLL_CONNECTIONSTRING.
''' </summary>
Module Program

    Sub Main()
        Dim db As New DBDLL.DatabaseTools
        db.connectionstring = Environment.GetEnvironmentVariable("DBDLL_CONNECTIONSTRING")
        db.execuresql("DROP TABLE IF EXISTS example_people")
        db.execuresql("CREATE TABLE example_people (id INT IDENTITY(1,1) PRIMARY KEY, name NVARCHAR(50), age INT)")

        db.AddarrayValue("@name", "Ada")
        db.AddarrayValue("@age", 36)
        Console.WriteLine("Ada has id " & db.r_add_edit_record("INSERT INTO example_people (name, age) VALUES (@name, @age)"))
        db.AddarrayValue("@name", "Brian")
        db.AddarrayValue("@age", 41)
        Console.WriteLine("Brian has id " & db.r_add_edit_record("INSERT INTO example_people (name, age) VALUES (@name, @age)"))

        For Each row As DataRow In db.dt("SELECT id, name, age FROM example_people ORDER BY id").Rows
            Console.WriteLine("Row: " & row("id") & ", " & row("name") & ", " & row("age"))
        Next
        Console.WriteLine("RecordCount: " & db.RecordCount("SELECT id FROM example_people"))

        ' The procedure adds a year to a person's age, gives the new age back in @age and returns the
        ' number of people.
        db.execuresql("DROP PROCEDURE IF EXISTS example_birthday")
        db.execuresql("CREATE PROCEDURE example_birthday @name NVARCHAR(50), @age INT OUTPUT AS " &
                      "UPDATE example_people SET age = age + 1 WHERE name = @name; " &
                      "SELECT @age = age FROM example_people WHERE name = @name; " &
                      "RETURN (SELECT COUNT(*) FROM example_people)")
        Dim sp As New DBDLL.StoredProcedures
        sp.connectionstring = db.connectionstring
        sp.StoreProcedureName = "example_birthday"
        sp.addparam("@name", SqlDbType.NVarChar, 50, "Ada")
        sp.outparam("@age", SqlDbType.Int, 0)
        sp.returnparam("@count", SqlDbType.Int, 0)
        Dim results As ArrayList = sp.execurestoreprocedure()
        Console.WriteLine("Procedure returned " & results(0) & "; Ada's age is now " & results(1))
    End Sub

End Module
