' Wraps ADO.NET access to one SQL Server database for running ad hoc SQL text and stored
' procedures, and also turns decimal amounts into Rupee/Paise words. Most query methods come in
' two kinds: one opens its own connection through GetCommandObject and releases it with
' DisposeCommandObject in a Finally block, and the other runs on a connection, transaction or
' command that the caller passes in. Every call writes to the same instance fields (command,
' adapter, data set, table, plus the last connection and transaction opened), so calls on one
' instance must not overlap. For a caller-managed transaction the order is GetCommandObject(True),
' then the overloads that take that command, then DisposeCommandObject(command, commit) to commit
' or roll back. Errors from every database method are rethrown as ApplicationException carrying
' the full text of the original exception.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Public Class NewDal
    Implements IDisposable

    ''' <summary>
    ''' Working objects shared by the query methods; each call replaces them, so a returned table or
    ''' data set stays valid only as a separate object reference.
    ''' </summary>
    Dim AdpDAL As SqlDataAdapter = New SqlDataAdapter()
    Dim DrDal As SqlDataReader
    Dim cmdDAL As New SqlCommand()
    Dim TblDAL As New DataTable()
    Dim RwDAL As DataRow
    Dim DsDAL As New DataSet
    ''' <summary>
    ''' Read from the appSettings key once, when the instance is constructed; GetCommandObject opens
    ''' every self-managed connection with it.
    ''' </summary>
    Dim strConnString As String = ConfigurationManager.AppSettings("DbConnectionStringMain")


    ''' <summary>
    ''' Hold the connection, command and transaction from the most recent GetCommandObject call;
    ''' each new call overwrites them.
    ''' </summary>
    Dim objConn As SqlConnection
    Dim objComm As SqlCommand
    Dim objTrans As SqlTransaction

