''' <summary>
''' Stand-in for SQL Server, for running and testing Cube Credit Service where no SQL Server can be
''' had. It speaks enough TDS 7.4 on 127.0.0.1 for System.Data.SqlClient and LINQ to SQL (Session),
''' and keeps each database, the Initial Catalog of a login, in its own SQLite file folder/name.db
''' through Mono.Data.Sqlite. T-SQL is rewritten where SQLite needs another form; a stored procedure
''' is kept as its body and run with its parameters bound.
''' </summary>
Public Class Server

    Public Shared Folder As String
    ' Requests run one at a time.
    Friend Shared ReadOnly Gate As New Object
    ' The bodies of the stored procedures, under database.name.
    Private Shared ReadOnly Procedures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)


    Friend Class Result
        Public Command As Short
        Public Count As Long
        Public Columns As List(Of Column)
        Public Rows As New List(Of Object())
    End Class

    Friend Class Column
        Public Name As String
        Public Kind As Char
    End Class

    ''' <summary>Serves 127.0.0.1:port on background threads, one for each connection.</summary>
    Public Shared Sub Listen(ByVal port As Integer)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accept As New Thread(Sub()
                                     Do
                                         Dim s As New Thread(AddressOf New Session(listener.AcceptTcpClient()).Run)
                                         s.IsBackground = True
                                         s.Start()
                                     Loop
                                 End Sub)
        accept.IsBackground = True
        accept.Start()
    End Sub

    Friend Shared Function Open(ByVal database As String) As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=" & Path.Combine(Folder, database & ".db"))
        cn.Open()
        Return cn
    End Function

    ''' <summary>
    ''' Runs a T-SQL script into a database, batch by batch between GO lines. CREATE PROCEDURE keeps
    ''' the procedure's body for EXEC.
    ''' </summary>
    Public Shared Sub Load(ByVal database As String, ByVal script As String)
        SyncLock Gate
            Using cn = Open(database)
                For Each batch In Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    Dim m = Regex.Match(batch, "\bCREATE\s+PROC(?:EDURE)?\s+([\w\[\]\.]+)(.*?)\bAS\b(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                    If m.Success Then
                        Procedures(database & "." & Bare(m.Groups(1).Value)) = m.Groups(3).Value
                    ElseIf batch.Trim <> "" Then
                        Using cmd As New SqliteCommand(Rewrite(batch), cn)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                Next
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs the T-SQL of one request, statement by statement (statements stand between blank
    ''' lines), with its parameters bound by name. EXEC runs a stored procedure's body.
    ''' </summary>
    Friend Shared Function Run(ByVal cn As SqliteConnection, ByVal database As String, ByVal sql As String, ByVal args As Dictionary(Of String, Object)) As List(Of Result)
        Dim exec = Regex.Match(sql, "^\s*EXEC(?:UTE)?\s+(?:@\w+\s*=\s*)?([\w\[\]\.]+)(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        If exec.Success Then
            Dim body As String = Nothing
            If Not Procedures.TryGetValue(database & "." & Bare(exec.Groups(1).Value), body) Then Throw New ArgumentException("Could not find stored procedure '" & Bare(exec.Groups(1).Value) & "'.")
            Dim bound As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each a As Match In Regex.Matches(exec.Groups(2).Value, "(@\w+)\s*=\s*(@\w+)")
                bound(a.Groups(1).Value) = args(a.Groups(2).Value)
            Next
            sql = body
            args = bound
        End If
        Dim results As New List(Of Result)
        For Each statement In Regex.Split(sql, "\r?\n[ \t]*\r?\n").Where(Function(s) s.Trim <> "")
            Using cmd As New SqliteCommand(Rewrite(statement), cn)
                For Each name In Regex.Matches(statement, "@\w+").Cast(Of Match).Select(Function(a) a.Value).Distinct(StringComparer.OrdinalIgnoreCase)
                    If args.ContainsKey(name) Then cmd.Parameters.AddWithValue(name, args(name))
                Next
                Dim res As New Result
                Select Case Regex.Match(statement, "\w+").Value.ToUpperInvariant
                    Case "SELECT", "WITH" : res.Command = &HC1
                    Case "INSERT" : res.Command = &HC3
                    Case "DELETE" : res.Command = &HC4
                    Case "UPDATE" : res.Command = &HC5
                End Select
                Using rd = cmd.ExecuteReader()
                    If rd.FieldCount > 0 Then
                        While rd.Read()
                            Dim row(rd.FieldCount - 1) As Object
                            rd.GetValues(row)
                            res.Rows.Add(row)
                        End While
                        res.Columns = Enumerable.Range(0, rd.FieldCount).Select(Function(i) New Column With {.Name = rd.GetName(i), .Kind = Kind(rd.GetDataTypeName(i), res.Rows.Select(Function(r) r(i)).FirstOrDefault(Function(v) Not IsDBNull(v)))}).ToList()
                        res.Count = res.Rows.Count
                    Else
                        res.Count = rd.RecordsAffected
                    End If
                End Using
                results.Add(res)
            End Using
        Next
        Return results
    End Function

    ''' <summary>The TDS type that a result column goes out as, from its declared type or its values.</summary>
    Private Shared Function Kind(ByVal declared As String, ByVal sample As Object) As Char
        Select Case Regex.Replace(If(declared, "").ToLowerInvariant, "\(.*", "").Trim
            Case "bigint" : Return "L"c
            Case "int", "integer", "smallint", "tinyint" : Return "I"c
            Case "float", "real" : Return "F"c
            Case "bit" : Return "B"c
            Case "uniqueidentifier" : Return "G"c
            Case "datetime" : Return "D"c
            Case ""
                If TypeOf sample Is Long OrElse TypeOf sample Is Integer Then Return "I"c
                If TypeOf sample Is Double Then Return "F"c
        End Select
        Return "S"c
    End Function

    ''' <summary>The T-SQL forms that SQLite takes otherwise.</summary>
    Friend Shared Function Rewrite(ByVal sql As String) As String
        Const Ci = RegexOptions.IgnoreCase
        sql = Regex.Replace(sql, "\[dbo\]\.|\bdbo\.", "", Ci)
        sql = Regex.Replace(sql, "SCOPE_IDENTITY\(\)", "last_insert_rowid()", Ci)
        sql = Regex.Replace(sql, "\bint\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "INTEGER", Ci)
        sql = Regex.Replace(sql, "\(\s*max\s*\)", "", Ci)
        ' CONVERT(T, x) -> CAST(x AS T)
        Dim m = Regex.Match(sql, "\bCONVERT\s*\(\s*(\w+)\s*,", Ci)
        While m.Success
            Dim depth = 1, i = m.Index + m.Length
            While depth > 0
                If sql(i) = "("c Then depth += 1
                If sql(i) = ")"c Then depth -= 1
                i += 1
            End While
            sql = sql.Substring(0, m.Index) & "CAST(" & sql.Substring(m.Index + m.Length, i - 1 - m.Index - m.Length) & " AS " & m.Groups(1).Value & ")" & sql.Substring(i)
            m = Regex.Match(sql, "\bCONVERT\s*\(\s*(\w+)\s*,", Ci)
        End While
        ' SELECT TOP (n) ... -> SELECT ... LIMIT n
        m = Regex.Match(sql, "^\s*SELECT\s+TOP\s*\(\s*(\d+)\s*\)", Ci)
        If m.Success Then sql = "SELECT" & sql.Substring(m.Length) & " LIMIT " & m.Groups(1).Value
        Return sql
    End Function

    Private Shared Function Bare(ByVal name As String) As String
        Return Regex.Replace(name.Replace("[", "").Replace("]", ""), "^dbo\.", "", RegexOptions.IgnoreCase)
    End Function

End Class
