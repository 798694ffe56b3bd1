''' <summary>
''' Contract for a stored-procedure runner: set the connection and procedure name, queue input,
''' output and return parameters, then run it and get the collected values back as a list.
''' </summary>
Public Interface StoredProceduresInterface

    Property connectionstring() As String
    Property StoreProcedureName() As String
    Sub addparam(ByVal ParameterName As String, ByVal sqltype As System.Data.SqlDbType, ByVal length As Long, ByVal svalue As Object)
    Sub outparam(ByVal ParameterName As String, ByVal sqltype As System.Data.SqlDbType, ByVal length As Long)
    Sub returnparam(ByVal ParameterName As String, ByVal sqltype As System.Data.SqlDbType, ByVal length As Long)
    Function execurestoreprocedure() As ArrayList


End Interface