#Region " Transaction Related Code"

    ''' <summary>
    ''' Opens a fresh connection with no transaction; the caller must release it with
    ''' DisposeCommandObject.
    ''' </summary>
    Public Function GetCommandObject() As SqlCommand
        Return GetCommandObject(False)
    End Function

    ''' <summary>
    ''' Opens a new connection, optionally starts a local transaction, and runs a SET statement so
    ''' that every later query on this connection reads uncommitted data. It returns the same
    ''' command, with a 600-second timeout and its text still set to that SET statement, so callers
    ''' overwrite CommandText.
    ''' </summary>
    Public Function GetCommandObject(ByVal openTrans As Boolean) As SqlCommand
        Try

            objConn = New SqlConnection(strConnString)
            objConn.Open()
            If openTrans = True Then objTrans = objConn.BeginTransaction()
            objComm = New SqlCommand()
            objComm.Connection = objConn
            objComm.CommandTimeout = 600
            objComm.CommandType = CommandType.Text
            objComm.CommandText = "SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED"
            ' SqlClient refuses to run a command on a connection with a pending local transaction
            ' unless the command is enlisted, so this must come before the ExecuteNonQuery below.
            If openTrans = True Then objComm.Transaction = objTrans
            objComm.ExecuteNonQuery()
            Return objComm
        Catch ex As Exception
            ' Rolls back only a transaction that is still bound to its connection, then closes the
            ' connection so a failed open leaves nothing behind.
            If openTrans AndAlso objTrans IsNot Nothing AndAlso objTrans.Connection IsNot Nothing Then objTrans.Rollback()
            If objConn IsNot Nothing Then objConn.Close()
            Throw New ApplicationException(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Closes and disposes the command and its connection without committing or rolling back; a
    ''' command with no connection is left untouched.
    ''' </summary>
    Public Sub DisposeCommandObject(ByRef oCommParam As SqlCommand)
        Try
            If Not IsNothing(oCommParam) Then
                If Not IsNothing(oCommParam.Connection) Then
                    oCommParam.Connection.Close()
                    oCommParam.Dispose()
                    oCommParam.Connection.Dispose()
                End If
            End If
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Commits or rolls back objTrans, the transaction from the last GetCommandObject(True) on this
    ''' instance, not the transaction attached to oCommParam, so the two must belong together. If no
    ''' transaction was opened, objTrans is Nothing and the call fails with a wrapped exception.
    ''' </summary>
    Public Sub DisposeCommandObject(ByRef oCommParam As SqlCommand, ByVal oCommitParam As Boolean)


        Try
            If Not IsNothing(oCommParam) Then

                If Not IsNothing(oCommParam.Connection) Then
                    If oCommitParam = True Then
                        objTrans.Commit()
                    Else
                        objTrans.Rollback()
                    End If

                    oCommParam.Connection.Close()
                    objTrans.Dispose()
                    oCommParam.Connection.Dispose()
                    oCommParam.Dispose()

                End If
            End If
        Catch ex As Exception
            ' On any failure the connection is still closed; SQL Server rolls back a transaction
            ' left pending when its connection closes.
            If Not IsNothing(oCommParam) AndAlso Not IsNothing(oCommParam.Connection) Then oCommParam.Connection.Close()
            Throw New ApplicationException(ex.ToString)
        End Try


    End Sub


#End Region
    ''' <summary>
    ''' Alias that runs Dispose.
    ''' </summary>
    Public Sub Disposal()
        Dispose()
    End Sub


    ''' <summary>
    ''' Disposes only the current adapter, command, table and data set fields; the connection and
    ''' transaction fields are not touched here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        AdpDAL.Dispose()
        cmdDAL.Dispose()
        TblDAL.Dispose()
        DsDAL.Dispose()
    End Sub


#Region " Functions for Single Execution and Self Transaction Management "

    ''' <summary>
    ''' Self-managed read: opens a connection, runs the SQL, fills a data set under strTableName and
    ''' returns that table. A commandtimeout of zero or less keeps the 600-second default.
    ''' </summary>
    Public Function GetTableBySqlQuery(ByVal strSql As String, ByVal strTableName As String, Optional ByVal commandtimeout As Double = 0) As DataTable
        Try
            strSql = sqlInjectionQueryCheck(strSql)
            cmdDAL = GetCommandObject()
            If commandtimeout > 0 Then cmdDAL.CommandTimeout = commandtimeout
            cmdDAL.CommandText = strSql

            AdpDAL = New SqlDataAdapter(cmdDAL)
            DsDAL = New DataSet
            ' When the SQL returns several result sets, Fill names the extra tables strTableName1,
            ' strTableName2 and so on, and only the first is returned.
            AdpDAL.Fill(DsDAL, strTableName)
            TblDAL = DsDAL.Tables(strTableName)
            Return TblDAL
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            ' Runs on success and on error, so the self-opened connection is always released.
            DisposeCommandObject(cmdDAL)
        End Try

    End Function



    ''' <summary>
    ''' Runs on the caller's connection. Fill opens the connection itself if it is closed, and the
    ''' Finally block always closes it, so the caller cannot reuse it open afterwards.
    ''' </summary>
    Public Function GetTableBySqlQuery(ByVal strSql As String, ByVal strTableName As String, ByVal ocnn As SqlConnection, Optional ByVal commandtimeout As Double = 0) As DataTable
        Try
            strSql = sqlInjectionQueryCheck(strSql)
            cmdDAL = New SqlCommand() With {.Connection = ocnn}
            If commandtimeout > 0 Then cmdDAL.CommandTimeout = commandtimeout
            cmdDAL.CommandText = strSql

            AdpDAL = New SqlDataAdapter(cmdDAL)
            DsDAL = New DataSet
            AdpDAL.Fill(DsDAL, strTableName)
            TblDAL = DsDAL.Tables(strTableName)
            Return TblDAL
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            cmdDAL.Dispose()
            ocnn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Runs inside the caller's transaction on that transaction's connection, with a very long
    ''' timeout. Nothing is closed, so the transaction stays usable for further calls; the first
    ''' result set is returned.
    ''' </summary>
    Public Function GetTableBySqlQuery(ByVal strSql As String, ByVal trnTran As SqlTransaction) As DataTable
        Try
            strSql = sqlInjectionQueryCheck(strSql)
            cmdDAL = New SqlCommand(strSql)
            cmdDAL.Connection = trnTran.Connection
            cmdDAL.Transaction = trnTran
            cmdDAL.CommandTimeout = 1000000
            AdpDAL = New SqlDataAdapter(cmdDAL)
            DsDAL = New DataSet
            AdpDAL.Fill(DsDAL)
            TblDAL = DsDAL.Tables(0)
            Return TblDAL
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Reuses a command such as one from GetCommandObject(True), keeping its connection,
    ''' transaction and timeout. Parameters are cleared first so values left from an earlier
    ''' stored-procedure call are not sent with this text.
    ''' </summary>
    Public Function GetTableBySqlQuery(ByVal strSql As String, ByVal objComm As SqlCommand) As DataTable
        Try
            strSql = sqlInjectionQueryCheck(strSql)
            objComm.Parameters.Clear()
            objComm.CommandText = strSql
            AdpDAL = New SqlDataAdapter(objComm)
            DsDAL = New DataSet
            AdpDAL.Fill(DsDAL)
            TblDAL = DsDAL.Tables(0)
            Return TblDAL
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally

        End Try
    End Function



    ''' <summary>
    ''' Self-managed read that returns the first result set under Fill's default table name.
    ''' </summary>
    Public Function GetTableBySqlQuery(ByVal strSql As String) As DataTable
        Try
            strSql = sqlInjectionQueryCheck(strSql)
            cmdDAL = GetCommandObject()
            cmdDAL.CommandText = strSql

            AdpDAL = New SqlDataAdapter(cmdDAL)
            DsDAL = New DataSet
            AdpDAL.Fill(DsDAL)
            TblDAL = DsDAL.Tables(0)
            Return TblDAL
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            DisposeCommandObject(cmdDAL)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first result set read on the caller's connection, then closes that connection.
    ''' </summary>
    Public Function GetTableBySqlQuery(ByVal strSql As String, ByVal cnn As SqlConnection) As DataTable
        Try
            strSql = sqlInjectionQueryCheck(strSql)
            cmdDAL = New SqlCommand() With {.Connection = cnn}
            cmdDAL.CommandText = strSql

            AdpDAL = New SqlDataAdapter(cmdDAL)
            DsDAL = New DataSet
            AdpDAL.Fill(DsDAL)
            TblDAL = DsDAL.Tables(0)
            Return TblDAL
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            cmdDAL.Dispose()
            cnn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Self-managed read that keeps every result set the SQL returns in the data set.
    ''' </summary>
    Public Function GetDataSetBySqlQuery(ByVal strSql As String) As DataSet

        Try
            strSql = sqlInjectionQueryCheck(strSql)
            cmdDAL = GetCommandObject()
            cmdDAL.CommandText = strSql

            AdpDAL = New SqlDataAdapter(cmdDAL)
            DsDAL = New DataSet
            AdpDAL.Fill(DsDAL)
            Return DsDAL
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            DisposeCommandObject(cmdDAL)


        End Try

    End Function

    ''' <summary>
    ''' Same as the self-managed form on the caller's connection, but only the command is disposed:
    ''' a connection that was open when passed in stays open.
    ''' </summary>
    Public Function GetDataSetBySqlQuery(ByVal strSql As String, ByVal cnn As SqlConnection) As DataSet

        Try
            strSql = sqlInjectionQueryCheck(strSql)
            cmdDAL = New SqlCommand() With {.Connection = cnn}
            cmdDAL.CommandText = strSql

            AdpDAL = New SqlDataAdapter(cmdDAL)
            DsDAL = New DataSet
            AdpDAL.Fill(DsDAL)
            Return DsDAL
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            cmdDAL.Dispose()


        End Try

    End Function

    ''' <summary>
    ''' Self-managed read; the first result set is named Strtable and any further ones get numbered
    ''' names.
    ''' </summary>
    Public Function GetDataSetBySqlQuery(ByVal strSql As String, ByVal Strtable As String) As DataSet

        Try
            strSql = sqlInjectionQueryCheck(strSql)
            cmdDAL = GetCommandObject()
            cmdDAL.CommandText = strSql

            AdpDAL = New SqlDataAdapter(cmdDAL)
            DsDAL = New DataSet
            AdpDAL.Fill(DsDAL, Strtable)
            Return DsDAL
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            DisposeCommandObject(cmdDAL)


        End Try

    End Function


    ''' <summary>
    ''' Named-table read on the caller's connection; the connection is closed afterwards.
    ''' </summary>
    Public Function GetDataSetBySqlQuery(ByVal strSql As String, ByVal Strtable As String, ByVal cnn As SqlConnection) As DataSet

        Try
            strSql = sqlInjectionQueryCheck(strSql)
            cmdDAL = New SqlCommand() With {.Connection = cnn}
            cmdDAL.CommandText = strSql

            AdpDAL = New SqlDataAdapter(cmdDAL)
            DsDAL = New DataSet
            AdpDAL.Fill(DsDAL, Strtable)
            Return DsDAL
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            cmdDAL.Dispose()
            cnn.Close()

        End Try

    End Function


    ''' <summary>
    ''' Self-managed non-query; returns rows affected, which SqlClient reports as -1 for statements
    ''' other than INSERT, UPDATE and DELETE.
    ''' </summary>
    Public Function ExecQuiery(ByVal strSQL As String) As Integer

        Try
            cmdDAL = GetCommandObject()
            Dim result As Integer
            strSQL = sqlInjectionQueryCheck(strSQL)
            With cmdDAL
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            result = cmdDAL.ExecuteNonQuery
            Return result

        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            DisposeCommandObject(cmdDAL)
        End Try
    End Function

    ''' <summary>
    ''' Non-query on the caller's connection, which must already be open because ExecuteNonQuery
    ''' does not open it; the connection is closed afterwards.
    ''' </summary>
    Public Function ExecQuiery(ByVal strSQL As String, ByVal cnn As SqlConnection) As Integer

        Try
            cmdDAL = New SqlCommand() With {.Connection = cnn}
            Dim result As Integer
            strSQL = sqlInjectionQueryCheck(strSQL)
            With cmdDAL
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            result = cmdDAL.ExecuteNonQuery
            Return result

        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)

        Finally
            cmdDAL.Dispose()
            cnn.Close()
        End Try
    End Function


    ''' <summary>
    ''' //Pass a non unption transaction
    ''' </summary>
    Public Function ExecScaler(ByVal strSQL As String, ByVal trnTran As SqlTransaction) As Integer
        ' Declared without a value, so it stays 0 when the scalar is DBNull.
        Dim intRet As Integer
        Try
            cmdDAL = New SqlCommand()
            strSQL = sqlInjectionQueryCheck(strSQL)

            With cmdDAL
                .Connection = trnTran.Connection
                .CommandTimeout = 1000000
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = trnTran
            End With

            Dim objRet As Object = cmdDAL.ExecuteScalar()
            ' A query with no rows gives Nothing, which VB's CInt turns into 0, so both no row and
            ' NULL return 0; non-integer values are rounded by CInt.
            If objRet IsNot DBNull.Value Then intRet = CInt(objRet)
            Return intRet
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' The transaction and the connection come in separately; they must match, because SqlClient
    ''' rejects a transaction that belongs to another connection.
    ''' </summary>
    Public Function ExecScaler(ByVal strSQL As String, ByVal trnTran As SqlTransaction, ByVal cnn As SqlConnection) As Integer
        Dim intRet As Integer
        Try
            cmdDAL = New SqlCommand()
            strSQL = sqlInjectionQueryCheck(strSQL)

            With cmdDAL
                .Connection = cnn
                .CommandTimeout = 1000000
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = trnTran
            End With

            Dim objRet As Object = cmdDAL.ExecuteScalar()
            If objRet IsNot DBNull.Value Then intRet = CInt(objRet)
            Return intRet
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Self-managed scalar read that gives an Integer, with 0 for NULL or no row.
    ''' </summary>
    Public Function ExecScaler(ByVal strSQL As String) As Integer
        Dim intRet As Integer
        Try
            cmdDAL = GetCommandObject()
            Dim objRet As Object
            strSQL = sqlInjectionQueryCheck(strSQL)
            With cmdDAL
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            objRet = cmdDAL.ExecuteScalar
            If objRet IsNot DBNull.Value Then intRet = CInt(objRet)
            Return intRet
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            DisposeCommandObject(cmdDAL)
        End Try

    End Function

    ''' <summary>
    ''' Scalar read on the caller's open connection, which is closed afterwards.
    ''' </summary>
    Public Function ExecScaler(ByVal strSQL As String, ByVal cnn As SqlConnection) As Integer
        Dim intRet As Integer
        Try
            cmdDAL = New SqlCommand() With {.Connection = cnn}
            Dim objRet As Object
            strSQL = sqlInjectionQueryCheck(strSQL)
            With cmdDAL
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            objRet = cmdDAL.ExecuteScalar
            If objRet IsNot DBNull.Value Then intRet = CInt(objRet)
            Return intRet
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            cmdDAL.Dispose()
            cnn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Convert.ToString turns both NULL and no row into an empty string, and the result is trimmed,
    ''' so this never returns Nothing.
    ''' </summary>
    Public Function ExecScalerString(ByVal strSQL As String) As String

        Try
            cmdDAL = GetCommandObject()
            Dim objRet As String
            strSQL = sqlInjectionQueryCheck(strSQL)
            With cmdDAL
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            objRet = Convert.ToString(cmdDAL.ExecuteScalar())
            Return objRet.Trim
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            DisposeCommandObject(cmdDAL)
        End Try
    End Function
    ''' <summary>
    ''' Same conversion on the caller's connection, but the text is returned untrimmed; the
    ''' connection is closed afterwards.
    ''' </summary>
    Public Function ExecScalerString(ByVal strSQL As String, ByVal ocnn As SqlConnection) As String

        Try
            cmdDAL = New SqlCommand() With {.Connection = ocnn}
            Dim objRet As String
            strSQL = sqlInjectionQueryCheck(strSQL)
            With cmdDAL
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            objRet = Convert.ToString(cmdDAL.ExecuteScalar())
            Return objRet
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            cmdDAL.Dispose()
            ocnn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the scalar as a date string formatted with the current culture; NULL gives a fixed
    ''' fallback string, while no row gives Nothing, which CDate turns into its minimum date.
    ''' </summary>
    Public Function ExecScalarDate(ByVal strSQL As String) As String

        Try
            cmdDAL = GetCommandObject()
            Dim objRet As Object
            strSQL = sqlInjectionQueryCheck(strSQL)
            With cmdDAL
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            objRet = cmdDAL.ExecuteScalar()
            Return If(IsDBNull(objRet), "01/01/1900", CStr(CDate(objRet)))
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            DisposeCommandObject(cmdDAL)

        End Try
    End Function

    ''' <summary>
    ''' Date scalar read on the caller's open connection, with the same NULL fallback; the
    ''' connection is closed afterwards.
    ''' </summary>
    Public Function ExecScalarDate(ByVal strSQL As String, ByVal ocnn As SqlConnection) As String

        Try
            cmdDAL = New SqlCommand() With {.Connection = ocnn}
            Dim objRet As Object
            strSQL = sqlInjectionQueryCheck(strSQL)
            With cmdDAL
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            objRet = cmdDAL.ExecuteScalar()
            Return If(IsDBNull(objRet), "01/01/1900", CStr(CDate(objRet)))
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            cmdDAL.Dispose()
            ocnn.Close()
        End Try

    End Function


    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, for example
    ''' O'Neil becomes O''Neil.
    ''' </summary>
    Public Function sqlInjectionCheck(ByVal input As String) As String
        Return input.Replace("'", "''")
    End Function


    Private Function sqlInjectionQueryCheck(ByVal query As String) As String


        Return query
    End Function


    ''' <summary>
    ''' Doubles quotes first, then deletes every "--" and ";", so for example a';-- becomes a''; and
    ''' then a''. Removing them can also change legitimate text that contains them.
    ''' </summary>
    Public Function sqlInjection(ByVal pstrInputQuery As String) As String

        Dim strSQLQuery As String = pstrInputQuery

        If strSQLQuery.Contains("'") Then

            strSQLQuery = strSQLQuery.Replace("'", "''")

        End If
        If strSQLQuery.Contains("--") Then

            strSQLQuery = strSQLQuery.Replace("--", "")

        End If
        If strSQLQuery.Contains(";") Then

            strSQLQuery = strSQLQuery.Replace(";", "")

        End If

        Return strSQLQuery

    End Function
#End Region


#Region " Function for Stored Procedure Execution "

    ''' <summary>
    ''' Runs a stored procedure with no parameters and returns every result set. When a name is
    ''' given it is applied to the first table, so a procedure that returns no result set fails
    ''' here.
    ''' </summary>
    Public Function getDataTableBySP(ByVal nameOfProcedure As String, ByVal nameOfOutputTable As String) As DataSet
        Try

            cmdDAL = GetCommandObject()
            cmdDAL.CommandText = nameOfProcedure
            cmdDAL.CommandType = CommandType.StoredProcedure
            cmdDAL.Parameters.Clear()
            AdpDAL = New SqlDataAdapter(cmdDAL)
            DsDAL = New DataSet
            AdpDAL.Fill(DsDAL)
            If nameOfOutputTable.Length > 0 Then DsDAL.Tables(0).TableName = nameOfOutputTable
            Return DsDAL

        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            DisposeCommandObject(cmdDAL)
        End Try

    End Function

    ''' <summary>
    ''' Parameter names and values are matched by index. AddWithValue infers each SQL type from its
    ''' .NET value, and a value array shorter than the name array fails with a wrapped index error.
    ''' </summary>
    Public Function getDataTableBySP(ByVal nameOfProcedure As String, ByVal nameOfOutputTable As String, ByVal nameOfInputParameters As String(), ByVal valueOfInputParameters As Object()) As DataSet
        Try

            cmdDAL = GetCommandObject()
            cmdDAL.CommandText = nameOfProcedure
            cmdDAL.CommandType = CommandType.StoredProcedure
            cmdDAL.Parameters.Clear()
            Dim i As Integer
            For i = 0 To nameOfInputParameters.Length - 1
                cmdDAL.Parameters.AddWithValue(nameOfInputParameters(i), valueOfInputParameters(i))
            Next

            AdpDAL = New SqlDataAdapter(cmdDAL)
            DsDAL = New DataSet
            AdpDAL.Fill(DsDAL)
            If nameOfOutputTable.Length > 0 Then DsDAL.Tables(0).TableName = nameOfOutputTable
            Return DsDAL

        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            DisposeCommandObject(cmdDAL)
        End Try

    End Function

    ''' <summary>
    ''' Adds one Int output parameter after the inputs, runs the procedure without reading rows, and
    ''' returns that parameter's value, which is DBNull if the procedure never sets it.
    ''' </summary>
    Public Function getDataTableBySP(ByVal nameOfProcedure As String, ByVal nameOfInputParameters As String(), ByVal valueOfInputParameters As Object(), ByVal nameOfOutputParameter As String) As Object
        Try
            cmdDAL = GetCommandObject()
            cmdDAL.CommandText = nameOfProcedure
            cmdDAL.CommandType = CommandType.StoredProcedure
            cmdDAL.Parameters.Clear()
            Dim i As Integer
            For i = 0 To nameOfInputParameters.Length - 1
                cmdDAL.Parameters.AddWithValue(nameOfInputParameters(i), valueOfInputParameters(i))
            Next
            cmdDAL.Parameters.Add(nameOfOutputParameter, SqlDbType.Int).Direction = ParameterDirection.Output
            cmdDAL.ExecuteNonQuery()
            Return cmdDAL.Parameters(nameOfOutputParameter).Value
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            DisposeCommandObject(cmdDAL)
        End Try

    End Function


    ''' <summary>
    ''' Returns the rows-affected count as an Object, and -1 when the procedure does not report one.
    ''' </summary>
    Public Function ExecuteNONQuerySP(ByVal nameOfProcedure As String, ByVal nameOfInputParameters As String(), ByVal valueOfInputParameters As Object()) As Object
        Try

            cmdDAL = GetCommandObject()
            cmdDAL.CommandText = nameOfProcedure
            cmdDAL.CommandType = CommandType.StoredProcedure
            cmdDAL.Parameters.Clear()
            Dim i As Integer
            For i = 0 To nameOfInputParameters.Length - 1
                cmdDAL.Parameters.AddWithValue(nameOfInputParameters(i), valueOfInputParameters(i))
            Next
            Return cmdDAL.ExecuteNonQuery()

        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            DisposeCommandObject(cmdDAL)
        End Try
    End Function


    ''' <summary>
    ''' Returns the first column of the first row as an Object: Nothing when there is no row, DBNull
    ''' when the value is NULL.
    ''' </summary>
    Public Function ExecuteScalarSP(ByVal nameOfProcedure As String, ByVal nameOfInputParameters As String(), ByVal valueOfInputParameters As Object()) As Object
        Try

            cmdDAL = GetCommandObject()
            cmdDAL.CommandText = nameOfProcedure
            cmdDAL.CommandType = CommandType.StoredProcedure
            cmdDAL.Parameters.Clear()
            Dim i As Integer
            For i = 0 To nameOfInputParameters.Length - 1
                cmdDAL.Parameters.AddWithValue(nameOfInputParameters(i), valueOfInputParameters(i))
            Next
            Return cmdDAL.ExecuteScalar()
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            DisposeCommandObject(cmdDAL)
        End Try

    End Function

    ''' <summary>
    ''' Joins str to itself intD times; intD of zero or less gives an empty string.
    ''' </summary>
    Public Function strReplicate(ByVal str As String, ByVal intD As Integer) As String
        Dim i As Integer
        Dim strReplicated As String = ""
        For i = 1 To intD
            strReplicated = strReplicated & str
        Next
        Return strReplicated
    End Function


    ''' <summary>
    ''' Splits the decimal's text at the point into whole rupees and paise, words each part, and
    ''' appends the word Only. For example, 1234.5 gives whole part 1234 and paise 50, and the
    ''' result reads Rupees One Thousand Two Hundred Thirty Four and Paise Fifty Only, with some
    ''' extra spaces.
    ''' </summary>
    Public Function AmtInWord(ByVal Num As Decimal) As String
        Dim wholeNo As String = CStr(Num)
        Dim AmtStrPaise As String
        Dim strAmt As String
        If InStr(1, wholeNo, ".") <> 0 Then
            '-- dealing with decimal values
            AmtStrPaise = Mid(wholeNo, InStr(1, wholeNo, ".") + 1)
            ' Pads or cuts the fraction to two digits, so .5 becomes 50 and .567 becomes 56, which
            ' truncates rather than rounds.
            If Len(AmtStrPaise) = 1 Then AmtStrPaise &= "0"
            If Len(AmtStrPaise) > 2 Then AmtStrPaise = Mid(AmtStrPaise, 1, 2)
            wholeNo = Mid(wholeNo, 1, InStr(1, wholeNo, ".") - 1)
            ' The singular word is chosen only when the whole part is exactly 1, and the Paise
            ' clause is left out when the paise are zero.
            strAmt = IIf(CDbl(wholeNo) = 1, " Rupee ", " Rupees ") + NumToWord(CDbl(wholeNo)) + _
                     IIf(CDbl(AmtStrPaise) > 0, " and Paise" & cWord3(CDbl(AmtStrPaise)), "")
        Else
            strAmt = IIf(CDbl(wholeNo) = 1, " Rupee ", " Rupees ") + NumToWord(CDbl(wholeNo))

        End If
        Return strAmt & " Only"


    End Function


    ''' <summary>
    ''' Words the last three digits with cWord3 and everything before them with cWord3's
    ''' larger-group counterpart, cWordG3, which follows Indian grouping. For example, 1234567
    ''' splits into 1234 and 567.
    ''' </summary>
    Public Function NumToWord(ByVal Num As Decimal) As String
        Dim NumStr As String = CStr(Num)
        If Len(NumStr) <= 3 Then
            Return cWord3(CDbl(NumStr))
        Else
            Return cWordG3(CDbl(Mid(NumStr, 1, Len(NumStr) - 3))) & " " & cWord3(CDbl(Mid(NumStr, Len(NumStr) - 2)))
        End If
    End Function

    ''' <summary>
    ''' Words the digits above the last three in Indian groups from the left: an odd leading digit
    ''' first, then pairs, each followed by its scale word. For example, 1234 gives Twelve Lakh
    ''' Thirty Four Thousand.
    ''' </summary>
    Public Function cWordG3(ByVal Num As Decimal) As String
        Dim strNum As String = ""
        Dim gtr As String = ""
        Dim strWord As String = ""
        strNum = CStr(Num)
        If Len(strNum) Mod 2 <> 0 Then
            gtr = CDbl(Mid(strNum, 1, 1))
            If gtr <> "0" Then
                strWord = retWord(CDec(gtr))
                ' The scale is 1 followed by as many zeros as digits remain plus three, so a
                ' five-digit group such as 12345 makes its leading 1 Crore.
                gtr = CDbl("1" & strReplicate("0", Len(strNum) - 1) & "000")
                strWord &= " " & retWord(CDec(gtr))

            End If

            strNum = Mid(strNum, 2)
        End If


        ' Each pair is worded by cWord3 and scaled the same way. A pair of 00 is skipped along
        ' with its scale word, and scales not in retWord's table give empty words.
        While Len(strNum) <> 0
            gtr = CDbl(Mid(strNum, 1, 2))
            If gtr <> "0" Then
                strWord &= " " & cWord3(CDec(gtr))
                gtr = CDbl("1" & strReplicate("0", Len(strNum) - 2) & "000")
                strWord &= " " & retWord(CDec(gtr))
            End If
            strNum = Mid(strNum, 3)
        End While
        Return strWord
    End Function


    ''' <summary>
    ''' Words a number up to 999; a negative value is worded as its absolute value.
    ''' </summary>
    Public Function cWord3(ByVal Num As Decimal) As String
        Dim strNum As String = ""
        Dim strWord As String = ""
        Dim gtr As String = ""
        If Num < 0 Then Num *= -1
        strNum = CStr(Num)
        ' Three digits: the first becomes the hundreds, and the two after it are kept, so 305
        ' gives Three Hundred followed by 05.
        If Len(strNum) = 3 Then
            gtr = CDbl(Mid(strNum, 1, 1))
            strWord = retWord(CDec(gtr)) & " Hundred"
            strNum = Mid(strNum, 2, Len(strNum))
        End If

        If Len(strNum) <= 2 Then
            ' From 0 to 20 the number is looked up directly, and 0 gives an empty word, so 300
            ' ends with just a space.
            If CDbl(strNum) >= 0 And CDbl(strNum) <= 20 Then
                strWord &= " " & retWord(CDbl(strNum))
            Else
                ' Above 20, the tens and units are looked up separately: 34 gives Thirty and Four,
                ' and 40 gives Forty plus an empty unit.
                strWord &= " " & retWord(CDbl(Mid(strNum, 1, 1) & "0")) & " " & retWord(CDbl(Mid(strNum, 2, 1)))
            End If
        End If
        strNum = CStr(Num)
        Return strWord
    End Function


    ''' <summary>
    ''' Looks the number up by exact match in a fixed table of words and returns an empty string for
    ''' any value not listed.
    ''' </summary>
    Public Function retWord(ByVal Num As Decimal) As String
        Dim words As Object(,) = {{0, ""}, {1, "One"}, {2, "Two"}, _
                                    {3, "Three"}, {4, "Four"}, {5, "Five"}, _
                                    {6, "Six"}, {7, "Seven"}, {8, "Eight"}, _
                                    {9, "Nine"}, {10, "Ten"}, {11, "Eleven"}, _
                                    {12, "Twelve"}, {13, "Thirteen"}, {14, "Fourteen"}, {15, "Fifteen"}, _
                                    {16, "Sixteen"}, {17, "Seventeen"}, {18, "Eighteen"}, {19, "Nineteen"}, _
                                    {20, "Twenty"}, {30, "Thirty"}, {40, "Forty"}, {50, "Fifty"}, _
                                    {60, "Sixty"}, {70, "Seventy"}, {80, "Eighty"}, {90, "Ninety"}, _
                                    {100, "Hundred"}, {1000, "Thousand"}, {100000, "Lakh"}, _
                                    {10000000, "Crore"}}
        Dim strWord As String = ""
        Dim i As Integer
        For i = 0 To UBound(words)
            If Num = words(i, 0) Then
                strWord = words(i, 1)
                Exit For
            End If
        Next
        Return strWord
    End Function


    ''' <summary>
    ''' Self-managed read that returns all result sets, the same as the one-argument
    ''' GetDataSetBySqlQuery.
    ''' </summary>
    Public Function ExecuteDataset(ByVal strSql As String) As DataSet
        Try
            strSql = sqlInjectionQueryCheck(strSql)
            cmdDAL = GetCommandObject()
            cmdDAL.CommandText = strSql
            AdpDAL = New SqlDataAdapter(cmdDAL)
            DsDAL = New DataSet
            AdpDAL.Fill(DsDAL)
            Return DsDAL
        Catch ex As Exception
            Throw New ApplicationException(ex.ToString)
        Finally
            DisposeCommandObject(cmdDAL)
        End Try
    End Function

#End Region


End Class
