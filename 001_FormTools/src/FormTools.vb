' Binds Windows Forms controls to data and back by pairing each control with a DataTable column
' whose name is the control's name minus a fixed prefix: four characters for most controls and
' three for labels. Query overloads point the shared DBDLL.DatabaseTools at a connection string,
' run the SQL into the shared dt field, and copy only row 0 into the matching controls; the other
' overloads take a ready DataTable. In the other direction, the getall...values methods append
' name and value pairs to shared lists that persist across calls until clearformarraylist, and
' DataArray turns them into "@column", value pairs. Grid column settings are queued by gridcolum
' and then applied and emptied by the next grid call. Form-level overloads look only at the form's
' direct children, while pannel overloads look one level into the named Panel, or into every
' direct-child Panel when pannel is "ALL" in any letter case.
Imports System.Windows
Public Class FormTools
    ''' <summary>
    ''' Shared by every query overload, each of which assigns connectionstring before running its
    ''' SQL, so the value left here is always the one from the most recent query call.
    ''' </summary>
    Dim dbtool As New DBDLL.DatabaseTools
    ''' <summary>
    ''' Holds the table from the most recent query overload. Overloads that take a DataTable
    ''' parameter read that parameter instead, which hides this field inside them.
    ''' </summary>
    Dim dt As DataTable
    ''' <summary>
    ''' Counts the controls collected by the getall...values methods. Each control adds one here,
    ''' one entry to returnarrayShortName and two entries to returnarray, and DataArray relies on
    ''' that one-to-two alignment.
    ''' </summary>
    Dim arraylistcounter As Integer = 0
    Dim builddataarraycounter As Integer = 0
    ''' <summary>
    ''' Flat list holding each control's name followed by its value, two entries per collected
    ''' control, e.g. "txt_Name", "Bob", "chk_Active", True.
    ''' </summary>
    Dim returnarray As New ArrayList
    ''' <summary>
    ''' One column name per collected control, in the same order as the name and value pairs in
    ''' returnarray.
    ''' </summary>
    Dim returnarrayShortName As New ArrayList
    ''' <summary>
    ''' Rebuilt from the two lists above on each read of DataArray; see builddataarraynow.
    ''' </summary>
    Dim builddataarray As New ArrayList

