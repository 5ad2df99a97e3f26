' Runs SQL on one database: each call opens its own connection through getConnection and closes it.
Class classConnection
    Private dbName As String
    Private offline As Boolean

    Public Sub New(ByVal dbName As String, Optional ByVal offline As Boolean = False)
        Me.dbName = dbName
        Me.offline = offline
    End Sub

    ' Runs qry on a new connection and hands back what work makes of the command. A failure is logged
    ' (as an error when isError) and rethrown when rethrow, else Nothing is handed back.
    Private Function Run(ByVal qry As String, ByVal work As Func(Of DbCommand, Object), ByVal methodname As String,
                         Optional ByVal isError As Boolean = True, Optional ByVal trans As DbTransaction = Nothing,
                         Optional ByVal timeout As Integer = 30, Optional ByVal rethrow As Boolean = False) As Object
        Dim con As Object = Nothing
        If Not getConnection(dbName, con, offline) Then Return Nothing
        Try
            Using con
                Dim cmd As DbCommand = con.CreateCommand()
                cmd.CommandText = qry
                cmd.CommandTimeout = timeout
                cmd.Transaction = trans
                Return work(cmd)
            End Using
        Catch ex As Exception
            WriteErrorLog(ex.Message, isError, "classConnection", methodname)
            If rethrow Then Throw
            Return Nothing
        End Try
    End Function

    Public Function GetValueFromTbl(ByVal qry As String, Optional ByVal isError As Boolean = True,
                                    Optional ByVal trans As DbTransaction = Nothing, Optional ByVal timeout As Integer = 30) As Object
        Return Run(qry, Function(cmd) cmd.ExecuteScalar(), "GetValueFromTbl", isError, trans, timeout)
    End Function

    ' UHE: the exception stays unhandled and reaches the caller once it is logged.
    Public Sub ExecuteQryUHE(ByVal qry As String, Optional ByVal isError As Boolean = True)
        Run(qry, Function(cmd) cmd.ExecuteNonQuery(), "ExecuteQryUHE", isError, rethrow:=True)
    End Sub

    Public Function GetDataSet(ByVal qry As String) As DataSet
        Return Run(qry, Function(cmd)
                            Dim ds As New DataSet
                            Using reader = cmd.ExecuteReader()
                                Do Until reader.IsClosed
                                    ds.Tables.Add().Load(reader)
                                Loop
                            End Using
                            Return ds
                        End Function, "GetDataSet")
    End Function

    Public Function GetDataTable(ByVal qry As String, Optional ByVal trans As DbTransaction = Nothing) As DataTable
        Return Run(qry, Function(cmd)
                            Dim dt As New DataTable
                            Using reader = cmd.ExecuteReader()
                                dt.Load(reader)
                            End Using
                            Return dt
                        End Function, "GetDataTable", trans:=trans)
    End Function
End Class
