Imports Mono.Data.Sqlite

Public Class ResultColumn
    Public Name As String
    Public Kind As String = "nvarchar"
    Public Precision As Byte = 18
    Public Scale As Byte = 0
    Public Nullable As Boolean = True
    Public BaseTable As Boolean
    Public IsKey As Boolean
    Public IsIdentity As Boolean
End Class

Public Class StatementResult
    Public Columns As List(Of ResultColumn)
    Public Rows As New List(Of Object())
    Public TableName As String
    Public HasCount As Boolean
    Public Count As Long
    Public CurCmd As Integer
    Public ErrorText As String
    ''' <summary>
    ''' Failed never sets this field, so every error from this stub carries number 50000, unlike SQL
    ''' Server, which gives each error its own number.
    ''' </summary>
    Public ErrorNumber As Integer = 50000
End Class

''' <summary>
''' One session's SQLite database. A T-SQL batch is split into its statements, each rewritten into
''' SQLite's dialect and run in turn; a failing statement gives its error and the batch goes on.
''' Statements on one database file run one at a time.
''' </summary>
Public Class SqliteRunner
    Implements IDisposable

    Shared ReadOnly FileLocks As New Dictionary(Of String, Object)
    Dim Conn As SqliteConnection
    Dim FileLock As Object
    Dim FmtOnly, BrowseMode As Boolean
    Dim Literals As List(Of String)

    Const StatementStart As String = "insert|update|delete|create|alter|dbcc|if|else|set(?=\s+(fmtonly|no_browsetable|nocount|ansi_\w+|arithabort|quoted_identifier|concat_null_yields_null|textsize|dateformat|datefirst|language|transaction|xact_abort|implicit_transactions|lock_timeout|deadlock_priority|numeric_roundabort|cursor_close_on_commit|rowcount)\b)"

    Public Sub New(ByVal DbFile As String)
        SyncLock FileLocks
            If Not FileLocks.ContainsKey(DbFile) Then FileLocks(DbFile) = New Object
            FileLock = FileLocks(DbFile)
        End SyncLock
        SyncLock FileLock
            Dim IsNew As Boolean = Not File.Exists(DbFile)
            Conn = New SqliteConnection("Data Source=" & DbFile)
            Conn.Open()
            If IsNew Then
                For Each r As StatementResult In Execute(File.ReadAllText(SchemaFile), Nothing)
                    If r.ErrorText IsNot Nothing Then
                        Conn.Close()
                        File.Delete(DbFile)
                        Throw New InvalidDataException("schema: " & r.ErrorText)
                    End If
                Next
            End If
        End SyncLock
    End Sub

    Public Sub ResetOptions()
        FmtOnly = False
        BrowseMode = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Close()
    End Sub

    Public Shared Function DateText(ByVal d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ValueText(ByVal Value As Object) As String
        If TypeOf Value Is Date Then Return DateText(CDate(Value))
        If TypeOf Value Is Boolean Then Return If(CBool(Value), "1", "0")
        Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Runs a batch, or with Params the statement of an sp_executesql call, whose SET options end
    ''' with it as SQL Server's do.
    ''' </summary>
    Public Function Execute(ByVal Sql As String, ByVal Params As Dictionary(Of String, Object)) As List(Of StatementResult)
        Dim Results As New List(Of StatementResult)
        Dim Saved() As Boolean = {FmtOnly, BrowseMode}
        ' Statements on one database file run one at a time across all sessions in this stub,
        ' whereas SQL Server lets sessions run at once.
        SyncLock FileLock
            Literals = New List(Of String)
            Dim Statements As List(Of String) = Split(Protect(Sql))
            Dim i As Integer = 0
            While i < Statements.Count
                Dim s As String = Statements(i)
                ' An IF here governs only the single statement after it, and an ELSE only when it
                ' is the statement two places on. No BEGIN...END block is grouped, unlike SQL
                ' Server, where IF and ELSE can each govern such a block.
                Dim Cond As Match = Regex.Match(s, "^if\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If Cond.Success Then
                    Dim Test As StatementResult = Run("select case when " & Rewrite(Cond.Groups(1).Value) & " then 1 else 0 end", Params)
                    Dim HasElse As Boolean = i + 2 < Statements.Count AndAlso Statements(i + 2).ToLowerInvariant() = "else"
                    If Test.ErrorText IsNot Nothing Then
                        Results.Add(Test)
                    ElseIf Convert.ToInt64(Test.Rows(0)(0)) = 1 Then
                        If i + 1 < Statements.Count Then Results.Add(RunStatement(Statements(i + 1), Params))
                    ElseIf HasElse AndAlso i + 3 < Statements.Count Then
                        Results.Add(RunStatement(Statements(i + 3), Params))
                    End If
                    i += If(HasElse, 4, 2)
                Else
                    Results.Add(RunStatement(s, Params))
                    i += 1
                End If
            End While
        End SyncLock
        If Params IsNot Nothing Then
            FmtOnly = Saved(0)
            BrowseMode = Saved(1)
        End If
        Return Results
    End Function

#Region "Splitting"
    ''' <summary>
    ''' Takes out comments and string literals (N'...' becomes '...'); each literal is replaced by a
    ''' marker that Restore puts back, so that rewriting never touches what a string holds.
    ''' </summary>
    Function Protect(ByVal Sql As String) As String
        Dim Sb As New StringBuilder
        Dim i As Integer = 0
        While i < Sql.Length
            Dim ch As Char = Sql(i)
            If ch = "'"c Then
                Dim j As Integer = i + 1
                Do While j < Sql.Length
                    If Sql(j) = "'"c Then
                        If j + 1 < Sql.Length AndAlso Sql(j + 1) = "'"c Then
                            j += 2
                            Continue Do
                        End If
                        Exit Do
                    End If
                    j += 1
                Loop
                If Sb.Length > 0 AndAlso (Sb(Sb.Length - 1) = "N"c OrElse Sb(Sb.Length - 1) = "n"c) AndAlso (Sb.Length = 1 OrElse Not (Char.IsLetterOrDigit(Sb(Sb.Length - 2)) OrElse Sb(Sb.Length - 2) = "_"c)) Then Sb.Length -= 1
                Sb.Append(Lit(Sql.Substring(i, Math.Min(j + 1, Sql.Length) - i)))
                i = j + 1
            ElseIf ch = "-"c AndAlso i + 1 < Sql.Length AndAlso Sql(i + 1) = "-"c Then
                While i < Sql.Length AndAlso Sql(i) <> vbLf
                    i += 1
                End While
            ElseIf ch = "/"c AndAlso i + 1 < Sql.Length AndAlso Sql(i + 1) = "*"c Then
                Dim e As Integer = Sql.IndexOf("*/", i + 2)
                i = If(e < 0, Sql.Length, e + 2)
                Sb.Append(" ")
            Else
                Sb.Append(ch)
                i += 1
            End If
        End While
        Return Sb.ToString()
    End Function

    Function Lit(ByVal Text As String) As String
        Literals.Add(Text)
        Return ChrW(1) & (Literals.Count - 1) & ChrW(1)
    End Function

    Function Restore(ByVal Code As String) As String
        Return Regex.Replace(Code, ChrW(1) & "(\d+)" & ChrW(1), Function(m) Literals(Integer.Parse(m.Groups(1).Value)))
    End Function

    ''' <summary>
    ''' Splits a batch at semicolons and where a new statement begins outside parentheses, as
    ''' T-SQL allows statements to follow each other without a separator.
    ''' </summary>
    Shared Function Split(ByVal Code As String) As List(Of String)
        Dim Parts As New List(Of String)
        Dim Depth As Integer = 0, CaseDepth As Integer = 0, Start As Integer = 0
        Dim i As Integer = 0
        While i < Code.Length
            Dim ch As Char = Code(i)
            If ch = "("c Then
                Depth += 1
            ElseIf ch = ")"c Then
                Depth -= 1
            ElseIf ch = ";"c AndAlso Depth = 0 Then
                AddPart(Parts, Code.Substring(Start, i - Start))
                Start = i + 1
            ElseIf Char.IsLetter(ch) AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(Code(i - 1)) OrElse Code(i - 1) = "_"c OrElse Code(i - 1) = "@"c OrElse Code(i - 1) = "."c)) Then
                Dim Word As Match = Regex.Match(Code.Substring(i), "^\w+")
                Dim w As String = Word.Value.ToLowerInvariant()
                If w = "case" Then CaseDepth += 1
                If w = "end" AndAlso CaseDepth > 0 Then CaseDepth -= 1
                If Depth = 0 AndAlso Not (w = "else" AndAlso CaseDepth > 0) AndAlso Regex.IsMatch(Code.Substring(i), "^(" & StatementStart & ")\b", RegexOptions.IgnoreCase) Then
                    AddPart(Parts, Code.Substring(Start, i - Start))
                    Start = i
                End If
                i += Word.Length
                Continue While
            End If
            i += 1
        End While
        AddPart(Parts, Code.Substring(Start))
        Return Parts
    End Function

    Shared Sub AddPart(ByVal Parts As List(Of String), ByVal Part As String)
        If Part.Trim() <> "" Then Parts.Add(Part.Trim())
    End Sub

    ''' <summary>
    ''' The index of the parenthesis that closes the one at Open.
    ''' </summary>
    Shared Function Closing(ByVal Code As String, ByVal Open As Integer) As Integer
        Dim Depth As Integer = 0
        For i As Integer = Open To Code.Length - 1
            If Code(i) = "("c Then Depth += 1
            If Code(i) = ")"c Then
                Depth -= 1
                If Depth = 0 Then Return i
            End If
        Next
        Return Code.Length - 1
    End Function

    ''' <summary>
    ''' Splits at commas outside parentheses.
    ''' </summary>
    Shared Function TopLevel(ByVal Code As String, ByVal Separator As Char) As List(Of String)
        Dim Parts As New List(Of String)
        Dim Depth As Integer = 0, Start As Integer = 0
        For i As Integer = 0 To Code.Length - 1
            If Code(i) = "("c Then Depth += 1
            If Code(i) = ")"c Then Depth -= 1
            If Code(i) = Separator AndAlso Depth = 0 Then
                Parts.Add(Code.Substring(Start, i - Start))
                Start = i + 1
            End If
        Next
        Parts.Add(Code.Substring(Start))
        Return Parts
    End Function

    ''' <summary>
    ''' The position of a keyword outside parentheses, or -1.
    ''' </summary>
    Shared Function FindTop(ByVal Code As String, ByVal Keyword As String, ByVal From As Integer) As Integer
        Dim Depth As Integer = 0
        For i As Integer = 0 To Code.Length - 1
            If Code(i) = "("c Then Depth += 1
            If Code(i) = ")"c Then Depth -= 1
            If i >= From AndAlso Depth = 0 AndAlso Regex.IsMatch(Code.Substring(i), "^" & Keyword & "\b", RegexOptions.IgnoreCase) AndAlso (i = 0 OrElse Not Char.IsLetterOrDigit(Code(i - 1))) Then Return i
        Next
        Return -1
    End Function
