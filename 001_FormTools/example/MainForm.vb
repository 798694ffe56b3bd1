''' <summary>
''' One form: fields in a panel, a grid of the saved records and a Save button, run through FormTools
''' and DBDLL against the database named by the setting DBDLL_CONNECTIONSTRING.
''' </summary>
Public Class MainForm
    Inherits Form

    Private ReadOnly connection As String = Environment.GetEnvironmentVariable("DBDLL_CONNECTIONSTRING")
    Private ReadOnly tools As New FormTools.FormTools
    Private ReadOnly pnlFields As New Panel With {.Name = "pnlFields", .Dock = DockStyle.Top, .Height = 100}
    Private ReadOnly grdMembers As New DataGridView With {.Dock = DockStyle.Fill}
    Private ReadOnly btnSave As New Button With {.Text = "Save", .Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "FormTools example"
        Size = New Size(560, 400)
        pnlFields.Controls.AddRange({
            New Label With {.Text = "Name", .Location = New Point(10, 12), .AutoSize = True},
            New TextBox With {.Name = "txt_Name", .Location = New Point(60, 10), .Width = 150},
            New Label With {.Text = "City", .Location = New Point(230, 12), .AutoSize = True},
            New TextBox With {.Name = "txt_City", .Location = New Point(280, 10), .Width = 150},
            New Label With {.Text = "Level", .Location = New Point(10, 52), .AutoSize = True},
            New ComboBox With {.Name = "cmb_Level", .Location = New Point(60, 50), .Width = 150, .DropDownStyle = ComboBoxStyle.DropDownList},
            New CheckBox With {.Name = "chk_Active", .Text = "Active", .Location = New Point(280, 50)}})
        Controls.AddRange({grdMembers, pnlFields, btnSave})
        AddHandler btnSave.Click, AddressOf Save
    End Sub

    ''' <summary>
    ''' Creates the table afresh, then fills the combo and the grid from SQL.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Dim db As New DBDLL.DatabaseTools With {.connectionstring = connection}
        db.execuresql("DROP TABLE IF EXISTS example_members")
        db.execuresql("CREATE TABLE example_members (id INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(50), City NVARCHAR(50), Level INT, Active BIT)")
        tools.Docombo(pnlFields.Controls("cmb_Level"), "SELECT 1 AS id, 'Junior' AS label UNION ALL SELECT 2, 'Senior'", connection, "label", "id")
        ShowMembers()
    End Sub

    Private Sub ShowMembers()
        tools.grid(grdMembers, "SELECT id, Name, City, Level, Active FROM example_members ORDER BY id", connection, True)
    End Sub

    ''' <summary>
    ''' Collects the fields as "@name", value pairs, inserts them as one record, clears the fields and
    ''' shows the grid again.
    ''' </summary>
    Private Sub Save(ByVal sender As Object, ByVal e As EventArgs)
        tools.clearformarraylist()
        tools.getalltextboxvalues(Me, "pnlFields")
        tools.getallchekboxvalues(Me, "pnlFields")
        tools.getallcomboboxvalues(Me, "pnlFields")
        Dim db As New DBDLL.DatabaseTools With {.connectionstring = connection, .injectarraylist = tools.DataArray, .injectarraylistcounter = tools.DataArrayCounter}
        db.add_edit_record("INSERT INTO example_members (Name, City, Level, Active) VALUES (@Name, @City, @Level, @Active)")
        tools.cleattextboxes(Me, "pnlFields")
        tools.clearcheckboxes(Me, "pnlFields")
        ShowMembers()
    End Sub

End Class
