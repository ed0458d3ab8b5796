' Wraps SQL Server access in a nested class that builds a connection from a four-part delimited
' string, then either fills a DataSet from a query or runs a non-query command. ReturnDataset and
' ExecuteSql both store the caller's string in ServerConnection, call OpenConnection to parse it
' and open a new connection, and close and dispose that connection before returning. Failures are
' caught rather than thrown: the methods return Nothing or -1 and leave the message in
' ErrorMessage with IsError set. Each public call first clears the error state, so IsError and
' ErrorMessage describe only the most recent call on that instance.
Imports System.Data.SqlClient

Public Class Library


    Public Class _Sql

        ''' <summary>
        ''' The error flag and message are reset by ClearError at the start of each operation and
        ''' filled by SetError from the message of a caught exception.
        ''' </summary>
        Private bIsErrorSql As Boolean
        Private sErrorMessageSql As String
        ''' <summary>
        ''' Set by ReturnDataset to the row count of the first result table, or -1 on failure;
        ''' ExecuteSql leaves it unchanged and returns its own count.
        ''' </summary>
        Private lRecordCount As Long
        ''' <summary>
        ''' Not a standard connection string but server, database, user and password joined by one
        ''' delimiter; overwritten by each public call with the string it is given.
        ''' </summary>
        Private sSqlServerConnection As String

        Public Property IsError() As Boolean
            Get
                IsError = bIsErrorSql
            End Get
            Set(value As Boolean)
                bIsErrorSql = value
            End Set
        End Property

        Public Property ErrorMessage() As String
            Get
                ErrorMessage = sErrorMessageSql
            End Get
            Set(value As String)
                sErrorMessageSql = value
            End Set
        End Property

        ''' <summary>
        ''' The Boolean result is Nothing, which converts to False; callers ignore it.
        ''' </summary>
        Private Function ClearError() As Boolean
            bIsErrorSql = False
            sErrorMessageSql = ""
            ClearError = Nothing
        End Function

        Private Function SetError(ByVal pErrorMessage As String) As Boolean
            bIsErrorSql = True
            sErrorMessageSql = pErrorMessage
            SetError = Nothing
        End Function

        Public Property RecordCount() As Long
            Get
                RecordCount = lRecordCount
            End Get
            Set(value As Long)
                lRecordCount = value
            End Set
        End Property

        Public Property ServerConnection() As String
            Get
                ServerConnection = sSqlServerConnection
            End Get
            Set(value As String)
                sSqlServerConnection = value
            End Set
        End Property

        ''' <summary>
        ''' ExecuteSql turns each element into an input SqlParameter, using spName unchanged as the
        ''' parameter name.
        ''' </summary>
        Public Structure StoredProcedureParameters
            Dim spName As String
            Dim spType As System.Data.SqlDbType
            Dim spValue As Object
        End Structure

        ''' <summary>
        ''' Returns True once the connection is open, or False with the error state set; the
        ''' connection is passed ByRef and opened in place.
        ''' </summary>
        Private Function OpenConnection(ByRef pSqlConnection As System.Data.SqlClient.SqlConnection) As Boolean

            ClearError()
            Dim sParams() As String = Nothing
            Dim bHasParams As Boolean = False
            Dim iParams As Byte
            Dim bReturn As Boolean
            Dim sConnectionString As String = Me.sSqlServerConnection

            Dim sDatabase As String = String.Empty
            Dim sTemp As String = String.Empty
            Dim sUser As String = String.Empty
            Dim sPass As String = String.Empty

            bHasParams = False

            Try

                If sConnectionString.Length = 0 Then
                    Throw New Exception("No connection string specified")
                End If

                ' The first delimiter found in the order comma, semicolon, hash, pipe, tilde
                ' decides the split, so "srv;db;usr;p,w" is split on the comma into two parts and
                ' is rejected as invalid.
                If Microsoft.VisualBasic.InStr(1, sConnectionString, ",") > 0 Then
                    sParams = Microsoft.VisualBasic.Split(sConnectionString, ",")
                ElseIf Microsoft.VisualBasic.InStr(1, sConnectionString, ";") > 0 Then
                    sParams = Microsoft.VisualBasic.Split(sConnectionString, ";")
                ElseIf Microsoft.VisualBasic.InStr(1, sConnectionString, "#") > 0 Then
                    sParams = Microsoft.VisualBasic.Split(sConnectionString, "#")
                ElseIf Microsoft.VisualBasic.InStr(1, sConnectionString, "|") > 0 Then
                    sParams = Microsoft.VisualBasic.Split(sConnectionString, "|")
                ElseIf Microsoft.VisualBasic.InStr(1, sConnectionString, "~") > 0 Then
                    sParams = Microsoft.VisualBasic.Split(sConnectionString, "~")
                End If

                ' If none of the delimiters occurs, sParams is still Nothing and reading Length
                ' throws, which the general Catch records as the error message.
                iParams = sParams.Length

                ' Only the first four parts are used; with "srv,db,usr,pw,x" the fifth part is
                ' ignored.
                If iParams >= 4 Then
                    bHasParams = True
                End If

                If bHasParams = False Then
                    Throw New Exception("Invalid connection string")
                End If

                ' Trimming lets "srv, db, usr, pw" work with spaces after the delimiters.
                sTemp = sParams(0).Trim
                sDatabase = sParams(1).Trim
                sUser = sParams(2).Trim
                sPass = sParams(3).Trim

                ' For "srv,db,usr,pw" this produces "Server=srv; Initial Catalog=db; User ID=usr;
                ' Password=pw".
                sConnectionString = "Server=" & sTemp & "; " & _
                                    "Initial Catalog=" & sDatabase & "; " & _
                                    "User ID=" & sUser & "; " & _
                                    "Password=" & sPass

                ' Both callers pass a newly created connection, so it is always closed here and
                ' always receives the built string.
                If pSqlConnection.State = ConnectionState.Closed Then
                    pSqlConnection.ConnectionString = sConnectionString
                    pSqlConnection.Open()
                End If
                bReturn = True

            Catch sql_exc As SqlClient.SqlException
                SetError(sql_exc.Message)
                bReturn = False
            Catch exc As Exception
                SetError(exc.Message)
                bReturn = False
            End Try
            OpenConnection = bReturn

        End Function

        ''' <summary>
        ''' Returns the filled DataSet with RecordCount set to the first table's row count, or
        ''' Nothing with RecordCount -1 and the error state set.
        ''' </summary>
        Function ReturnDataset(ByVal pSqlStatement As String, ByVal pConnectionString As String, Optional ByVal pTimeout As Long = 120) _
            As DataSet

            ClearError()
            Dim bResult As Boolean
            Dim cmd As SqlClient.SqlCommand
            Dim oConnection As New SqlClient.SqlConnection
            Dim ds As New DataSet
            Dim da As SqlClient.SqlDataAdapter

            Me.sSqlServerConnection = pConnectionString

            'get the database connection
            bResult = OpenConnection(oConnection)

            'if there is a database connection then read the data
            If bResult Then

                Try

                    ' Reset to 0 before the fill, so a failure before the count is read still
                    ' moves on to -1 in the Catch.
                    Me.lRecordCount = 0

                    da = New SqlClient.SqlDataAdapter(pSqlStatement, oConnection)
                    ' A separate command replaces the adapter's select command so that the timeout
                    ' can be set on it.
                    cmd = New SqlClient.SqlCommand(pSqlStatement, oConnection)
                    cmd.CommandTimeout = pTimeout
                    da.SelectCommand = cmd
                    ' A statement that returns no result set leaves ds with no tables, so reading
                    ' Tables(0) throws and the call ends with Nothing and RecordCount -1.
                    da.Fill(ds)

                    Try
                        da.Dispose()
                    Catch sqlEx As SqlException
                    Catch ex As Exception
                    End Try

                    'set the record count
                    Me.lRecordCount = ds.Tables(0).Rows.Count

                    ' The return value is taken before the Finally block runs, so setting ds to
                    ' Nothing there does not change what the caller receives.
                    Return ds

                Catch sql_exc As SqlClient.SqlException
                    SetError(sql_exc.Message)
                    lRecordCount = -1
                    Return Nothing
                Catch exc As Exception
                    SetError(exc.Message)
                    lRecordCount = -1
                    Return Nothing
                Finally

                    ' Each Dispose has its own Try so that a failure in one does not skip the
                    ' rest; cmd.Connection is the same object as oConnection.
                    oConnection.Close()
                    Try
                        oConnection.Dispose()
                    Catch sqlEx As SqlException
                    Catch ex As Exception
                    End Try

                    Try
                        da.Dispose()
                    Catch sqlEx As SqlException
                    Catch ex As Exception
                    End Try

                    Try
                        cmd.Connection.Dispose()
                    Catch sqlEx As SqlException
                    Catch ex As Exception
                    End Try

                    Try
                        ds.Dispose()
                    Catch sqlEx As SqlException
                    Catch ex As Exception
                    End Try

                    oConnection = Nothing
                    da = Nothing
                    cmd = Nothing
                    ds = Nothing

                End Try

            End If

            ' Reached only when OpenConnection failed, because every path inside the If returns.
            ' In that case da and cmd were never created, so their Dispose calls throw and the
            ' empty Catch blocks swallow the exception.
            oConnection.Close()

            Try
                oConnection.Dispose()
            Catch sqlEx As SqlException
            Catch ex As Exception
            End Try

            Try
                da.Dispose()
            Catch sqlEx As SqlException
            Catch ex As Exception
            End Try

            Try
                cmd.Connection.Dispose()
            Catch sqlEx As SqlException
            Catch ex As Exception
            End Try

            Try
                ds.Dispose()
            Catch sqlEx As SqlException
            Catch ex As Exception
            End Try

            oConnection = Nothing
            da = Nothing
            cmd = Nothing
            ds = Nothing

            ' Marks the failed open for callers that check RecordCount instead of IsError.
            Me.lRecordCount = -1
            Return Nothing

        End Function

        ''' <summary>
        ''' Returns the affected-row count from ExecuteNonQuery, or -1 with the error state set.
        ''' </summary>
        Function ExecuteSql(ByVal pSqlStatement As String, ByVal pConnectionString As String, _
        Optional ByVal pParameters() As StoredProcedureParameters = Nothing, _
        Optional ByVal pCommandType As CommandType = CommandType.Text, _
        Optional ByVal pTimeout As Long = 120) As Long

            ClearError()
            Dim bResult As Boolean
            Dim oConnection As New SqlClient.SqlConnection
            Dim cmd As New SqlClient.SqlCommand
            Dim lRecords As Long

            Me.sSqlServerConnection = pConnectionString

            ' Set the Command settings so the command can
            ' be executed against the connection's database.

            'get the database connection
            bResult = OpenConnection(oConnection)

            'if there is a database connection then read the data
            If bResult Then

                Try

                    With cmd
                        .CommandText = pSqlStatement
                        .Connection = oConnection

                        ' Passing any parameter array, including an empty one, forces
                        ' StoredProcedure and overrides pCommandType, so the text is then treated
                        ' as a procedure name.
                        If pParameters Is Nothing Then
                            .CommandType = pCommandType
                        Else
                            .CommandType = CommandType.StoredProcedure
                        End If

                        .CommandTimeout = pTimeout

                    End With

                    ' The Execute method is used for action
                    ' queries, which do not return data.
                    If pParameters IsNot Nothing Then

                        Dim p As SqlClient.SqlParameter

                        ' An empty array has UBound -1, so no parameters are added and the command
                        ' still runs as a procedure.
                        For iCount As Integer = LBound(pParameters) To UBound(pParameters)
                            p = New SqlClient.SqlParameter
                            With p
                                .SqlDbType = pParameters(iCount).spType
                                .Value = pParameters(iCount).spValue
                                .Direction = ParameterDirection.Input
                                .ParameterName = pParameters(iCount).spName
                            End With

                            cmd.Parameters.Add(p)
                        Next

                        p = Nothing
                    End If

                    ' ExecuteNonQuery also returns -1 for statements that affect no counted rows,
                    ' which matches the failure value; IsError tells the two apart.
                    lRecords = cmd.ExecuteNonQuery()
                    Return lRecords

                Catch sql_exc As SqlClient.SqlException
                    SetError(sql_exc.Message)
                    Return -1
                Catch exc As Exception
                    SetError(exc.Message)
                    Return -1
                Finally

                    oConnection.Close()

                    Try
                        oConnection.Dispose()
                    Catch sqlEx As SqlException
                    Catch ex As Exception
                    End Try

                    Try
                        cmd.Connection.Dispose()
                    Catch sqlEx As SqlException
                    Catch ex As Exception
                    End Try

                    oConnection = Nothing
                    cmd = Nothing

                End Try

            End If

            ' Reached only after a failed open; cmd.Connection was never assigned, so disposing it
            ' throws and the empty Catch swallows the exception.
            oConnection.Close()

            Try
                oConnection.Dispose()
            Catch sqlEx As SqlException
            Catch ex As Exception
            End Try

            Try
                cmd.Connection.Dispose()
            Catch sqlEx As SqlException
            Catch ex As Exception
            End Try

            oConnection = Nothing
            cmd = Nothing

            ' Signals that no connection could be opened; ErrorMessage holds the reason from
            ' OpenConnection.
            ExecuteSql = -1

        End Function
    End Class


End Class
