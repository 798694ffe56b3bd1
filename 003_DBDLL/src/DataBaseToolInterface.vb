' Declares a SQL helper contract: it takes statement text, queues named values through
' AddarrayValue along with a list and a counter, returns tables, record counts or an integer, and
' clears the queued values through ManualClearArray.
Imports System.Data.SqlClient

Public Interface DataBaseToolInterface


    Property connectionstring() As String
    Sub AddarrayValue(ByVal peramiter As String, ByVal value As Object)
    Property injectarraylistcounter() As Integer
    Property injectarraylist() As ArrayList

    Sub add_edit_record(ByVal st_sql As String)
    Function r_add_edit_record(ByVal st_sql As String, Optional ByVal returnidoninsert As Boolean = True) As Integer
    ReadOnly Property dt(ByVal st_sql As String) As DataTable
    Sub execuresql(ByVal st_sql As String)
    Function RecordCount(ByVal st_sql As String) As Integer
    Function addblankrow(ByVal dt As DataTable, ByVal message As String, ByVal rnumber As Integer, ByVal rowvalue As Object) As DataTable
    Sub ManualClearArray()

End Interface
