' Runs one stored procedure, keeping the connection string, the procedure name and every parameter
' queue in shared GlobalItems state, so all instances see and change the same values. Callers set
' the connection string and procedure name, queue inputs with addparam and outputs and return
' values with outparam and returnparam, then call execurestoreprocedure. That call builds the
' command, runs it, collects the values and empties the queues. Each queued parameter takes four
' consecutive list slots, and a matching counter records how many were queued, so the two must
' stay in step.
Imports System.Data.SqlClient
Public Class StoredProcedures
    Implements StoredProceduresInterface

    ''' <summary>
    ''' The value lives in GlobalItems, not in the instance, so setting it on one object changes it
    ''' for every object.
    ''' </summary>
    Public Property connectionstring() As String Implements StoredProceduresInterface.connectionstring
        Get
            Return GlobalItems.intervalconnectionstring

        End Get
        Set(ByVal Value As String)
            GlobalItems.intervalconnectionstring = Value
        End Set
    End Property

    Public Property StoreProcedureName() As String Implements StoredProceduresInterface.StoreProcedureName
        Get
            Return GlobalItems.m_Storeprocedurename
        End Get
        Set(ByVal Value As String)
            GlobalItems.m_Storeprocedurename = Value
        End Set
    End Property

    Public Sub addparam(ByVal ParameterName As String, ByVal sqltype As System.Data.SqlDbType, ByVal length As Long, ByVal svalue As Object) Implements StoredProceduresInterface.addparam
        GlobalItems.setstorparramiter.Add(ParameterName)
        GlobalItems.setstorparramiter.Add(sqltype)
        GlobalItems.setstorparramiter.Add(svalue)
        GlobalItems.setstorparramiter.Add(length)
        ' This counter bounds the loop in execurestoreprocedure, so adding slots without bumping
        ' it, or the reverse, shifts every later read.
        GlobalItems.lo_storeparam += 1
    End Sub

    Public Sub outparam(ByVal ParameterName As String, ByVal sqltype As System.Data.SqlDbType, ByVal length As Long) Implements StoredProceduresInterface.outparam
        ' Slot 2 gets a zero placeholder only to keep the four-slot layout; it is never copied
        ' onto the parameter.
        Dim svalue As Long = 0

        GlobalItems.setstoreparameterout.Add(ParameterName)
        GlobalItems.setstoreparameterout.Add(sqltype)
        GlobalItems.setstoreparameterout.Add(svalue)
        GlobalItems.setstoreparameterout.Add(length)
        GlobalItems.lo_storeparamout += 1
    End Sub

    ''' <summary>
    ''' Uses the same four-slot layout as outparam; these entries become ReturnValue parameters, and
    ''' their results come first in the returned list.
    ''' </summary>
    Public Sub returnparam(ByVal ParameterName As String, ByVal sqltype As System.Data.SqlDbType, ByVal length As Long) Implements StoredProceduresInterface.returnparam
        Dim svalue As Long = 0

        GlobalItems.setstoreparameterret.Add(ParameterName)
        GlobalItems.setstoreparameterret.Add(sqltype)
        GlobalItems.setstoreparameterret.Add(svalue)
        GlobalItems.setstoreparameterret.Add(length)
        GlobalItems.lo_storeparamret += 1
    End Sub

    ''' <summary>
    ''' Runs the named procedure with every queued parameter. The result holds each return value, then
    ''' each output parameter's value, in the order they were queued. If the connection check fails,
    ''' nothing runs and the result holds only bo_ok, which is False. Either way, and when the call
    ''' raises, the queued parameters are cleared and the connection is closed.
    ''' </summary>
    Public Function execurestoreprocedure() As System.Collections.ArrayList Implements StoredProceduresInterface.execurestoreprocedure
        Dim Return_SArray As New ArrayList
        Dim cmd As SqlCommand = Nothing
        Dim iParam As Long = 0
        Dim oParam As Long = 0
        Dim rParam As Long = 0

        ' The arrays run from 0 to the count, but the loops fill and read only 1 to the count, so
        ' slot 0 stays Nothing.
        Dim param(0 To GlobalItems.lo_storeparam) As SqlParameter ' defines a sqlparameter of dimension lo_storeparam
        Dim outparam(0 To GlobalItems.lo_storeparamout) As SqlParameter
        Dim returnparam(0 To GlobalItems.lo_storeparamret) As SqlParameter

        ' PASSED PARAMETERS ----------------------------
        Dim pm_startingparam As Long = 0 'Passed variables

        'OUT PARAMETERS ------------------------------
        Dim o_po As Long = 0  'out variables

        ' RETURN PARAMETERS
        Dim re_po As Long = 0 'return variables

        Dim pt As Long = 0

        ''-----------------------PASSED PARAMETER STRUCTURE
        ' Each parameter takes 4 positions, the next parameter starts 4 positions further on
        ' PASS PARAMETER STARTING POSITION 0 PARAMETER AT    0  = PARAMETERNAME
        '                                                    1  = PARAMETERTYPE
        '                                                    2  = PARAMETER VALUE
        '                                                    3  = length

        '-------------------------OUT / RETURN PARAMETER STRUCTURE-----------------------------
        'OUT PASS PARAMETER STARTING POSITION 0 PARAMETER AT    0  = PARAMETERNAME
        '                                                    1  = PARAMETERTYPE
        '                                                    2  = 0
        '                                                    3  = length (how long string is)

        GlobalItems.opensqlconnection()
        If GlobalItems.bo_ok = False Then
            GlobalItems.clearstoreprocedureparamiters()
            GlobalItems.clearstoreprocedureparamitersout()
            GlobalItems.clearstoreprocedureparamitersret()

            Return_SArray.Add(GlobalItems.bo_ok)

            Return Return_SArray
        End If
        Dim reader As SqlDataReader = Nothing
        Try
            cmd = GlobalItems.conn.CreateCommand
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = GlobalItems.m_Storeprocedurename

            pt = 0

            For iParam = 1 To GlobalItems.lo_storeparam
                pt = pm_startingparam
                ' A queued length of 0 adds the parameter with no size; any other length, such as
                ' 50 for an NVarChar, is passed as the size.
                Select Case GlobalItems.setstorparramiter.Item(pt + 3)

                    Case = 0

                        param(iParam) = cmd.Parameters.Add(GlobalItems.setstorparramiter.Item(pt), GlobalItems.setstorparramiter.Item(pt + 1))
                    Case Else


                        param(iParam) = cmd.Parameters.Add(GlobalItems.setstorparramiter.Item(pt), GlobalItems.setstorparramiter.Item(pt + 1), GlobalItems.setstorparramiter.Item(pt + 3))

                End Select

                param(iParam).Direction = ParameterDirection.Input
                ' pm_startingparam has not moved yet, so this reads slot 2 of the same group whose
                ' name and type were just used.
                param(iParam).Value = GlobalItems.setstorparramiter.Item(pm_startingparam + 2)
                pm_startingparam += 4
            Next
            '---------------------------------OUT -------------------
            pt = 0
            For oParam = 1 To GlobalItems.lo_storeparamout

                pt = o_po
                Select Case GlobalItems.setstoreparameterout.Item(pt + 3)

                    Case = 0

                        outparam(oParam) = cmd.Parameters.Add(GlobalItems.setstoreparameterout.Item(pt), GlobalItems.setstoreparameterout.Item(pt + 1))
                    Case Else


                        outparam(oParam) = cmd.Parameters.Add(GlobalItems.setstoreparameterout.Item(pt), GlobalItems.setstoreparameterout.Item(pt + 1), GlobalItems.setstoreparameterout.Item(pt + 3))

                End Select


                outparam(oParam).Direction = ParameterDirection.Output
                o_po = o_po + 4
            Next

            '-----------------------------RETURN----------------------------
            pt = 0
            For rParam = 1 To GlobalItems.lo_storeparamret
                pt = re_po
                Select Case GlobalItems.setstoreparameterret.Item(pt + 3)

                    Case = 0

                        returnparam(rParam) = cmd.Parameters.Add(GlobalItems.setstoreparameterret.Item(pt), GlobalItems.setstoreparameterret.Item(pt + 1))
                    Case Else


                        returnparam(rParam) = cmd.Parameters.Add(GlobalItems.setstoreparameterret.Item(pt), GlobalItems.setstoreparameterret.Item(pt + 1), GlobalItems.setstoreparameterret.Item(pt + 3))

                End Select

                returnparam(rParam).Direction = ParameterDirection.ReturnValue

                re_po = re_po + 4
            Next

            ' The rows are read and discarded; output and return values are only filled in once
            ' the reader is closed, so the close must come before they are read.
            reader = cmd.ExecuteReader

            Do While reader.Read

            Loop
            reader.Close()

            re_po = 0
            pt = 0


            For rParam = 1 To GlobalItems.lo_storeparamret

                pt = re_po
                ' Return values are looked up by their queued name in the command's parameter
                ' collection, while outputs below come from the array.
                Return_SArray.Add(cmd.Parameters.Item(GlobalItems.setstoreparameterret.Item(pt)).Value)
                re_po += 4

            Next
            ' Outputs follow the return values, so with one return value and two outputs the list
            ' holds the return value at index 0 and the outputs at 1 and 2, in queue order.
            For oParam = 1 To GlobalItems.lo_storeparamout
                Return_SArray.Add(outparam(oParam).Value)
            Next
        Finally
            ' With no Catch, a database error still reaches the caller, but only after this
            ' cleanup has emptied every queue for the next call.
            If reader IsNot Nothing Then reader.Close()
            GlobalItems.closesqlconnection()
            GlobalItems.clearstoreprocedureparamiters()
            GlobalItems.clearstoreprocedureparamitersout()
            GlobalItems.clearstoreprocedureparamitersret()
        End Try


        Return Return_SArray
    End Function

End Class