#Region "DateTimer"
    ''' <summary>
    ''' Copies enabled straight into Enabled on each DateTimePicker placed directly on the form, so
    ''' True enables and False disables. Pickers inside panels or other containers are not reached;
    ''' the pannel overload handles panels.
    ''' </summary>
    Public Sub DisableDatePicker(ByVal frm As Form, ByVal enabled As Boolean)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim cmbBox As DateTimePicker
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is DateTimePicker Then
                cmbBox = ctrls
                cmbBox.Enabled = enabled

            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Same as the form-level version, but for pickers inside one named Panel, or inside every
    ''' Panel on the form when pannel is "ALL". A pannel value that matches no control's name
    ''' changes nothing.
    ''' </summary>
    Public Sub DisableDatePicker(ByVal frm As Form, ByVal pannel As String, ByVal enabled As Boolean)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim ctrls1 As System.Windows.Forms.Control
        Dim cmbBox As DateTimePicker
        Dim ctrls2 As System.Windows.Forms.Control
        Dim cmbBox1 As DateTimePicker
        For Each ctrls In frm.Controls
            ' A control whose name matches but is not a Panel, such as a GroupBox, is skipped, and
            ' the "ALL" test is not tried for it.
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is DateTimePicker Then
                            cmbBox = ctrls1
                            cmbBox.Enabled = enabled

                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is DateTimePicker Then
                            cmbBox1 = ctrls2
                            cmbBox1.Enabled = enabled

                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Sets every direct-child picker to setdate. A date outside a picker's MinDate to MaxDate
    ''' range raises an ArgumentOutOfRangeException that is not caught here, so the pickers after it
    ''' keep their old values.
    ''' </summary>
    Public Sub ClearDatePicker(ByVal frm As Form, ByVal setdate As Date)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim cmbBox As DateTimePicker
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is DateTimePicker Then
                cmbBox = ctrls
                cmbBox.Value = setdate

            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Panel-scoped version. Note that setdate comes before pannel here, while DisableDatePicker
    ''' takes pannel before its flag.
    ''' </summary>
    Public Sub ClearDatePicker(ByVal frm As Form, ByVal setdate As Date, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim ctrls1 As System.Windows.Forms.Control
        Dim cmbBox As DateTimePicker
        Dim ctrls2 As System.Windows.Forms.Control
        Dim cmbBox1 As DateTimePicker
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is DateTimePicker Then
                            cmbBox = ctrls1
                            cmbBox.Value = setdate

                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is DateTimePicker Then
                            cmbBox1 = ctrls2
                            cmbBox1.Value = setdate

                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
#End Region
#Region "Changeformtitle"
    ''' <summary>
    ''' Shows NewTitle alone when Appendvalue is empty or Nothing, since Len returns 0 for both;
    ''' otherwise the value is appended in braces, so "Customers" and "42" give "Customers -{ 42 }".
    ''' </summary>
    Public Sub changeformtitle(ByVal frm As Form, ByVal NewTitle As String, ByVal Appendvalue As String)
        If Len(Appendvalue) <= 0 Then
            frm.Text = NewTitle
        Else
            frm.Text = NewTitle & " -{ " & Appendvalue & " }"
        End If
    End Sub
#End Region
#Region "Maskbox"
    ''' <summary>
    ''' Fills the masked boxes inside one Panel, or inside every Panel for "ALL", from row 0 of dt.
    ''' Each box is cleared first, and a missing column, DBNull value or empty table is swallowed,
    ''' so that box stays blank while the rest still load.
    ''' </summary>
    Public Sub PropergateMaskBox(ByVal frm As Form, ByVal dt As DataTable, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim ctrls1 As System.Windows.Forms.Control
        Dim msk As MaskedTextBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim msk1 As MaskedTextBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is MaskedTextBox Then
                            msk = ctrls1
                            ' Drops the first four characters of the name, so "msk_Phone" gives
                            ' "Phone". Mid's length argument may run past the end. A name of four
                            ' characters or fewer gives an empty column name, and its lookup fails
                            ' and is swallowed.
                            columname = Mid(msk.Name, 5, Len(msk.Name))
                            Try
                                msk.Clear()
                                ' Item returns Object, and this assignment relies on implicit
                                ' conversion to String. A DBNull value fails that conversion and
                                ' lands in the empty Catch.
                                msk.Text = dt.Rows(0).Item(columname)
                            Catch ex As Exception
                            End Try
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is MaskedTextBox Then
                            msk1 = ctrls2
                            columname = Mid(msk1.Name, 5, Len(msk1.Name))
                            Try
                                msk1.Clear()
                                msk1.Text = dt.Rows(0).Item(columname)
                            Catch ex As Exception
                            End Try
                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Form-level version, which reaches only the masked boxes placed directly on the form.
    ''' MaskedTextBox does not derive from TextBox, so Propergatetextboxes never fills these.
    ''' </summary>
    Public Sub PropergateMaskBox(ByVal frm As Form, ByVal dt As DataTable)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim msk As MaskedTextBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is MaskedTextBox Then
                msk = ctrls
                columname = Mid(msk.Name, 5, Len(msk.Name))
                Try
                    msk.Clear()
                    msk.Text = dt.Rows(0).Item(columname)
                Catch ex As Exception
                End Try
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Labels use a three-character prefix, unlike the four used elsewhere, so "lblTotal" maps to
    ''' column "Total". A label is not blanked before its lookup, so a failed lookup leaves its
    ''' earlier text in place.
    ''' </summary>
    Public Sub PropergateLables(ByVal frm As Form, ByVal dt As DataTable, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim ctrls1 As System.Windows.Forms.Control
        Dim lbl As Label
        Dim ctrls2 As System.Windows.Forms.Control
        Dim lbl1 As Label
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is Label Then
                            lbl = ctrls1
                            ' Start 4 keeps everything after a three-character prefix. A label
                            ' named with a separator, such as "lbl_Total", would look for the
                            ' column "_Total".
                            columname = Mid(lbl.Name, 4, Len(lbl.Name))
                            Try
                                lbl.Text = dt.Rows(0).Item(columname)
                            Catch ex As Exception
                            End Try
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is Label Then
                            lbl1 = ctrls2
                            columname = Mid(lbl1.Name, 4, Len(lbl1.Name))
                            Try
                                lbl1.Text = dt.Rows(0).Item(columname)
                            Catch ex As Exception
                            End Try
                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Every direct-child Label is tried, captions included. When no column matches a label's name,
    ''' the label keeps its current text, because nothing is assigned before the lookup.
    ''' </summary>
    Public Sub PropergateLables(ByVal frm As Form, ByVal dt As DataTable)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim lbl As Label
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is Label Then
                lbl = ctrls
                columname = Mid(lbl.Name, 4, Len(lbl.Name))
                Try
                    lbl.Text = dt.Rows(0).Item(columname)
                Catch ex As Exception
                End Try
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Each box in the target Panel, or in every Panel for "ALL", is cleared before the new mask is
    ''' assigned, so it starts empty under the new format.
    ''' </summary>
    Public Sub SetMaskTextBox(ByVal frm As Form, ByVal mask As String, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim ctrls1 As System.Windows.Forms.Control
        Dim msk As MaskedTextBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim msk1 As MaskedTextBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is MaskedTextBox Then
                            msk = ctrls1
                            msk.Clear()
                            msk.Mask = mask
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is MaskedTextBox Then
                            msk1 = ctrls2
                            msk1.Clear()
                            msk1.Mask = mask
                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Form-level version, which clears and re-masks only the masked boxes placed directly on the
    ''' form.
    ''' </summary>
    Public Sub SetMaskTextBox(ByVal frm As Form, ByVal mask As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim msk As MaskedTextBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is MaskedTextBox Then
                msk = ctrls
                msk.Clear()
                msk.Mask = mask
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' The flag is copied straight into Enabled, so passing True enables the boxes despite the
    ''' parameter's name.
    ''' </summary>
    Public Sub DisableMaskTextBox(ByVal frm As Form, ByVal disabled As Boolean, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim ctrls1 As System.Windows.Forms.Control
        Dim msk As MaskedTextBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim msk1 As MaskedTextBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is MaskedTextBox Then
                            msk = ctrls1
                            msk.Enabled = disabled
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is MaskedTextBox Then
                            msk1 = ctrls2
                            msk1.Enabled = disabled
                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Form-level version of the same rule, where True enables.
    ''' </summary>
    Public Sub DisableMaskTextBox(ByVal frm As Form, ByVal disabled As Boolean)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim msk As MaskedTextBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is MaskedTextBox Then
                msk = ctrls
                msk.Enabled = disabled
            End If
        Next ctrls
    End Sub
#End Region

#Region "CheckBoxes"
    ''' <summary>
    ''' Appends each direct-child CheckBox to the shared form array: its short name (from character
    ''' 5), then its full name and Checked value in returnarray. A checked "chk_Active" adds
    ''' "Active", then "chk_Active" and True. Nothing is cleared first, so repeat calls add
    ''' duplicates until clearformarraylist runs.
    ''' </summary>
    Public Sub getallchekboxvalues(ByVal frm As Form)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim chk As CheckBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is CheckBox Then
                chk = ctrls
                columname = Mid(chk.Name, 5, Len(chk.Name))
                returnarrayShortName.Add(columname)
                returnarray.Add(chk.Name)
                returnarray.Add(chk.Checked)
                arraylistcounter = arraylistcounter + 1
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Panel-scoped collector that adds the same entries per checkbox. With "ALL", boxes from
    ''' several panels are appended in the order the form's Controls collection lists those panels.
    ''' </summary>
    Public Sub getallchekboxvalues(ByVal frm As Form, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim ctrls1 As System.Windows.Forms.Control
        Dim chk As CheckBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim chk1 As CheckBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is CheckBox Then
                            chk = ctrls1
                            columname = Mid(chk.Name, 5, Len(chk.Name))
                            returnarrayShortName.Add(columname)
                            returnarray.Add(chk.Name)
                            returnarray.Add(chk.Checked)
                            arraylistcounter = arraylistcounter + 1
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is CheckBox Then
                            chk1 = ctrls2
                            columname = Mid(chk1.Name, 5, Len(chk1.Name))
                            returnarrayShortName.Add(columname)
                            returnarray.Add(chk1.Name)
                            returnarray.Add(chk1.Checked)
                            arraylistcounter = arraylistcounter + 1
                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub

    ''' <summary>
    ''' CBool accepts Boolean values, numbers (0 is False, anything else True) and "True"/"False"
    ''' text. Each box is unchecked before its lookup, so a DBNull, other text, a missing column or
    ''' no rows leaves it unchecked instead of showing the previous record's state.
    ''' </summary>
    Public Sub Propergatecheckboxes(ByVal frm As Form, ByVal dt As DataTable)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim chk As CheckBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is CheckBox Then
                chk = ctrls
                columname = Mid(chk.Name, 5, Len(chk.Name))
                Try
                    chk.Checked = False
                    chk.Checked = CBool(dt.Rows(0).Item(columname))
                Catch ex As Exception
                End Try
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Runs st_sql through the shared dbtool and keeps the result in the dt field before the same
    ''' row-0 fill. The query sits outside any Try, so a failure there reaches the caller before any
    ''' box is touched.
    ''' </summary>
    Public Sub Propergatecheckboxes(ByVal frm As Form, ByVal st_sql As String, ByVal st_connectionstring As String)
        dbtool.connectionstring = st_connectionstring
        dt = dbtool.dt(st_sql)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim chk As CheckBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is CheckBox Then
                chk = ctrls
                columname = Mid(chk.Name, 5, Len(chk.Name))
                Try
                    chk.Checked = False
                    chk.Checked = CBool(dt.Rows(0).Item(columname))
                Catch ex As Exception
                End Try
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Panel-scoped fill from a ready table, with the same uncheck-first, swallow-on-failure rule
    ''' for each box.
    ''' </summary>
    Public Sub Propergatecheckboxes(ByVal frm As Form, ByVal dt As DataTable, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim ctrls1 As System.Windows.Forms.Control
        Dim chk As CheckBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim chk1 As CheckBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is CheckBox Then
                            chk = ctrls1
                            columname = Mid(chk.Name, 5, Len(chk.Name))
                            Try
                                chk.Checked = False
                                chk.Checked = CBool(dt.Rows(0).Item(columname))
                            Catch ex As Exception
                            End Try
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is CheckBox Then
                            chk1 = ctrls2
                            columname = Mid(chk1.Name, 5, Len(chk1.Name))
                            Try
                                chk1.Checked = False
                                chk1.Checked = CBool(dt.Rows(0).Item(columname))
                            Catch ex As Exception
                            End Try
                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Panel-scoped fill from a query, but with no Try and no uncheck step. A missing column, a
    ''' DBNull value or an empty result raises to the caller at the first failing box, and the boxes
    ''' after it keep their old state.
    ''' </summary>
    Public Sub Propergatecheckboxes(ByVal frm As Form, ByVal st_sql As String, ByVal st_connectionstring As String, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        dbtool.connectionstring = st_connectionstring
        dt = dbtool.dt(st_sql)
        Dim ctrls1 As System.Windows.Forms.Control
        Dim chk As CheckBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim chk1 As CheckBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is CheckBox Then
                            chk = ctrls1
                            columname = Mid(chk.Name, 5, Len(chk.Name))
                            chk.Checked = CBool(dt.Rows(0).Item(columname))

                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is CheckBox Then
                            chk1 = ctrls2
                            columname = Mid(chk1.Name, 5, Len(chk1.Name))
                            chk1.Checked = CBool(dt.Rows(0).Item(columname))

                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
#End Region
#Region "Combos"
    ''' <summary>
    ''' Runs the query into dt, then, in each direct-child combo, selects the item whose ValueMember
    ''' value equals the matching column of row 0. The combos must already be bound, e.g. through
    ''' Docombo.
    ''' </summary>
    Public Sub Propergatecomboboxes(ByVal frm As Form, ByVal st_sql As String, ByVal st_connectionstring As String)
        dbtool.connectionstring = st_connectionstring
        dt = dbtool.dt(st_sql)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim cmb As ComboBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is ComboBox Then
                cmb = ctrls
                columname = Mid(cmb.Name, 5, Len(cmb.Name))
                Try
                    ' Set twice: a bound combo turns the first -1 back to its first item.
                    cmb.SelectedIndex = -1
                    cmb.SelectedIndex = -1
                    ' The row value is compared against the combo's ValueMember values, not
                    ' against its displayed text.
                    cmb.SelectedValue = dt.Rows(0).Item(columname)
                Catch ex As Exception
                End Try
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Panel-scoped, query-driven version with no Try and no selection reset. A missing column, an
    ''' empty result or an unbound combo raises to the caller and stops the loop, leaving the later
    ''' combos unchanged.
    ''' </summary>
    Public Sub Propergatecomboboxes(ByVal frm As Form, ByVal st_sql As String, ByVal st_connectionstring As String, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        dbtool.connectionstring = st_connectionstring
        dt = dbtool.dt(st_sql)
        Dim ctrls1 As System.Windows.Forms.Control
        Dim cmb As ComboBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim cmb1 As ComboBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is ComboBox Then
                            cmb = ctrls1
                            columname = Mid(cmb.Name, 5, Len(cmb.Name))
                            cmb.SelectedValue = dt.Rows(0).Item(columname)

                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is ComboBox Then
                            cmb1 = ctrls2
                            columname = Mid(cmb1.Name, 5, Len(cmb1.Name))
                            cmb1.SelectedValue = dt.Rows(0).Item(columname)

                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub

    ''' <summary>
    ''' SelectedValue can only be set once the combo has a bound list and a ValueMember (see
    ''' Docombo). Otherwise the assignment fails and is swallowed here. Each combo's selection is
    ''' cleared before its lookup, so a failure leaves nothing selected instead of the previous record.
    ''' </summary>
    Public Sub Propergatecomboboxes(ByVal frm As Form, ByVal dt As DataTable)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim cmb As ComboBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is ComboBox Then
                cmb = ctrls
                columname = Mid(cmb.Name, 5, Len(cmb.Name))
                Try
                    cmb.SelectedIndex = -1
                    cmb.SelectedIndex = -1
                    cmb.SelectedValue = dt.Rows(0).Item(columname)
                Catch ex As Exception
                End Try
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Panel-scoped fill from a ready table, which resets the selection and swallows failures for
    ''' each combo like the form-level version.
    ''' </summary>
    Public Sub Propergatecomboboxes(ByVal frm As Form, ByVal dt As DataTable, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim ctrls1 As System.Windows.Forms.Control
        Dim cmb As ComboBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim cmb1 As ComboBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is ComboBox Then
                            cmb = ctrls1
                            columname = Mid(cmb.Name, 5, Len(cmb.Name))
                            Try
                                cmb.SelectedIndex = -1
                                cmb.SelectedIndex = -1
                                cmb.SelectedValue = dt.Rows(0).Item(columname)
                            Catch ex As Exception
                            End Try

                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is ComboBox Then
                            cmb1 = ctrls2
                            columname = Mid(cmb1.Name, 5, Len(cmb1.Name))
                            Try
                                cmb1.SelectedIndex = -1
                                cmb1.SelectedIndex = -1
                                cmb1.SelectedValue = dt.Rows(0).Item(columname)
                            Catch ex As Exception
                            End Try
                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
#End Region

#Region "Command line"
    ''' <summary>
    ''' Copies Environment.GetCommandLineArgs into an ArrayList. Element 0 is the program's own
    ''' path, so user arguments start at index 1.
    ''' </summary>
    Public Function GetCommandLine() As ArrayList
        Dim c As ArrayList = New ArrayList
        Dim args() As String = Environment.GetCommandLineArgs()
        Dim arg As String
        For Each arg In args
            c.Add(arg)
        Next
        Return c
    End Function
#End Region

#Region "Textboxes"
    ''' <summary>
    ''' Meant for a KeyDown handler. On Enter it moves focus to combobox and opens its list when
    ''' DropDown is True, or closes it with the default False; other keys do nothing.
    ''' </summary>
    Public Sub focus(ByVal combobox As ComboBox, ByVal sender As Object, ByVal e As KeyEventArgs, Optional ByVal DropDown As Boolean = False)
        If e.KeyCode = Windows.Forms.Keys.Enter Then
            combobox.Focus()
            combobox.DroppedDown = DropDown
        End If
    End Sub
    ''' <summary>
    ''' Same Enter-moves-focus rule for a TextBox target, with no drop-down step.
    ''' </summary>
    Public Sub focus(ByVal textbox As TextBox, ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Windows.Forms.Keys.Enter Then
            textbox.Focus()
        End If
    End Sub
#End Region

#Region "grid"
    ''' <summary>
    ''' Forces whole-row, single-row selection, so CurrentCell.RowIndex names one record for
    ''' getgridvalue to read.
    ''' </summary>
    Public Sub heightgridrow(ByVal grd As DataGridView)
        With grd
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
        End With
    End Sub
    ''' <summary>
    ''' columid is a zero-based column index. An index past the last column raises an
    ''' ArgumentOutOfRangeException from Columns.
    ''' </summary>
    Public Sub changegridcolumheader(ByVal grd As DataGridView, ByVal columid As Integer, ByVal headtext As String, ByVal width As Integer, ByVal visible As Boolean)
        grd.Columns(columid).HeaderText = headtext
        grd.Columns(columid).Visible = visible
        grd.Columns(columid).Width = width
    End Sub
    ''' <summary>
    ''' Reads the cell at column index SelectedCells in the current row. If there is no current cell
    ''' or the index is out of range, the error is re-thrown as a plain Exception whose message is
    ''' the whole original ToString text, so callers see Exception rather than the original type.
    ''' </summary>
    Public Function getgridvalue(ByVal grd As DataGridView, ByVal SelectedCells As Integer) As Object
        Try
            Return grd(SelectedCells, grd.CurrentCell.RowIndex).Value
        Catch ex As Exception
            Throw New Exception(ex.ToString())
        End Try
    End Function
    ''' <summary>
    ''' For a cell event, this moves the selection and the current cell to the clicked cell, then
    ''' returns the value in column columname of that row. A header click gives a -1 index that
    ''' fails in the selection steps, which run outside the Try, so that error is not rewrapped.
    ''' </summary>
    Public Function getgridvalue(ByVal grd As DataGridView, ByVal sender As Object, ByVal e As DataGridViewCellEventArgs, ByVal columname As String) As Object
        grd.CurrentCell.Selected = False
        grd.Rows(e.RowIndex).Cells(e.ColumnIndex).Selected = True
        ' Making the newly selected cell current moves CurrentCell.RowIndex to the clicked row
        ' while MultiSelect is off, so the other getgridvalue overload then reads this row.
        grd.CurrentCell = grd.SelectedCells(0)
        Try
            Return grd(columname, e.RowIndex).Value
        Catch ex As Exception
            Throw New Exception(ex.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Queue of column settings, with four entries per column in the order HeaderText, Visible,
    ''' Width, column index. columarraycounter counts columns, not entries.
    ''' </summary>
    Private columarray As New ArrayList
    Private columarraycounter As Integer = 0
    ''' <summary>
    ''' Empties the queue. It is called only from grid's Finally blocks, so every grid call consumes
    ''' and empties it.
    ''' </summary>
    Private Sub clearcolumarray()
        columarray.Clear()
        columarraycounter = 0
    End Sub
    ''' <summary>
    ''' Queues one column's settings for the next grid call, which applies them in queue order. The
    ''' index is not checked here, so a bad one fails only inside grid. For example, gridcolum(0,
    ''' "Id", False, 40) appends "Id", False, 40, 0.
    ''' </summary>
    Public Sub gridcolum(ByVal columid As Integer, ByVal HeaderText As String, ByVal Visible As Boolean, ByVal Width As Integer)
        columarraycounter = columarraycounter + 1
        columarray.Add(HeaderText)
        columarray.Add(Visible)
        columarray.Add(Width)
        columarray.Add(columid)
    End Sub
    ''' <summary>
    ''' Runs the query into dt, binds it, sets the user-permission flags, then applies the queued
    ''' column settings. With AutoGenerateColumns False, the default here, the queued indices must
    ''' refer to columns already on the grid; otherwise Columns raises an error that reaches the
    ''' caller after the Finally block empties the queue.
    ''' </summary>
    Public Sub grid(ByVal grd As DataGridView, ByVal st_sql As String, ByVal st_connectionstring As String, Optional ByVal AutoGenerateColumns As Boolean = False, Optional ByVal AllowUserToDeleteRows As Boolean = False, Optional ByVal AllowUserToAddRows As Boolean = False, Optional ByVal AllowUserToResizeColumns As Boolean = False, Optional ByVal AllowUserToOrderColumns As Boolean = False)
        Dim i As Integer = 0
        Dim arraylcount As Integer = 0
        Dim columid As Integer = 0
        dbtool.connectionstring = st_connectionstring
        dt = dbtool.dt(st_sql)
        grd.AutoGenerateColumns = AutoGenerateColumns
        grd.DataSource = dt
        grd.AllowUserToDeleteRows = AllowUserToDeleteRows
        grd.AllowUserToAddRows = AllowUserToAddRows
        grd.AllowUserToResizeColumns = AllowUserToResizeColumns
        grd.AllowUserToOrderColumns = AllowUserToOrderColumns
        arraylcount = 0
        Try
            If columarraycounter >= 1 Then
                ' Walks the queue four entries at a time. With two queued columns, pass 1 reads
                ' entries 0 to 3 and pass 2 reads entries 4 to 7, while arraylcount moves from 0
                ' to 4 to 8.
                For i = 1 To columarraycounter
                    ' The column index is the fourth entry of each group, and it is read first so
                    ' the other three entries can be applied to that column.
                    columid = columarray(arraylcount + 3)
                    grd.Columns(columid).HeaderText = columarray(arraylcount)
                    ' Visible and Width come back from the ArrayList as Object and are converted
                    ' implicitly to Boolean and Integer.
                    grd.Columns(columid).Visible = columarray(arraylcount + 1)
                    grd.Columns(columid).Width = columarray(arraylcount + 2)
                    arraylcount = arraylcount + 4
                Next i
            End If
            grd.Refresh()
        Finally
            ' Clearing here ties the queued settings to this one grid, so settings for the next grid
            ' must be queued after this call. It runs even when a queued index does not exist, so a
            ' bad entry does not carry over to the next call.
            clearcolumarray()
        End Try

    End Sub
    ''' <summary>
    ''' Same binding and queue handling as the query overload, for a table the caller already has.
    ''' The shared dt field is not changed here.
    ''' </summary>
    Public Sub grid(ByVal grd As DataGridView, ByVal dt As DataTable, Optional ByVal AutoGenerateColumns As Boolean = False, Optional ByVal AllowUserToDeleteRows As Boolean = False, Optional ByVal AllowUserToAddRows As Boolean = False, Optional ByVal AllowUserToResizeColumns As Boolean = False, Optional ByVal AllowUserToOrderColumns As Boolean = False)
        Dim i As Integer = 0
        Dim arraylcount As Integer = 0
        Dim columid As Integer = 0
        grd.AutoGenerateColumns = AutoGenerateColumns
        grd.DataSource = dt
        grd.AllowUserToDeleteRows = AllowUserToDeleteRows
        grd.AllowUserToAddRows = AllowUserToAddRows
        grd.AllowUserToResizeColumns = AllowUserToResizeColumns
        grd.AllowUserToOrderColumns = AllowUserToOrderColumns
        arraylcount = 0
        Try
            If columarraycounter >= 1 Then
                For i = 1 To columarraycounter
                    columid = columarray(arraylcount + 3)
                    grd.Columns(columid).HeaderText = columarray(arraylcount)
                    grd.Columns(columid).Visible = columarray(arraylcount + 1)
                    grd.Columns(columid).Width = columarray(arraylcount + 2)
                    arraylcount = arraylcount + 4
                Next i
            End If
            grd.Refresh()
        Finally
            clearcolumarray()
        End Try
    End Sub

#End Region

#Region "listbox"
    ''' <summary>
    ''' Binds the list box to datasource, showing the DisplayMember column and using the ValueMember
    ''' column as each item's SelectedValue.
    ''' </summary>
    Public Sub dolistbox(ByVal lst As ListBox, ByVal datasource As DataTable, ByVal DisplayMember As String, ByVal ValueMember As String)
        lst.DataSource = datasource
        lst.DisplayMember = DisplayMember
        lst.ValueMember = ValueMember
    End Sub
    ''' <summary>
    ''' Binds a combo to a ready table. ValueMember is what Propergatecomboboxes matches row values
    ''' against and what getallcomboboxvalues collects, so both depend on this binding.
    ''' </summary>
    Public Sub Docombo(ByVal cmb As ComboBox, ByVal datasourse As DataTable, ByVal DisplayMember As String, ByVal ValueMember As String)
        cmb.DataSource = datasourse
        cmb.DisplayMember = DisplayMember
        cmb.ValueMember = ValueMember
    End Sub
    ''' <summary>
    ''' Same binding from a query. The result is also left in the shared dt field, which the next
    ''' query overload replaces.
    ''' </summary>
    Public Sub Docombo(ByVal cmb As ComboBox, ByVal St_sql As String, ByVal st_connectionstring As String, ByVal DisplayMember As String, ByVal ValueMember As String)
        dbtool.connectionstring = st_connectionstring
        dt = dbtool.dt(St_sql)
        cmb.DataSource = dt
        cmb.DisplayMember = DisplayMember
        cmb.ValueMember = ValueMember
    End Sub
#End Region

#Region "Clear Fields"
    ''' <summary>
    ''' Unchecks every CheckBox placed directly on the form; boxes inside panels need the pannel
    ''' overload.
    ''' </summary>
    Public Sub clearcheckboxes(ByVal frm As Form)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim chk As CheckBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is CheckBox Then
                chk = ctrls
                chk.Checked = False
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Unchecks the boxes in one named Panel, or in every Panel on the form for "ALL".
    ''' </summary>
    Public Sub clearcheckboxes(ByVal frm As Form, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim ctrls1 As System.Windows.Forms.Control
        Dim chk As CheckBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim chk1 As CheckBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is CheckBox Then
                            chk = ctrls1
                            chk.Checked = False
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is CheckBox Then
                            chk1 = ctrls2
                            chk1.Checked = False

                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Blanks each TextBox placed directly on the form. MaskedTextBox is not a TextBox subclass, so
    ''' masked boxes keep their text.
    ''' </summary>
    Public Sub cleattextboxes(ByVal frm As Form)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim txt As TextBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is TextBox Then
                txt = ctrls
                txt.Text = String.Empty
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Blanks every direct-child Label with no name filter, captions included.
    ''' </summary>
    Public Sub clearlables(ByVal frm As Form)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim lbl As Label
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is Label Then
                lbl = ctrls
                lbl.Text = String.Empty
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Blanks only the direct-child label whose Name equals LableName; if no label matches, nothing
    ''' changes.
    ''' </summary>
    Public Sub clearlables(ByVal frm As Form, ByVal LableName As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim lbl As Label
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is Label Then
                lbl = ctrls
                If lbl.Name = LableName Then
                    lbl.Text = String.Empty
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Blanks every Label in the named Panel, or in every Panel for "ALL".
    ''' </summary>
    Public Sub clearlablesPanel(ByVal frm As Form, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim ctrls1 As System.Windows.Forms.Control
        Dim lbl As Label
        Dim ctrls2 As System.Windows.Forms.Control
        Dim lbl1 As Label
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is Label Then
                            lbl = ctrls1
                            lbl.Text = String.Empty
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is Label Then
                            lbl1 = ctrls2
                            lbl1.Text = String.Empty
                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Blanks the label named labelname inside the named Panel; with "ALL", every Panel is searched
    ''' for that name.
    ''' </summary>
    Public Sub clearlablesPanel(ByVal frm As Form, ByVal pannel As String, ByVal labelname As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim ctrls1 As System.Windows.Forms.Control
        Dim lbl As Label
        Dim ctrls2 As System.Windows.Forms.Control
        Dim lbl1 As Label
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is Label Then
                            lbl = ctrls1
                            If lbl.Name = labelname Then
                                lbl.Text = String.Empty
                            End If
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is Label Then
                            lbl1 = ctrls2
                            If lbl1.Name = labelname Then
                                lbl1.Text = String.Empty
                            End If
                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Blanks every TextBox in the named Panel, or in every Panel for "ALL"; masked boxes are left
    ''' as they are.
    ''' </summary>
    Public Sub cleattextboxes(ByVal frm As Form, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim ctrls1 As System.Windows.Forms.Control
        Dim txt As TextBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim txt1 As TextBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is TextBox Then
                            txt = ctrls1
                            txt.Text = String.Empty
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is TextBox Then
                            txt1 = ctrls2
                            txt1.Text = String.Empty

                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
#End Region

#Region "Propergate"
    ''' <summary>
    ''' Each box is cleared before its lookup, so when the lookup fails (missing column, DBNull value,
    ''' no rows) the box is left blank instead of showing the previous record. The column name is the
    ''' control name without its first four characters.
    ''' </summary>
    Public Sub Propergatetextboxes(ByVal frm As Form, ByVal dt As DataTable)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim txt As TextBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is TextBox Then
                txt = ctrls
                columname = Mid(txt.Name, 5, Len(txt.Name))
                Try
                    txt.Clear()
                    ' For example, "txt_Name" reads column "Name". Only row 0 is read, so any
                    ' later rows in dt are ignored, and the Object value is converted to String
                    ' implicitly.
                    txt.Text = dt.Rows(0).Item(columname)
                Catch ex As Exception
                End Try
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Query version. The table lands in the shared dt field, the query itself runs outside the
    ''' Try, and each box then follows the same clear-then-fill rule.
    ''' </summary>
    Public Sub Propergatetextboxes(ByVal frm As Form, ByVal st_sql As String, ByVal st_connectionstring As String)
        dbtool.connectionstring = st_connectionstring
        dt = dbtool.dt(st_sql)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim txt As TextBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is TextBox Then
                txt = ctrls
                columname = Mid(txt.Name, 5, Len(txt.Name))
                Try
                    txt.Clear()
                    txt.Text = dt.Rows(0).Item(columname)
                Catch ex As Exception
                End Try
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Panel-scoped fill from a ready table, with the same clear-then-fill, swallow-on-failure
    ''' rule.
    ''' </summary>
    Public Sub Propergatetextboxes(ByVal frm As Form, ByVal dt As DataTable, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim ctrls1 As System.Windows.Forms.Control
        Dim txt As TextBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim txt1 As TextBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is TextBox Then
                            txt = ctrls1
                            columname = Mid(txt.Name, 5, Len(txt.Name))
                            Try
                                txt.Clear()
                                txt.Text = dt.Rows(0).Item(columname)
                            Catch ex As Exception
                            End Try
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is TextBox Then
                            txt1 = ctrls2
                            columname = Mid(txt1.Name, 5, Len(txt1.Name))
                            Try
                                txt1.Clear()
                                txt1.Text = dt.Rows(0).Item(columname)
                            Catch ex As Exception
                            End Try
                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Panel-scoped query fill with no Clear and no Try. The first box whose column is missing,
    ''' holds DBNull, or cannot be read because no rows came back raises to the caller, and the
    ''' boxes after it keep their old text.
    ''' </summary>
    Public Sub Propergatetextboxes(ByVal frm As Form, ByVal st_sql As String, ByVal st_connectionstring As String, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        dbtool.connectionstring = st_connectionstring
        dt = dbtool.dt(st_sql)
        Dim ctrls1 As System.Windows.Forms.Control
        Dim txt As TextBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim txt1 As TextBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is TextBox Then
                            txt = ctrls1
                            columname = Mid(txt.Name, 5, Len(txt.Name))
                            txt.Text = dt.Rows(0).Item(columname)

                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is TextBox Then
                            txt1 = ctrls2
                            columname = Mid(txt1.Name, 5, Len(txt1.Name))
                            txt1.Text = dt.Rows(0).Item(columname)

                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
#End Region

#Region "Form Array"
    Private Sub builddataarraynow()
        Dim i As Integer = 0
        Dim arraylcount As Integer = 0
        For i = 1 To arraylistcounter
            builddataarray.Add("@" & returnarrayShortName(i - 1))
            ' arraylcount+1 skips the control name and takes its value; arraylcount then advances
            ' by 2 for each control.
            builddataarray.Add(returnarray(arraylcount + 1))
            arraylcount = arraylcount + 2
            builddataarraycounter = builddataarraycounter + 1
        Next
    End Sub
    ''' <summary>
    ''' Rebuilt from the collected lists on every read, and cleared first so that repeated reads do
    ''' not duplicate entries. The same list object is returned each time, so a reference kept from
    ''' an earlier read changes on the next read.
    ''' </summary>
    Public ReadOnly Property DataArray() As ArrayList
        Get
            builddataarray.Clear()
            builddataarraycounter = 0
            If arraylistcounter >= 1 Then
                builddataarraynow()
            End If
            Return builddataarray
        End Get
    End Property
    ''' <summary>
    ''' Number of pairs built by the last DataArray read, not by the collectors; read DataArray
    ''' first, or this count may be out of date.
    ''' </summary>
    Public ReadOnly Property DataArrayCounter() As Integer
        Get
            Return builddataarraycounter
        End Get
    End Property
    ''' <summary>
    ''' The live collected list, alternating control name and value, so its Count is twice
    ''' FormArrayCounter.
    ''' </summary>
    Public ReadOnly Property FormArray() As ArrayList
        Get
            Return returnarray
        End Get
    End Property
    ''' <summary>
    ''' Number of controls collected since the last clearformarraylist call.
    ''' </summary>
    Public ReadOnly Property FormArrayCounter() As Integer
        Get
            Return arraylistcounter
        End Get
    End Property
    ''' <summary>
    ''' Column names in collection order, each being the control name from character 5 on.
    ''' </summary>
    Public ReadOnly Property ArrayShortName() As ArrayList
        Get
            Return returnarrayShortName
        End Get
    End Property
    ''' <summary>
    ''' Call this before collecting a new record, since every collector appends. The built DataArray
    ''' list is not cleared here, but it is rebuilt from the emptied lists on its next read.
    ''' </summary>
    Public Sub clearformarraylist()
        arraylistcounter = 0
        returnarray.Clear()
        returnarrayShortName.Clear()
    End Sub
    ''' <summary>
    ''' Appends each direct-child TextBox as its short name, then its name and Text. An empty box
    ''' contributes "" rather than Nothing.
    ''' </summary>
    Public Sub getalltextboxvalues(ByVal frm As Form)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim txt As TextBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is TextBox Then
                txt = ctrls
                columname = Mid(txt.Name, 5, Len(txt.Name))
                returnarrayShortName.Add(columname)
                returnarray.Add(txt.Name)
                returnarray.Add(txt.Text)
                arraylistcounter = arraylistcounter + 1
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Appends each direct-child combo's SelectedValue, which is Nothing when no item is selected.
    ''' That Nothing is stored as it is and passes through to DataArray.
    ''' </summary>
    Public Sub getallcomboboxvalues(ByVal frm As Form)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim cmb As ComboBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is ComboBox Then
                cmb = ctrls
                columname = Mid(cmb.Name, 5, Len(cmb.Name))
                returnarrayShortName.Add(columname)
                returnarray.Add(cmb.Name)
                returnarray.Add(cmb.SelectedValue)
                arraylistcounter = arraylistcounter + 1
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Panel-scoped combo collector that adds the same three entries per combo, in the order the
    ''' panels and their controls are listed.
    ''' </summary>
    Public Sub getallcomboboxvalues(ByVal frm As Form, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim ctrls1 As System.Windows.Forms.Control
        Dim cmb As ComboBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim cmb1 As ComboBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is ComboBox Then
                            cmb = ctrls1
                            columname = Mid(cmb.Name, 5, Len(cmb.Name))
                            returnarrayShortName.Add(columname)
                            returnarray.Add(cmb.Name)
                            returnarray.Add(cmb.SelectedValue)
                            arraylistcounter = arraylistcounter + 1
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is ComboBox Then
                            cmb1 = ctrls2
                            columname = Mid(cmb1.Name, 5, Len(cmb1.Name))
                            returnarrayShortName.Add(columname)
                            returnarray.Add(cmb1.Name)
                            returnarray.Add(cmb1.SelectedValue)
                            arraylistcounter = arraylistcounter + 1
                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Panel-scoped text box collector that adds short name, name and Text per box, appending to
    ''' whatever is already collected.
    ''' </summary>
    Public Sub getalltextboxvalues(ByVal frm As Form, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim columname As String = ""
        Dim ctrls1 As System.Windows.Forms.Control
        Dim txt As TextBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim txt1 As TextBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is TextBox Then
                            txt = ctrls1
                            columname = Mid(txt.Name, 5, Len(txt.Name))
                            returnarrayShortName.Add(columname)
                            returnarray.Add(txt.Name)
                            returnarray.Add(txt.Text)
                            arraylistcounter = arraylistcounter + 1
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is TextBox Then
                            txt1 = ctrls2
                            columname = Mid(txt1.Name, 5, Len(txt1.Name))
                            returnarrayShortName.Add(columname)
                            returnarray.Add(txt1.Name)
                            returnarray.Add(txt1.Text)
                            arraylistcounter = arraylistcounter + 1
                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
#End Region

#Region "Disable Buttons"
    ''' <summary>
    ''' Copies buttonenabled into Enabled on every direct-child Button, so True enables them.
    ''' </summary>
    Public Sub disablebutton(ByVal frm As Form, ByVal buttonenabled As Boolean)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim btn As Button
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is Button Then
                btn = ctrls
                btn.Enabled = buttonenabled
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Changes only the direct-child button whose Name equals buttonname; if none matches, nothing
    ''' changes.
    ''' </summary>
    Public Sub disablebutton(ByVal frm As Form, ByVal buttonenabled As Boolean, ByVal buttonname As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim btn As Button
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is Button Then
                btn = ctrls
                If btn.Name = buttonname Then
                    btn.Enabled = buttonenabled
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Sets Enabled on every Button in the named Panel, or in every Panel for "ALL".
    ''' </summary>
    Public Sub disablebuttonpannel(ByVal frm As Form, ByVal buttonenabled As Boolean, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim ctrls1 As System.Windows.Forms.Control
        Dim btn As Button
        Dim ctrls2 As System.Windows.Forms.Control
        Dim btn1 As Button
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is Button Then
                            btn = ctrls1
                            btn.Enabled = buttonenabled
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is Button Then
                            btn1 = ctrls2
                            btn1.Enabled = buttonenabled

                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Sets Enabled only on the button named buttonname inside the named Panel; with "ALL", every
    ''' Panel is checked for that name.
    ''' </summary>
    Public Sub disablebuttonpannel(ByVal frm As Form, ByVal buttonenabled As Boolean, ByVal pannel As String, ByVal buttonname As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim ctrls1 As System.Windows.Forms.Control
        Dim btn As Button
        Dim ctrls2 As System.Windows.Forms.Control
        Dim btn1 As Button
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is Button Then
                            btn = ctrls1
                            If btn.Name = buttonname Then
                                btn.Enabled = buttonenabled
                            End If
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is Button Then
                            btn1 = ctrls2
                            If btn1.Name = buttonname Then
                                btn1.Enabled = buttonenabled
                            End If
                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
#End Region
#Region "disabletextbox"
    ''' <summary>
    ''' Copies textboxenabled into Enabled on every direct-child TextBox; masked boxes are not
    ''' TextBox instances and are not affected.
    ''' </summary>
    Public Sub disabletextbox(ByVal frm As Form, ByVal textboxenabled As Boolean)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim txt As TextBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is TextBox Then
                txt = ctrls
                txt.Enabled = textboxenabled
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Changes only the direct-child text box whose Name equals textboxname.
    ''' </summary>
    Public Sub disabletextbox(ByVal frm As Form, ByVal textboxenabled As Boolean, ByVal textboxname As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim txt As TextBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is TextBox Then
                txt = ctrls
                If txt.Name = textboxname Then
                    txt.Enabled = textboxenabled
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Sets Enabled on every TextBox in the named Panel, or in every Panel for "ALL".
    ''' </summary>
    Public Sub disabletextboxpannel(ByVal frm As Form, ByVal textboxenabled As Boolean, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim ctrls1 As System.Windows.Forms.Control
        Dim txt As TextBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim txt1 As TextBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is TextBox Then
                            txt = ctrls1
                            txt.Enabled = textboxenabled
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is TextBox Then
                            txt1 = ctrls2
                            txt1.Enabled = textboxenabled

                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Sets Enabled only on the text box named textboxname inside the named Panel; with "ALL",
    ''' every Panel is checked for that name.
    ''' </summary>
    Public Sub disabletextboxpannel(ByVal frm As Form, ByVal textboxenabled As Boolean, ByVal pannel As String, ByVal textboxname As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim ctrls1 As System.Windows.Forms.Control
        Dim txt As TextBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim txt1 As TextBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is TextBox Then
                            txt = ctrls1
                            If txt.Name = textboxname Then
                                txt.Enabled = textboxenabled
                            End If
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is TextBox Then
                            txt1 = ctrls2
                            If txt1.Name = textboxname Then
                                txt1.Enabled = textboxenabled
                            End If
                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
#End Region

#Region "combobox"
    ''' <summary>
    ''' Copies combostatus into Enabled on every direct-child ComboBox, so True enables them.
    ''' </summary>
    Public Sub disablecombos(ByVal frm As Form, ByVal combostatus As Boolean)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim cmb As ComboBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is ComboBox Then
                cmb = ctrls
                cmb.Enabled = combostatus
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Changes only the direct-child combo whose Name equals comboname.
    ''' </summary>
    Public Sub disablecombos(ByVal frm As Form, ByVal combostatus As Boolean, ByVal comboname As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim cmb As ComboBox
        For Each ctrls In frm.Controls
            If TypeOf ctrls Is ComboBox Then
                cmb = ctrls
                If cmb.Name = comboname Then
                    cmb.Enabled = combostatus
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Sets Enabled on every ComboBox in the named Panel, or in every Panel for "ALL".
    ''' </summary>
    Public Sub disablecombospannel(ByVal frm As Form, ByVal combostatus As Boolean, ByVal pannel As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim ctrls1 As System.Windows.Forms.Control
        Dim cmb As ComboBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim cmb1 As ComboBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is ComboBox Then
                            cmb = ctrls1
                            cmb.Enabled = combostatus

                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is ComboBox Then
                            cmb1 = ctrls2
                            cmb1.Enabled = combostatus

                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
    ''' <summary>
    ''' Sets Enabled only on the combo named comboname inside the named Panel; with "ALL", every
    ''' Panel is checked for that name.
    ''' </summary>
    Public Sub disablecombospannel(ByVal frm As Form, ByVal combostatus As Boolean, ByVal pannel As String, ByVal comboname As String)
        Dim ctrls As System.Windows.Forms.Control = New System.Windows.Forms.Control()
        Dim ctrls1 As System.Windows.Forms.Control
        Dim cmb As ComboBox
        Dim ctrls2 As System.Windows.Forms.Control
        Dim cmb1 As ComboBox
        For Each ctrls In frm.Controls
            If ctrls.Name = pannel Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls1 In ctrls.Controls
                        If TypeOf ctrls1 Is ComboBox Then
                            cmb = ctrls1
                            If cmb.Name = comboname Then
                                cmb.Enabled = combostatus
                            End If
                        End If
                    Next ctrls1
                End If
            ElseIf UCase(pannel) = "ALL" Then
                If TypeOf ctrls Is Panel Then
                    For Each ctrls2 In ctrls.Controls
                        If TypeOf ctrls2 Is ComboBox Then
                            cmb1 = ctrls2
                            If cmb1.Name = comboname Then
                                cmb1.Enabled = combostatus
                            End If
                        End If
                    Next ctrls2
                End If
            End If
        Next ctrls
    End Sub
#End Region

#Region "DisplaySingtextBox"
    ''' <summary>
    ''' Copies the value that row 0 holds under the column key tablename into tbox. There is no Try,
    ''' so an empty table, a missing column or a DBNull value raises to the caller.
    ''' </summary>
    Public Sub DisplaySingtextBox(ByVal tbox As TextBox, ByVal dt As DataTable, ByVal tablename As String)
        tbox.Text = dt.Rows(0).Item(tablename)
    End Sub

#End Region
End Class
