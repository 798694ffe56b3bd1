''' <summary>
''' Runs SQL text on connectionstring. The "@name", value pairs in injectarraylist go with the next
''' command that runs as its parameters, and are emptied once it has run.
''' </summary>
Public Class DatabaseTools
    Implements DataBaseToolInterface

    Public Property connectionstring() As String = "" Implements DataBaseToolInterface.connectionstring
    ''' <summary>
    ''' Flat pairs: each even index holds a parameter name and the next odd index its value.
    ''' </summary>
    Public Property injectarraylist() As New ArrayList Implements DataBaseToolInterface.injectarraylist
    ''' <summary>
    ''' Number of pairs in injectarraylist that are sent.
    ''' </summary>
    Public Property injectarraylistcounter() As Integer = 0 Implements DataBaseToolInterface.injectarraylistcounter

    Public Sub AddarrayValue(ByVal peramiter As String, ByVal value As Object) Implements DataBaseToolInterface.AddarrayValue
        injectarraylist.Add(peramiter)
        injectarraylist.Add(value)
        injectarraylistcounter += 1
    End Sub

    ''' <summary>
    ''' Empties the pairs without running anything. A new list is started, so a list handed in by the
    ''' caller is left as it was.
    ''' </summary>
    Public Sub ManualClearArray() Implements DataBaseToolInterface.ManualClearArray
        injectarraylist = New ArrayList
        injectarraylistcounter = 0
    End Sub

    ''' <summary>
    ''' Builds the command on an open connection with the injected pairs as its parameters, a Nothing
    ''' value as NULL, then empties the pairs.
    ''' </summary>
    Private Function buildcommand(ByVal conn As SqlConnection, ByVal st_sql As String) As SqlCommand
        Dim cmd As SqlCommand = conn.CreateCommand
        Dim i As Integer
        cmd.CommandText = st_sql
        For i = 0 To injectarraylistcounter - 1
            cmd.Parameters.AddWithValue(injectarraylist(2 * i), If(injectarraylist(2 * i + 1), DBNull.Value))
        Next
        ManualClearArray()
        Return cmd
    End Function

    Public Sub add_edit_record(ByVal st_sql As String) Implements DataBaseToolInterface.add_edit_record
        r_add_edit_record(st_sql, False)
    End Sub

    Public Sub execuresql(ByVal st_sql As String) Implements DataBaseToolInterface.execuresql
        r_add_edit_record(st_sql, False)
    End Sub

    ''' <summary>
    ''' With returnidoninsert, returns the identity of the row that st_sql inserted; otherwise the
    ''' number of rows affected.
    ''' </summary>
    Public Function r_add_edit_record(ByVal st_sql As String, Optional ByVal returnidoninsert As Boolean = True) As Integer Implements DataBaseToolInterface.r_add_edit_record
        Using conn As New SqlConnection(connectionstring)
            conn.Open()
            If returnidoninsert Then
                Return CInt(buildcommand(conn, st_sql & "; SELECT SCOPE_IDENTITY()").ExecuteScalar())
            End If
            Return buildcommand(conn, st_sql).ExecuteNonQuery()
        End Using
    End Function

    Public ReadOnly Property dt(ByVal st_sql As String) As DataTable Implements DataBaseToolInterface.dt
        Get
            Dim table As New DataTable
            Using conn As New SqlConnection(connectionstring)
                conn.Open()
                Dim adapter As New SqlDataAdapter(buildcommand(conn, st_sql))
                adapter.Fill(table)
            End Using
            Return table
        End Get
    End Property

    Public Function RecordCount(ByVal st_sql As String) As Integer Implements DataBaseToolInterface.RecordCount
        Return dt(st_sql).Rows.Count
    End Function

    ''' <summary>
    ''' Inserts at rnumber a row with rowvalue in the first column and message in the second, such as
    ''' a "Please select" entry at the top of a list.
    ''' </summary>
    Public Function addblankrow(ByVal dt As DataTable, ByVal message As String, ByVal rnumber As Integer, ByVal rowvalue As Object) As DataTable Implements DataBaseToolInterface.addblankrow
        Dim row As DataRow = dt.NewRow
        row(0) = rowvalue
        row(1) = message
        dt.Rows.InsertAt(row, rnumber)
        Return dt
    End Function

End Class
