' Part of the SQL Server stand-in (not SQL Server): runs the T-SQL that db/ and NewDal use on SQLite.
' Tables become SQLite tables, CREATE PROCEDURE bodies are kept and run statement by statement
' (separated by ;) with their parameters and variables bound; SET statements are accepted and ignored.
Public Class SqlEngine
    Implements IDisposable

    Public Class Result
        Public Names As String() = {}
        Public Types As Byte() = {}
        Public Rows As New List(Of Object())
        Public RecordsAffected As Integer
    End Class

    Private Class Procedure
        Public Parameters As New List(Of KeyValuePair(Of String, String))
        Public Body As String
    End Class

    Public Shared DatabaseFile As String
    Private Shared ReadOnly Procedures As New Dictionary(Of String, Procedure)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly IdentityTables As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly db As SqliteConnection
    Private scopeIdentity As Object = DBNull.Value

    Public Sub New()
        db = New SqliteConnection("Data Source=" & DatabaseFile)
        db.Open()
        ' GETDATE returns text in yyyy-MM-dd HH:mm:ss.fff form in this stub, unlike SQL Server,
        ' where it returns a datetime value.
        db.CreateFunction("GETDATE", Function() DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
        db.CreateFunction("SCOPE_IDENTITY", Function() scopeIdentity)
    End Sub

    Public Sub RunScript(text As String)
        text = Regex.Replace(text, "--[^\n]*", "")
        For Each batch In Regex.Split(text, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            If batch.Trim() <> "" Then ExecuteBatch(batch)
        Next
    End Sub

    Public Function ExecuteBatch(sql As String) As List(Of Result)
        Dim m = Regex.Match(sql, "^\s*CREATE\s+PROC(?:EDURE)?\s+(\w+)(.*?)\bAS\b(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        If Not m.Success Then Return Run(sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
        Dim proc As New Procedure With {.Body = m.Groups(3).Value}
        For Each p As Match In Regex.Matches(m.Groups(2).Value, "@(\w+)\s+\w+(?:\s*\([^)]*\))?(?:\s*=\s*('[^']*'|[-\w.]+))?")
            proc.Parameters.Add(New KeyValuePair(Of String, String)(p.Groups(1).Value, If(p.Groups(2).Success, p.Groups(2).Value, Nothing)))
        Next
        Procedures(m.Groups(1).Value) = proc
        Return New List(Of Result)
    End Function

    ' Runs a procedure; args (names without @) come back holding the final values of its parameters
    Public Function ExecuteProcedure(name As String, args As Dictionary(Of String, Object)) As List(Of Result)
        Dim proc As Procedure = Nothing
        If Not Procedures.TryGetValue(name, proc) Then Throw New Exception("Could not find stored procedure '" & name & "'.")
        For Each p In proc.Parameters
            If args.ContainsKey(p.Key) Then Continue For
            If p.Value Is Nothing Then Throw New Exception("Procedure or function '" & name & "' expects parameter '@" & p.Key & "', which was not supplied.")
            args(p.Key) = Scalar("SELECT " & p.Value, args)
        Next
        Return Run(proc.Body, args)
    End Function

    Public Function Run(sql As String, vars As Dictionary(Of String, Object)) As List(Of Result)
        Dim results As New List(Of Result)
        ' Statements are split only at semicolons outside quotes, unlike SQL Server, where
        ' statements on separate lines without a semicolon between them are still run separately.
        For Each stmt In Regex.Split(sql, ";(?=(?:[^']*'[^']*')*[^']*$)").Select(Function(s) s.Trim()).Where(Function(s) s <> "")
            Dim m = Regex.Match(stmt, "^(?:SET|SELECT)\s+@(\w+)\s*=\s*(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            If m.Success Then
                vars(m.Groups(1).Value) = Scalar("SELECT " & m.Groups(2).Value, vars)
            ElseIf Regex.IsMatch(stmt, "^DECLARE\s", RegexOptions.IgnoreCase) Then
                For Each v As Match In Regex.Matches(stmt, "@(\w+)")
                    ' Every @name in a DECLARE is set to NULL, so an initial value written in the
                    ' DECLARE is dropped, unlike SQL Server, which assigns it.
                    vars(v.Groups(1).Value) = DBNull.Value
                Next
            ElseIf Not Regex.IsMatch(stmt, "^SET\s", RegexOptions.IgnoreCase) Then
                results.Add(Execute(stmt, vars))
            End If
        Next
        Return results
    End Function

    Private Function Scalar(sql As String, vars As Dictionary(Of String, Object)) As Object
        Dim rows = Execute(sql, vars).Rows
        Return If(rows.Count = 0, DBNull.Value, rows(0)(0))
    End Function

    Private Function Execute(stmt As String, vars As Dictionary(Of String, Object)) As Result
        Dim table = Regex.Match(stmt, "^CREATE\s+TABLE\s+(\w+)", RegexOptions.IgnoreCase)
        If table.Success AndAlso stmt.ToUpperInvariant().Contains("IDENTITY") Then IdentityTables.Add(table.Groups(1).Value)
        stmt = Regex.Replace(stmt, "\bINT\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
        stmt = Regex.Replace(stmt, "\(\s*MAX\s*\)", "", RegexOptions.IgnoreCase)
        Dim res As New Result
        Using cmd = db.CreateCommand()
            cmd.CommandText = stmt
            For Each v In vars
                cmd.Parameters.AddWithValue("@" & v.Key, If(v.Value, DBNull.Value))
            Next
            Using r = cmd.ExecuteReader()
                res.Names = Enumerable.Range(0, r.FieldCount).Select(Function(i) r.GetName(i)).ToArray()
                res.Types = Enumerable.Repeat(CByte(&HE7), r.FieldCount).ToArray() ' NVARCHAR where no row tells the type
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    For i = 0 To r.FieldCount - 1
                        If res.Rows.Count = 0 Then res.Types(i) = TdsType(r.GetDataTypeName(i))
                        row(i) = ToColumnType(r.GetValue(i), res.Types(i))
                    Next
                    res.Rows.Add(row)
                End While
                res.RecordsAffected = If(r.FieldCount > 0, res.Rows.Count, r.RecordsAffected)
            End Using
        End Using
        Dim insert = Regex.Match(stmt, "^INSERT\s+INTO\s+(\w+)", RegexOptions.IgnoreCase)
        If insert.Success AndAlso IdentityTables.Contains(insert.Groups(1).Value) Then
            Using cmd = db.CreateCommand()
                cmd.CommandText = "SELECT last_insert_rowid()"
                ' SCOPE_IDENTITY then keeps this value for the rest of the connection, across
                ' later batches and procedures, unlike SQL Server, where it is limited to the
                ' current scope.
                scopeIdentity = cmd.ExecuteScalar()
            End Using
        End If
        Return res
    End Function

    ' The TDS type of a column: from the declared type of the table column, else of the value
    Private Shared Function TdsType(declared As String) As Byte
        declared = declared.ToUpperInvariant()
        If declared.Contains("INT") Then Return &H26
        If declared.Contains("BIT") Then Return &H68
        If declared.Contains("DATE") Then Return &H6F
        If declared.Contains("REAL") OrElse declared.Contains("FLOA") OrElse declared.Contains("DOUB") OrElse declared.Contains("DEC") OrElse declared.Contains("NUM") Then Return &H6D
        Return &HE7
    End Function

    Private Shared Function ToColumnType(value As Object, type As Byte) As Object
        If IsDBNull(value) Then Return value
        Select Case type
            Case &H6F
                Dim d As DateTime
                If TypeOf value Is String AndAlso DateTime.TryParse(value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
                Return DBNull.Value
            Case &H26 : Return Convert.ToInt64(value)
            Case &H68 : Return Convert.ToBoolean(value)
            Case &H6D : Return Convert.ToDouble(value)
        End Select
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        db.Dispose()
    End Sub
End Class
