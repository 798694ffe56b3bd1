''' <summary>
''' Shared state behind StoredProcedures: the connection, the procedure name and the three queues of
''' parameters, each four entries a parameter, with its counter.
''' </summary>
Module GlobalItems

    Public intervalconnectionstring As String = ""
    Public m_Storeprocedurename As String = ""
    Public setstorparramiter As New ArrayList
    Public setstoreparameterout As New ArrayList
    Public setstoreparameterret As New ArrayList
    Public lo_storeparam As Long = 0
    Public lo_storeparamout As Long = 0
    Public lo_storeparamret As Long = 0
    Public conn As SqlConnection
    ''' <summary>
    ''' True when the last opensqlconnection opened conn.
    ''' </summary>
    Public bo_ok As Boolean = False

    Public Sub opensqlconnection()
        Try
            conn = New SqlConnection(intervalconnectionstring)
            conn.Open()
            bo_ok = True
        Catch ex As Exception
            bo_ok = False
        End Try
    End Sub

    Public Sub closesqlconnection()
        conn.Close()
    End Sub

    Public Sub clearstoreprocedureparamiters()
        setstorparramiter.Clear()
        lo_storeparam = 0
    End Sub

    Public Sub clearstoreprocedureparamitersout()
        setstoreparameterout.Clear()
        lo_storeparamout = 0
    End Sub

    Public Sub clearstoreprocedureparamitersret()
        setstoreparameterret.Clear()
        lo_storeparamret = 0
    End Sub

End Module