#End Region

#Region "Rewriting"
    Function NowExpr() As String
        Return "strftime(" & Lit("'%Y-%m-%d %H:%M:%S'") & "," & Lit("'now'") & "," & Lit("'localtime'") & ")"
    End Function

    ''' <summary>
    ''' Replaces each call of a T-SQL function by what Make builds from its arguments.
    ''' </summary>
    Function RewriteCalls(ByVal Code As String, ByVal Name As String, ByVal Make As Func(Of List(Of String), String)) As String
        Dim Found As Match = Regex.Match(Code, "\b" & Name & "\s*\(", RegexOptions.IgnoreCase)
        While Found.Success
            Dim Open As Integer = Found.Index + Found.Length - 1
            Dim Close As Integer = Closing(Code, Open)
            Dim Args As List(Of String) = TopLevel(Code.Substring(Open + 1, Close - Open - 1), ","c)
            Code = Code.Substring(0, Found.Index) & Make(Args) & Code.Substring(Close + 1)
            Found = Regex.Match(Code, "\b" & Name & "\s*\(", RegexOptions.IgnoreCase)
        End While
        Return Code
    End Function

    ''' <summary>
    ''' The T-SQL forms of data statements that SQLite writes otherwise.
    ''' </summary>
    Function Rewrite(ByVal Code As String) As String
        Code = Regex.Replace(Code, "\bwith\s*\(\s*nolock\s*\)", " ", RegexOptions.IgnoreCase)
        ' GETDATE becomes local time to the whole second in this stub, while SQL Server's GETDATE
        ' carries fractions of a second.
        Code = Regex.Replace(Code, "\bgetdate\s*\(\s*\)", Function(m) NowExpr(), RegexOptions.IgnoreCase)
        Code = RewriteCalls(Code, "dateadd", Function(a) "datetime(" & a(2) & ",(" & a(1) & ")||" & Lit("' " & DatePart(a(0)) & "'") & ")")
        ' A third CHARINDEX argument, the start position, is dropped in this stub, while SQL
        ' Server begins the search there.
        Code = RewriteCalls(Code, "charindex", Function(a) "instr(" & a(1) & "," & a(0) & ")")
        ' Only ProductVersion gives a value, and that value is fixed. Every other SERVERPROPERTY
        ' is NULL in this stub, unlike SQL Server.
        Code = RewriteCalls(Code, "serverproperty", Function(a) If(Restore(a(0)).Trim().ToLowerInvariant() = "'productversion'", Lit("'11.0.2100.60'"), "null"))
        Code = Regex.Replace(Code, "\bsubstring\s*\(", "substr(", RegexOptions.IgnoreCase)
        Code = Regex.Replace(Code, "\bsys\.database_files\b", Function(m) "(select seq+1 as file_id, name, file as physical_name from pragma_database_list where name=" & Lit("'main'") & ")", RegexOptions.IgnoreCase)
        ' Only a numeric TOP at the very start of the statement becomes LIMIT. A TOP with a
        ' variable, or a TOP inside a subquery, reaches SQLite unchanged and fails there, though
        ' SQL Server takes both.
        Dim Top As Match = Regex.Match(Code, "^\s*select\s+(distinct\s+)?top\s*\(?\s*(\d+)\s*\)?\s", RegexOptions.IgnoreCase)
        If Top.Success Then Code = "select " & Top.Groups(1).Value & Code.Substring(Top.Length) & " limit " & Top.Groups(2).Value
        Code = RewriteValues(Code)
        Return RewriteUpdateFrom(Code)
    End Function

    Shared Function DatePart(ByVal Unit As String) As String
        Select Case Unit.Trim().ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return "year"
            Case "month", "mm", "m" : Return "month"
            Case "day", "dd", "d", "dayofyear", "dy", "y" : Return "day"
            Case "hour", "hh" : Return "hour"
            Case "minute", "mi", "n" : Return "minute"
            ' Week, quarter, weekday, millisecond and any other unit not listed above are added as
            ' seconds in this stub, unlike SQL Server, which adds them in their own unit.
            Case Else : Return "second"
        End Select
    End Function

    ''' <summary>
    ''' (values (...), ...) AS em (a, b) becomes (select column1 as a, column2 as b from (values ...)) AS em.
    ''' </summary>
    Shared Function RewriteValues(ByVal Code As String) As String
        Dim From As Integer = 0
        Do
            Dim Found As Match = Regex.Match(Code.Substring(From), "\(\s*values\s*\(", RegexOptions.IgnoreCase)
            If Not Found.Success Then Return Code
            Dim Open As Integer = From + Found.Index
            Dim Close As Integer = Closing(Code, Open)
            Dim Named As Match = Regex.Match(Code.Substring(Close + 1), "^\s*as\s+(\w+)\s*\(([^()]*)\)", RegexOptions.IgnoreCase)
            If Named.Success Then
                Dim Names As List(Of String) = TopLevel(Named.Groups(2).Value, ","c)
                Dim Columns As New List(Of String)
                For i As Integer = 0 To Names.Count - 1
                    Columns.Add("column" & (i + 1) & " as " & Names(i).Trim())
                Next
                Dim Replacement As String = "(select " & String.Join(", ", Columns) & " from " & Code.Substring(Open, Close - Open + 1) & ") as " & Named.Groups(1).Value
                Code = Code.Substring(0, Open) & Replacement & Code.Substring(Close + 1 + Named.Length)
                From = Open + Replacement.Length
            Else
                From = Close + 1
            End If
        Loop
    End Function

    ''' <summary>
    ''' UPDATE t SET t.c = ... FROM t INNER JOIN (...) AS b ON cond becomes SQLite's
    ''' UPDATE t SET c = ... FROM (...) AS b WHERE cond; a FROM that names only t itself is dropped.
    ''' </summary>
    Shared Function RewriteUpdateFrom(ByVal Code As String) As String
        Dim Head As Match = Regex.Match(Code, "^\s*update\s+(\[?(\w+)\]?)\s+set\s", RegexOptions.IgnoreCase)
        If Not Head.Success Then Return Code
        Dim FromAt As Integer = FindTop(Code, "from", Head.Length)
        If FromAt < 0 Then Return Code
        Dim Target As String = Head.Groups(2).Value
        Dim Sets As New List(Of String)
        For Each Assign As String In TopLevel(Code.Substring(Head.Length, FromAt - Head.Length), ","c)
            Dim Eq As Integer = Assign.IndexOf("="c)
            Sets.Add(Regex.Replace(Assign.Substring(0, Eq), "^\s*\[?\w+\]?\.", " ") & Assign.Substring(Eq))
        Next
        Dim Rest As String = Code.Substring(FromAt + 4)
        Dim Self As String = "^\s*\[?" & Target & "\]?\s*"
        Dim Joined As Match = Regex.Match(Rest, Self & "(inner\s+)?join\s", RegexOptions.IgnoreCase)
        Dim NewCode As String = "update " & Head.Groups(1).Value & " set " & String.Join(",", Sets)
        If Joined.Success Then
            Dim Source As String = Rest.Substring(Joined.Length)
            Dim OnAt As Integer = FindTop(Source, "on", 0)
            Dim Cond As String = Source.Substring(OnAt + 2)
            Dim WhereAt As Integer = FindTop(Cond, "where", 0)
            If WhereAt >= 0 Then Cond = Cond.Substring(0, WhereAt) & " and (" & Cond.Substring(WhereAt + 5) & ")"
            Return NewCode & " from " & Source.Substring(0, OnAt) & " where " & Cond
        ElseIf Regex.IsMatch(Rest, Self & "(where\b|$)", RegexOptions.IgnoreCase) Then
            Return NewCode & " " & Regex.Replace(Rest, Self, " ", RegexOptions.IgnoreCase)
        End If
        Return Code
    End Function

    ''' <summary>
    ''' CREATE TABLE and CREATE INDEX in SQLite's form: plain type names, no filegroups or
    ''' clustering, an IDENTITY column as SQLite's autoincrementing key.
    ''' </summary>
    Function RewriteCreate(ByVal Code As String) As String
        Code = Regex.Replace(Code, "\[(\w+)\]", "$1")
        Code = Regex.Replace(Code, "\((\s*max\s*)\)", "", RegexOptions.IgnoreCase)
        Code = Regex.Replace(Code, "\b(non)?clustered\b|\b(textimage_)?on\s+primary\b", "", RegexOptions.IgnoreCase)
        Dim Identity As Match = Regex.Match(Code, "(\w+)\s+\w+(\s*\([\d,\s]*\))?\s+identity\s*(\(\s*\d+\s*,\s*\d+\s*\))?", RegexOptions.IgnoreCase)
        If Identity.Success Then
            Dim Col As String = Identity.Groups(1).Value
            Code = Code.Substring(0, Identity.Index) & Col & " INTEGER PRIMARY KEY AUTOINCREMENT" & Code.Substring(Identity.Index + Identity.Length)
            Code = Regex.Replace(Code, ",\s*(constraint\s+\w+\s+)?primary\s+key\s*\(\s*" & Col & "(\s+(asc|desc))?\s*\)", "", RegexOptions.IgnoreCase)
        End If
        Return Rewrite(Code)
    End Function
#End Region

#Region "Running"
    ''' <summary>
    ''' One T-SQL statement: SET options are kept for the session, DDL is rewritten here, the rest
    ''' goes through Rewrite. Under SET FMTONLY ON only a SELECT runs, and it returns no rows.
    ''' </summary>
    Function RunStatement(ByVal Code As String, ByVal Params As Dictionary(Of String, Object)) As StatementResult
        Dim First As String = Regex.Match(Code, "^\w+").Value.ToLowerInvariant()
        Dim Words As String = Regex.Replace(Code, "\s+", " ").ToLowerInvariant()
        ' Only FMTONLY and NO_BROWSETABLE are kept. Every other SET option, such as NOCOUNT,
        ' DATEFORMAT or XACT_ABORT, is accepted and has no effect in this stub, unlike SQL Server.
        If First = "set" Then
            If Words.StartsWith("set fmtonly ") Then FmtOnly = Words.EndsWith(" on")
            If Words.StartsWith("set no_browsetable ") Then BrowseMode = Words.EndsWith(" on")
            Return New StatementResult
        End If
        If FmtOnly AndAlso First <> "select" Then Return New StatementResult
        Select Case First
            Case "dbcc"
                If Words.StartsWith("dbcc shrink") Then Return Run("vacuum", Nothing)
                ' DBCC SHRINKDATABASE and SHRINKFILE run as VACUUM, and every other DBCC command
                ' fails in this stub, though SQL Server runs them.
                Return Failed("DBCC " & Words & " is not supported.")
            Case "create"
                Return Run(RewriteCreate(Code), Params)
            Case "alter"
                Return RunAlter(Regex.Replace(Code, "\[(\w+)\]", "$1"), Params)
            Case "else"
                Return Failed("Incorrect syntax near the keyword 'ELSE'.")
        End Select
        Return Run(Rewrite(Code), Params)
    End Function

    ''' <summary>
    ''' ALTER INDEX ... REBUILD reindexes the table; ADD CONSTRAINT ... DEFAULT (...) FOR c becomes a
    ''' trigger that fills c when an insert leaves it NULL; ADD of several columns adds all of them
    ''' or none.
    ''' </summary>
    Function RunAlter(ByVal Code As String, ByVal Params As Dictionary(Of String, Object)) As StatementResult
        Dim Index As Match = Regex.Match(Code, "^alter\s+index\s+\w+\s+on\s+(\w+)\s+rebuild", RegexOptions.IgnoreCase)
        If Index.Success Then Return Run("reindex " & Index.Groups(1).Value, Nothing)
        Dim Def As Match = Regex.Match(Code, "^alter\s+table\s+(\w+)\s+add\s+constraint\s+(\w+)\s+default\s*(.+?)\s+for\s+(\w+)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Def.Success Then
            Dim t As String = Def.Groups(1).Value, c As String = Def.Groups(4).Value
            ' The trigger fills c whenever the inserted value is NULL, so an explicit NULL is
            ' replaced too. A SQL Server default, by contrast, applies only when the insert leaves
            ' the column out or names DEFAULT.
            Return Run("create trigger " & Def.Groups(2).Value & " after insert on " & t & " for each row when new." & c & " is null begin update " & t & " set " & c & " = " & Rewrite(Def.Groups(3).Value) & " where rowid = new.rowid; end", Nothing)
        End If
        Dim Add As Match = Regex.Match(Code, "^alter\s+table\s+(\w+)\s+add\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not Add.Success Then Return Run(Rewrite(Code), Params)
        Run("savepoint add_columns", Nothing)
        For Each Column As String In TopLevel(Add.Groups(2).Value, ","c)
            Dim r As StatementResult = Run("alter table " & Add.Groups(1).Value & " add column " & RewriteCreate(Column), Nothing)
            If r.ErrorText IsNot Nothing Then
                Run("rollback to add_columns", Nothing)
                Run("release add_columns", Nothing)
                Return r
            End If
        Next
        Return Run("release add_columns", Nothing)
    End Function

    Shared Function Failed(ByVal Message As String) As StatementResult
        Return New StatementResult With {.ErrorText = Message}
    End Function

    ''' <summary>
    ''' Runs one SQLite statement and reads all that it returns, typed from each column's declared
    ''' type, or from its values where it has none.
    ''' </summary>
    Function Run(ByVal Code As String, ByVal Params As Dictionary(Of String, Object)) As StatementResult
        Dim Result As New StatementResult
        Dim Sql As String = Restore(Code)
        Dim Verb As String = Regex.Match(Sql, "^\s*(\w+)").Groups(1).Value.ToLowerInvariant()
        Try
            Using Cmd As New SqliteCommand(Sql, Conn)
                If Params IsNot Nothing Then
                    For Each p As KeyValuePair(Of String, Object) In Params
                        If Regex.IsMatch(Code, Regex.Escape(p.Key) & "\b", RegexOptions.IgnoreCase) Then Cmd.Parameters.AddWithValue(p.Key, p.Value)
                    Next
                End If
                Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                    If Reader.FieldCount > 0 Then
                        Result.Columns = New List(Of ResultColumn)
                        For i As Integer = 0 To Reader.FieldCount - 1
                            Result.Columns.Add(Declared(Reader.GetName(i), Reader.GetDataTypeName(i)))
                        Next
                        While Not FmtOnly AndAlso Reader.Read()
                            Dim Row(Reader.FieldCount - 1) As Object
                            For i As Integer = 0 To Reader.FieldCount - 1
                                Try
                                    Row(i) = Reader.GetValue(i)
                                Catch ex As Exception
                                    Row(i) = DBNull.Value
                                End Try
                            Next
                            Result.Rows.Add(Row)
                        End While
                        For i As Integer = 0 To Result.Columns.Count - 1
                            If Result.Columns(i).Kind Is Nothing Then Result.Columns(i).Kind = FromValues(Result.Rows, i)
                        Next
                        Result.HasCount = Not FmtOnly
                        Result.Count = Result.Rows.Count
                        Result.CurCmd = &HC1
                        If BrowseMode Then AddKeyInfo(Result, Sql)
                    Else
                        Dim Commands As New Dictionary(Of String, Integer) From {{"insert", &HC3}, {"delete", &HC4}, {"update", &HC5}}
                        If Commands.ContainsKey(Verb) Then
                            Result.HasCount = True
                            Result.Count = Reader.RecordsAffected
                            Result.CurCmd = Commands(Verb)
                        End If
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' The error text is SQLite's message, not the one SQL Server would give for the same
            ' fault.
            Result = Failed(ex.Message.Replace(vbCr, "").Replace(vbLf, " "))
        End Try
        Return Result
    End Function

    Shared Function Declared(ByVal Name As String, ByVal TypeName As String) As ResultColumn
        Dim c As New ResultColumn With {.Name = Name, .Kind = Nothing}
        Dim t As Match = Regex.Match(If(TypeName, ""), "^\s*(\w+)\s*(\(\s*(\d+)\s*(,\s*(\d+))?\s*\))?")
        ' smallint and tinyint are reported as int, date, smalldatetime and datetime2 as datetime,
        ' and money as numeric with precision 18 and scale 0. SQL Server reports each as its own
        ' type, money with scale 4.
        Select Case t.Groups(1).Value.ToLowerInvariant()
            Case "" : c.Kind = Nothing
            Case "int", "integer", "smallint", "tinyint" : c.Kind = "int"
            Case "bigint" : c.Kind = "bigint"
            Case "bit" : c.Kind = "bit"
            Case "float", "real" : c.Kind = "float"
            Case "datetime", "date", "smalldatetime", "datetime2" : c.Kind = "datetime"
            Case "numeric", "decimal", "money"
                c.Kind = "numeric"
                If t.Groups(3).Success Then c.Precision = CByte(t.Groups(3).Value)
                If t.Groups(5).Success Then c.Scale = CByte(t.Groups(5).Value)
            ' Every other declared type, char, varchar, text and binary types among them, is
            ' reported as nvarchar here, unlike SQL Server.
            Case Else : c.Kind = "nvarchar"
        End Select
        Return c
    End Function

    Shared Function FromValues(ByVal Rows As List(Of Object()), ByVal i As Integer) As String
        Dim Kind As String = "nvarchar"
        For Each Row As Object() In Rows
            Dim v As Object = Row(i)
            If IsDBNull(v) Then Continue For
            If TypeOf v Is Long Then
                If CLng(v) < Integer.MinValue OrElse CLng(v) > Integer.MaxValue Then
                    Kind = "bigint"
                ElseIf Kind <> "bigint" Then
                    Kind = "int"
                End If
            ElseIf TypeOf v Is Double Then
                Return "float"
            Else
                Return "nvarchar"
            End If
        Next
        Return Kind
    End Function

    ''' <summary>
    ''' Browse-mode metadata for a one-table SELECT: the table, and which columns are its key,
    ''' identity and NOT NULL columns.
    ''' </summary>
    Sub AddKeyInfo(ByVal Result As StatementResult, ByVal Sql As String)
        Dim Table As Match = Regex.Match(Sql, "\bfrom\s+\[?(\w+)\]?", RegexOptions.IgnoreCase)
        If Not Table.Success Then Return
        Result.TableName = Table.Groups(1).Value
        Dim Info As New Dictionary(Of String, Object())(StringComparer.OrdinalIgnoreCase)
        Using Cmd As New SqliteCommand("pragma table_info(" & Result.TableName & ")", Conn)
            Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                While Reader.Read()
                    Info(Reader.GetString(1)) = New Object() {Reader.GetString(2), Convert.ToInt32(Reader.GetValue(3)), Convert.ToInt32(Reader.GetValue(5))}
                End While
            End Using
        End Using
        Dim AutoIncrement As Boolean
        Using Cmd As New SqliteCommand("select sql from sqlite_master where type='table' and name=@t", Conn)
            Cmd.Parameters.AddWithValue("@t", Result.TableName)
            AutoIncrement = Convert.ToString(Cmd.ExecuteScalar()).ToLowerInvariant().Contains("autoincrement")
        End Using
        For Each c As ResultColumn In Result.Columns
            If Not Info.ContainsKey(c.Name) Then Continue For
            c.BaseTable = True
            c.IsKey = CInt(Info(c.Name)(2)) > 0
            c.IsIdentity = c.IsKey AndAlso AutoIncrement AndAlso CStr(Info(c.Name)(0)).ToLowerInvariant() = "integer"
            c.Nullable = CInt(Info(c.Name)(1)) = 0 AndAlso Not c.IsKey
        Next
    End Sub
#End Region
End Class
