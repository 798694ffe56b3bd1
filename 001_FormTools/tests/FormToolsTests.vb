''' <summary>
''' Each test builds a form in code, calls FormTools as a caller does and reads the controls back. SQL
''' goes to the SQL Server stand-in named by the setting DBDLL_CONNECTIONSTRING.
''' </summary>
Public Class FormToolsTests

    Private ReadOnly connection As String = Environment.GetEnvironmentVariable("DBDLL_CONNECTIONSTRING")
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so every Fact starts with a fresh FormTools
    ''' whose FormArray and DataArray are empty.
    ''' </summary>
    Private ReadOnly tools As New FormTools.FormTools
    ''' <summary>
    ''' These suffixes set where MakeForm places each control and the column names Row uses. Read
    ''' also joins values in this order, so every expected string lists Name, City, Zip and Town.
    ''' </summary>
    Private Shared ReadOnly places As String() = {"Name", "City", "Zip", "Town"}

    ''' <summary>
    ''' A form with four controls of one type, named prefix and place: Name on the form, City in panel
    ''' pnlOne, Zip in panel pnlTwo and Town in the group box grpThree, which is not a Panel.
    ''' </summary>
    Private Shared Function MakeForm(Of T As {Control, New})(ByVal prefix As String) As Form
        Dim frm As New Form
        ' holders(0) is the form itself, so the Name control sits directly on the form while the
        ' other three sit in containers.
        Dim holders As Control() = {frm, New Panel With {.Name = "pnlOne"}, New Panel With {.Name = "pnlTwo"}, New GroupBox With {.Name = "grpThree"}}
        For i = 0 To 3
            ' The New constraint lets T be created here. The name is prefix plus place, so "txt_"
            ' and "City" give txt_City inside pnlOne.
            holders(i).Controls.Add(New T With {.Name = prefix & places(i)})
            ' The form is holders(0) and must not be added to its own Controls, so only the
            ' containers are added.
            If i > 0 Then frm.Controls.Add(holders(i))
        Next
        Return frm
    End Function

    ''' <summary>
    ''' change takes Object so that lambdas such as Sub(c) c.Checked = True can set members through
    ''' late binding without a cast.
    ''' </summary>
    Private Shared Sub SetAll(ByVal frm As Form, ByVal prefix As String, ByVal change As Action(Of Object))
        For Each p In places
            ' Find with searchAllChildren set to True also reaches controls inside the panels and
            ' the group box. (0) takes the single match, since MakeForm gives each name once.
            change(frm.Controls.Find(prefix & p, True)(0))
        Next
    End Sub

    ''' <summary>
    ''' What value gives for the four controls, as "Name|City|Zip|Town".
    ''' </summary>
    Private Shared Function Read(ByVal frm As Form, ByVal prefix As String, ByVal value As Func(Of Object, Object)) As String
        ' String.Join turns a Nothing value into an empty slot, so "n|c||" means Zip and Town were
        ' left empty.
        Return String.Join("|", places.Select(Function(p) value(frm.Controls.Find(prefix & p, True)(0))))
    End Function

    ''' <summary>
    ''' A table with the columns Name, City, Zip and Town and one row of values.
    ''' </summary>
    Private Shared Function Row(ParamArray values As Object()) As DataTable
        Dim table As New DataTable
        For Each p In places
            ' Columns.Add(name) makes String columns, so a Boolean passed to Row is stored as the
            ' text "True" or "False".
            table.Columns.Add(p)
        Next
        table.Rows.Add(values)
        Return table
    End Function

    <Fact>
    Public Sub DisableDatePickerReachesTheFormOrAPanel()
        Dim frm = MakeForm(Of DateTimePicker)("dtp_")
        ' Without a panel name, only controls placed directly on the form are expected to change,
        ' so dtp_Name becomes False.
        tools.DisableDatePicker(frm, False)
        ' This overload takes the panel name before the flag. Only pnlTwo's dtp_Zip changes, and
        ' dtp_Town stays enabled because it sits in a GroupBox, giving False|True|False|True.
        tools.DisableDatePicker(frm, "pnlTwo", False)
        Assert.Equal("False|True|False|True", Read(frm, "dtp_", Function(c) c.Enabled))
    End Sub

    <Fact>
    Public Sub ClearDatePickerSetsTheDate()
        Dim frm = MakeForm(Of DateTimePicker)("dtp_")
        tools.ClearDatePicker(frm, #1/2/2020#)
        ' "ALL" is expected to reach every Panel but neither the form's own controls nor the
        ' GroupBox. Name keeps 2020, and Town keeps the picker's default value of today.
        tools.ClearDatePicker(frm, #3/4/2021#, "ALL")
        Assert.Equal("2020|2021|2021|" & Today.Year, Read(frm, "dtp_", Function(c) c.Value.Year))
    End Sub

    <Fact>
    Public Sub ChangeformtitleAppendsTheValue()
        Dim frm As New Form
        tools.changeformtitle(frm, "Customers", "42")
        Assert.Equal("Customers -{ 42 }", frm.Text)
        ' With Nothing as the value, the title is expected to be the bare text, and the earlier "
        ' -{ 42 }" must not linger.
        tools.changeformtitle(frm, "Customers", Nothing)
        Assert.Equal("Customers", frm.Text)
    End Sub

    <Fact>
    Public Sub PropergateMaskBoxFillsFromRowZero()
        Dim frm = MakeForm(Of MaskedTextBox)("msk_")
        ' A control's name, less its four-character prefix, names the column read from row 0, so
        ' msk_Name gets "n".
        tools.PropergateMaskBox(frm, Row("n", "c", "z", "t"))
        ' Only pnlOne's msk_City gets "c". msk_Zip and msk_Town keep their empty text.
        tools.PropergateMaskBox(frm, Row("n", "c", "z", "t"), "pnlOne")
        Assert.Equal("n|c||", Read(frm, "msk_", Function(c) c.Text))
    End Sub

    <Fact>
    Public Sub PropergateLablesFillsFromRowZero()
        Dim frm = MakeForm(Of Label)("lbl")
        tools.PropergateLables(frm, Row("n", "c", "z", "t"))
        ' Labels drop only the three-character "lbl". "ALL" covers pnlOne and pnlTwo, giving c and
        ' z, while lblTown in the GroupBox stays empty.
        tools.PropergateLables(frm, Row("n", "c", "z", "t"), "ALL")
        Assert.Equal("n|c|z|", Read(frm, "lbl", Function(c) c.Text))
    End Sub

    <Fact>
    Public Sub SetMaskTextBoxGivesTheMask()
        Dim frm = MakeForm(Of MaskedTextBox)("msk_")
        tools.SetMaskTextBox(frm, "000")
        tools.SetMaskTextBox(frm, "00-00", "pnlTwo")
        ' Mask defaults to empty text, so the untouched City and Town show as empty slots.
        Assert.Equal("000||00-00|", Read(frm, "msk_", Function(c) c.Mask))
    End Sub

    <Fact>
    Public Sub DisableMaskTextBoxReachesTheFormOrAPanel()
        Dim frm = MakeForm(Of MaskedTextBox)("msk_")
        tools.DisableMaskTextBox(frm, False)
        ' Here the flag comes before the panel name, the reverse of DisableDatePicker.
        tools.DisableMaskTextBox(frm, False, "pnlOne")
        Assert.Equal("False|False|True|True", Read(frm, "msk_", Function(c) c.Enabled))
    End Sub

    <Fact>
    Public Sub PropergatecheckboxesFillsFromATableOrSql()
        Dim frm = MakeForm(Of CheckBox)("chk_")
        ' The integer 1 from SQL is expected to check chk_Name.
        tools.Propergatecheckboxes(frm, "SELECT 1 AS Name", connection)
        tools.Propergatecheckboxes(frm, "SELECT 1 AS City", connection, "pnlOne")
        ' Row stores the Booleans as text, and the "True" in Zip is still expected to check
        ' chk_Zip.
        tools.Propergatecheckboxes(frm, Row(False, False, True, True), "pnlTwo")
        ' The second form-level fill sets chk_Name back to False. City's True in this table does
        ' not reach pnlOne, and chk_Town is never filled, so it keeps the default False.
        tools.Propergatecheckboxes(frm, Row(False, True, True, True))
        Assert.Equal("False|True|True|False", Read(frm, "chk_", Function(c) c.Checked))
    End Sub

    <Fact>
    Public Sub PropergatecomboboxesSelectsFromATableOrSql()
        Dim frm = MakeForm(Of ComboBox)("cmb_")
        ' Each combo is bound to ids 1 and 2. Binding selects the first item, which is why
        ' cmb_Town, never filled afterwards, reads 1.
        SetAll(frm, "cmb_", Sub(c) tools.Docombo(c, "SELECT 1 AS id, 'one' AS label UNION ALL SELECT 2, 'two'", connection, "label", "id"))
        tools.Propergatecomboboxes(frm, "SELECT 2 AS Name", connection)
        tools.Propergatecomboboxes(frm, "SELECT 2 AS City", connection, "pnlOne")
        Dim table As New DataTable
        ' The column is typed Long to match the ids that come back from SQL, which are collected
        ' as 7L for cmb_Level in CollectedValuesAreHandedOnAsParameters.
        table.Columns.Add("Zip", GetType(Long))
        table.Rows.Add(2L)
        tools.Propergatecomboboxes(frm, table, "pnlTwo")
        Assert.Equal("2|2|2|1", Read(frm, "cmb_", Function(c) c.SelectedValue))
        ' An empty table at form level is expected to clear cmb_Name's selection rather than
        ' throw, while the combos in the panels keep 2.
        tools.Propergatecomboboxes(frm, New DataTable)
        Assert.Equal("|2|2|1", Read(frm, "cmb_", Function(c) c.SelectedValue))
    End Sub

    <Fact>
    Public Sub PropergatetextboxesFillsFromATableOrSql()
        Dim frm = MakeForm(Of TextBox)("txt_")
        tools.Propergatetextboxes(frm, "SELECT 'n' AS Name", connection)
        ' With "ALL", one query fills every panel text box whose short name is one of its columns,
        ' here txt_City and txt_Zip.
        tools.Propergatetextboxes(frm, "SELECT 'c' AS City, 'z' AS Zip", connection, "ALL")
        tools.Propergatetextboxes(frm, Row("n2", "c2", "z2", "t2"), "pnlTwo")
        Assert.Equal("n|c|z2|", Read(frm, "txt_", Function(c) c.Text))
        ' A form-level fill touches only txt_Name. txt_City keeps "c" even though the table holds
        ' "c2".
        tools.Propergatetextboxes(frm, Row("n2", "c2", "z2", "t2"))
        Assert.Equal("n2|c|z2|", Read(frm, "txt_", Function(c) c.Text))
    End Sub

    <Fact>
    Public Sub DisplaySingtextBoxShowsOneColumn()
        Dim txt As New TextBox
        ' The column is chosen by its name, so "Zip" picks "z" from row 0.
        tools.DisplaySingtextBox(txt, Row("n", "c", "z", "t"), "Zip")
        Assert.Equal("z", txt.Text)
    End Sub

    <Fact>
    Public Sub CollectedValuesAreHandedOnAsParameters()
        Dim frm As New Form, pnl As New Panel With {.Name = "pnlOne"}
        frm.Controls.AddRange({New TextBox With {.Name = "txt_Name", .Text = "Ada"}, New CheckBox With {.Name = "chk_Active", .Checked = True}, New ComboBox With {.Name = "cmb_Level"}, pnl})
        pnl.Controls.AddRange({New TextBox With {.Name = "txt_City", .Text = "Leeds"}, New CheckBox With {.Name = "chk_Member"}, New ComboBox With {.Name = "cmb_Grade"}})
        ' cmb_Level is bound to the single id 7, which binding selects. cmb_Grade is left unbound,
        ' so its value is collected as Nothing.
        tools.Docombo(frm.Controls("cmb_Level"), "SELECT 7 AS id, 'seven' AS label", connection, "label", "id")
        ' Each call appends name and value pairs in the order it meets controls. The form-level
        ' calls skip pnlOne's contents, which the panel calls then add, giving the order asserted
        ' below.
        tools.getalltextboxvalues(frm)
        tools.getallchekboxvalues(frm)
        tools.getallcomboboxvalues(frm)
        tools.getalltextboxvalues(frm, "pnlOne")
        tools.getallchekboxvalues(frm, "pnlOne")
        tools.getallcomboboxvalues(frm, "pnlOne")
        Assert.Equal({"txt_Name", "Ada", "chk_Active", True, "cmb_Level", 7L, "txt_City", "Leeds", "chk_Member", False, "cmb_Grade", Nothing}, tools.FormArray.ToArray())
        Assert.Equal(6, tools.FormArrayCounter)
        ' The four-character prefix is dropped, so chk_Member becomes Member. With "@" in front,
        ' these names become the parameter names in DataArray.
        Assert.Equal({"Name", "Active", "Level", "City", "Member", "Grade"}, tools.ArrayShortName.ToArray())

        ' The initializer reads DataArray before DataArrayCounter, and the order matters: the
        ' counter is only brought up to date when DataArray is read, as the next test shows.
        Dim db As New DBDLL.DatabaseTools With {.connectionstring = connection, .injectarraylist = tools.DataArray, .injectarraylistcounter = tools.DataArrayCounter}
        Assert.Equal(6, db.injectarraylistcounter)
        ' DatabaseTools.buildcommand sends a Nothing value as DBNull, so "@Grade IS NULL" yields
        ' 1. The Booleans arrive as bits, giving 1 for Active and 0 for Member.
        Dim sent = db.dt("SELECT @Name, @Active, @Level, @City, @Member, @Grade IS NULL").Rows(0).ItemArray
        Assert.Equal("Ada|1|7|Leeds|0|1", String.Join("|", sent))
    End Sub

    <Fact>
    Public Sub DataArrayIsRebuiltOnEachReadAndEmptiedAfterClearformarraylist()
        Dim frm As New Form
        frm.Controls.Add(New TextBox With {.Name = "txt_Name", .Text = "Ada"})
        tools.getalltextboxvalues(frm)
        ' The counter still reads 0 here because it is only recomputed when DataArray is read, as
        ' the next assert shows.
        Assert.Equal(0, tools.DataArrayCounter)
        Assert.Equal({"@Name", "Ada"}, tools.DataArray.ToArray())
        Assert.Equal(1, tools.DataArrayCounter)
        tools.getalltextboxvalues(frm)
        ' The collected values keep growing across reads until they are cleared, so the same text
        ' box now appears twice.
        Assert.Equal({"@Name", "Ada", "@Name", "Ada"}, tools.DataArray.ToArray())
        Assert.Equal(2, tools.DataArrayCounter)
        tools.clearformarraylist()
        Assert.Equal(0, tools.FormArrayCounter)
        ' Clearing resets FormArrayCounter at once. DataArrayCounter keeps the old 2 until reading
        ' DataArray rebuilds it empty and brings the counter to 0.
        Assert.Equal(2, tools.DataArrayCounter)
        Assert.Empty(tools.DataArray)
        Assert.Equal(0, tools.DataArrayCounter)
    End Sub

    <Fact>
    Public Sub GetCommandLineGivesTheProgramsArguments()
        Assert.Equal(Environment.GetCommandLineArgs(), tools.GetCommandLine().ToArray())
    End Sub

    <Fact>
    Public Sub FocusMovesOnEnterOnly()
        Dim frm As New Form, txt As New TextBox, cmb As New ComboBox
        frm.Controls.AddRange({txt, cmb})
        ' The form is shown so that focus changes can take effect and ActiveControl can be read.
        frm.Show()
        tools.focus(cmb, Nothing, New KeyEventArgs(Keys.Enter))
        Assert.Same(cmb, frm.ActiveControl)
        ' A key other than Enter, here Tab, is expected to leave focus where it was.
        tools.focus(txt, Nothing, New KeyEventArgs(Keys.Tab))
        Assert.Same(cmb, frm.ActiveControl)
        tools.focus(txt, Nothing, New KeyEventArgs(Keys.Enter))
        Assert.Same(txt, frm.ActiveControl)
        frm.Close()
    End Sub

    <Fact>
    Public Sub HeightgridrowAndChangegridcolumheaderSetTheGridUp()
        Dim grd As New DataGridView
        grd.Columns.Add("id", "id")
        tools.heightgridrow(grd)
        ' The arguments are the column index, the header text, the width and the visibility.
        tools.changegridcolumheader(grd, 0, "Number", 60, False)
        Assert.Equal(DataGridViewSelectionMode.FullRowSelect, grd.SelectionMode)
        Assert.False(grd.MultiSelect)
        Assert.Equal("Number 60 False", grd.Columns(0).HeaderText & " " & grd.Columns(0).Width & " " & grd.Columns(0).Visible)
    End Sub

    <Fact>
    Public Sub GridAppliesTheQueuedColumnSettingsOnce()
        Dim frm As New Form, grd As New DataGridView
        frm.Controls.Add(grd)
        ' Settings are queued by column index before the grid is filled and may be given in any
        ' order.
        tools.gridcolum(1, "Who", True, 120)
        tools.gridcolum(0, "Number", False, 30)
        tools.grid(grd, "SELECT 1 AS id, 'Ada' AS name UNION ALL SELECT 2, 'Brian'", connection, True)
        ' The grid holds two rows, not three, so grid is expected to leave out the new-row line
        ' unless AllowUserToAddRows:=True is passed, as in the second fill.
        Assert.Equal(2, grd.Rows.Count)
        Assert.Equal("Brian", grd(1, 1).Value)
        Assert.Equal("Number 30 False|Who 120 True", String.Join("|", grd.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.HeaderText & " " & c.Width & " " & c.Visible)))
        ' This fill shows the table's own headers, so the queued settings were used up by the
        ' first grid call.
        tools.grid(grd, Row("n", "c", "z", "t"), True, AllowUserToAddRows:=True)
        Assert.Equal("Name City Zip Town", String.Join(" ", grd.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.HeaderText)))
        Assert.True(grd.AllowUserToAddRows)
    End Sub

    <Fact>
    Public Sub GetgridvalueReadsTheCurrentRowOrTheClickedCell()
        Dim frm As New Form, grd As New DataGridView
        frm.Controls.Add(grd)
        Dim table = Row("n", "c", "z", "t")
        table.Rows.Add("n2", "c2", "z2", "t2")
        tools.grid(grd, table, True)
        grd.CurrentCell = grd(0, 0)
        Assert.Equal("c", tools.getgridvalue(grd, 1))
        ' The row comes from the event, row 1, and the column from the name "Zip", giving "z2"
        ' although index 3 is Town. The call also makes row 1 current, which the next two asserts
        ' check.
        Assert.Equal("z2", tools.getgridvalue(grd, Nothing, New DataGridViewCellEventArgs(3, 1), "Zip"))
        Assert.Equal(1, grd.CurrentCell.RowIndex)
        Assert.Equal("c2", tools.getgridvalue(grd, 1))
    End Sub

    <Fact>
    Public Sub DolistboxAndDocomboBindAList()
        Dim frm As New Form, lst As New ListBox, cmb As New ComboBox, cmb2 As New ComboBox
        frm.Controls.AddRange({lst, cmb, cmb2})
        ' The third argument is the column shown and the fourth the value column, so the list
        ' shows "c" and holds "n".
        tools.dolistbox(lst, Row("n", "c", "z", "t"), "City", "Name")
        tools.Docombo(cmb, Row("n", "c", "z", "t"), "Zip", "Town")
        tools.Docombo(cmb2, "SELECT 5 AS id, 'five' AS label", connection, "label", "id")
        Assert.Equal("n c t z 5 five", lst.SelectedValue & " " & lst.GetItemText(lst.SelectedItem) & " " & cmb.SelectedValue & " " & cmb.GetItemText(cmb.SelectedItem) & " " & cmb2.SelectedValue & " " & cmb2.GetItemText(cmb2.SelectedItem))
    End Sub

    <Fact>
    Public Sub ClearFieldsEmptiesTheFormOrAPanel()
        Dim checks = MakeForm(Of CheckBox)("chk_")
        SetAll(checks, "chk_", Sub(c) c.Checked = True)
        tools.clearcheckboxes(checks)
        tools.clearcheckboxes(checks, "pnlOne")
        Assert.Equal("False|False|True|True", Read(checks, "chk_", Function(c) c.Checked))
        Dim texts = MakeForm(Of TextBox)("txt_")
        SetAll(texts, "txt_", Sub(c) c.Text = "x")
        tools.cleattextboxes(texts)
        tools.cleattextboxes(texts, "pnlTwo")
        Assert.Equal("|x||x", Read(texts, "txt_", Function(c) c.Text))
        Dim labels = MakeForm(Of Label)("lbl")
        SetAll(labels, "lbl", Sub(c) c.Text = "x")
        ' Giving a name limits the clear to lblName. A form-level call without a name, further
        ' down, clears only lblName, the one label on the form itself.
        tools.clearlables(labels, "lblName")
        ' "ALL" with a label name is expected to reach lblCity in pnlOne. lblZip is cleared by the
        ' pnlTwo call after it, and lblTown in the GroupBox is never reached.
        tools.clearlablesPanel(labels, "ALL", "lblCity")
        tools.clearlablesPanel(labels, "pnlTwo")
        Assert.Equal("|||x", Read(labels, "lbl", Function(c) c.Text))
        SetAll(labels, "lbl", Sub(c) c.Text = "x")
        tools.clearlables(labels)
        Assert.Equal("|x|x|x", Read(labels, "lbl", Function(c) c.Text))
    End Sub

    <Fact>
    Public Sub DisablebuttonReachesTheFormOrAPanelByName()
        Dim frm = MakeForm(Of Button)("btn_")
        tools.disablebutton(frm, False)
        ' With "ALL" and a control name, only btn_Zip in pnlTwo changes, and btn_City in pnlOne is
        ' skipped. The text box and combo tests below follow the same pattern.
        tools.disablebuttonpannel(frm, False, "ALL", "btn_Zip")
        Assert.Equal("False|True|False|True", Read(frm, "btn_", Function(c) c.Enabled))
        ' A named form-level call re-enables btn_Name alone.
        tools.disablebutton(frm, True, "btn_Name")
        tools.disablebuttonpannel(frm, False, "pnlOne")
        Assert.Equal("True|False|False|True", Read(frm, "btn_", Function(c) c.Enabled))
    End Sub

    <Fact>
    Public Sub DisabletextboxReachesTheFormOrAPanelByName()
        Dim frm = MakeForm(Of TextBox)("txt_")
        tools.disabletextbox(frm, False)
        tools.disabletextboxpannel(frm, False, "ALL", "txt_Zip")
        Assert.Equal("False|True|False|True", Read(frm, "txt_", Function(c) c.Enabled))
        tools.disabletextbox(frm, True, "txt_Name")
        tools.disabletextboxpannel(frm, False, "pnlOne")
        Assert.Equal("True|False|False|True", Read(frm, "txt_", Function(c) c.Enabled))
    End Sub

    <Fact>
    Public Sub DisablecombosReachesTheFormOrAPanelByName()
        Dim frm = MakeForm(Of ComboBox)("cmb_")
        tools.disablecombos(frm, False)
        tools.disablecombospannel(frm, False, "ALL", "cmb_Zip")
        Assert.Equal("False|True|False|True", Read(frm, "cmb_", Function(c) c.Enabled))
        tools.disablecombos(frm, True, "cmb_Name")
        tools.disablecombospannel(frm, False, "pnlOne")
        Assert.Equal("True|False|False|True", Read(frm, "cmb_", Function(c) c.Enabled))
    End Sub

    <Fact>
    Public Sub APanelIsFoundByNameOrByAllButAControlThatIsNotAPanelIsSkipped()
        Dim frm = MakeForm(Of TextBox)("txt_")
        ' grpThree exists but is a GroupBox, not a Panel, so nothing is disabled.
        tools.disabletextboxpannel(frm, False, "grpThree")
        Assert.Equal("True|True|True|True", Read(frm, "txt_", Function(c) c.Enabled))
        ' Lower-case "all" still means every Panel, so City and Zip change while Name, on the
        ' form, and Town, in the GroupBox, do not.
        tools.disabletextboxpannel(frm, False, "all")
        Assert.Equal("True|False|False|True", Read(frm, "txt_", Function(c) c.Enabled))
    End Sub

    <Fact>
    Public Sub LabelsDropThreeCharactersAndOtherControlsFour()
        Dim frm As New Form
        For Each name In {"lblName", "lbl_Name", "txt_Name", "txtName"}
            frm.Controls.Add(If(name.StartsWith("lbl"), New Label, New TextBox))
            ' The name is set right after Add, and Text is then set through Controls(name), which
            ' finds the control by that name.
            frm.Controls(frm.Controls.Count - 1).Name = name
            frm.Controls(name).Text = "old"
        Next
        tools.PropergateLables(frm, Row("n", "c", "z", "t"))
        tools.Propergatetextboxes(frm, Row("n", "c", "z", "t"))
        ' txtName loses four characters, leaving "ame", which matches no column, and ends up
        ' empty. lbl_Name loses three, leaving "_Name", and keeps "old".
        Assert.Equal("n old n ", String.Join(" ", frm.Controls.Cast(Of Control).Select(Function(c) c.Text)))
    End Sub

    <Fact>
    Public Sub FailuresAreSwallowedWhereTheCodeHasATryAndRaisedWhereItHasNone()
        Dim texts = MakeForm(Of TextBox)("txt_")
        SetAll(texts, "txt_", Sub(c) c.Text = "old")
        tools.Propergatetextboxes(texts, New DataTable, "pnlOne")
        ' Filling from an empty table is expected to empty txt_City and txt_Name without raising,
        ' while txt_Zip and txt_Town keep "old".
        tools.Propergatetextboxes(texts, New DataTable)
        Assert.Equal("||old|old", Read(texts, "txt_", Function(c) c.Text))
        ' The query has no Zip column for pnlTwo's txt_Zip, so the SQL overload is expected to
        ' raise.
        Assert.ThrowsAny(Of ArgumentException)(Sub() tools.Propergatetextboxes(texts, "SELECT 'c' AS City", connection, "ALL"))
        ' txt_City got "c" before the exception, so writes made before the failure stay in place.
        Assert.Equal("|c|old|old", Read(texts, "txt_", Function(c) c.Text))

        Dim masks = MakeForm(Of MaskedTextBox)("msk_")
        SetAll(masks, "msk_", Sub(c) c.Text = "old")
        tools.PropergateMaskBox(masks, New DataTable, "pnlOne")
        ' Unlike text boxes, only msk_City empties here; msk_Name keeps "old" because the call was
        ' limited to pnlOne.
        Assert.Equal("old||old|old", Read(masks, "msk_", Function(c) c.Text))

        Dim checks = MakeForm(Of CheckBox)("chk_")
        SetAll(checks, "chk_", Sub(c) c.Checked = True)
        tools.Propergatecheckboxes(checks, New DataTable, "ALL")
        tools.Propergatecheckboxes(checks, New DataTable)
        ' The empty tables uncheck City and Zip through "ALL" and Name at form level, while Town
        ' in the GroupBox stays checked.
        Assert.Equal("False|False|False|True", Read(checks, "chk_", Function(c) c.Checked))
        Assert.ThrowsAny(Of ArgumentException)(Sub() tools.Propergatecheckboxes(checks, "SELECT 1 AS Other", connection, "pnlOne"))
        Dim combos = MakeForm(Of ComboBox)("cmb_")
        ' Unbound combos with an empty table are expected not to raise, while the SQL overload
        ' with a missing column below does.
        tools.Propergatecomboboxes(combos, New DataTable, "ALL")
        Assert.ThrowsAny(Of ArgumentException)(Sub() tools.Propergatecomboboxes(combos, "SELECT 1 AS Other", connection, "pnlOne"))
    End Sub

End Class
