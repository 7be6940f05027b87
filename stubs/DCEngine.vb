' Stand-in for the maker's site database engine (Calrevel.Data.DCEngine), which can't be had here.
' The site database is SQL Server; this engine hands the queries to SQLite through Microsoft.Data.Sqlite
' and runs them for real. The setting CALREVEL_SITE_DB (a SQLite connection string, such as
' "Data Source=site.db") says which database. The few T-SQL forms that clsPriceBook sends are rewritten
' into SQLite first; dates are stored as ISO text. A result set is held as a DataTable of Object columns,
' which PersistResultSet saves as XML with its schema and which a disconnected OpenResultSet reads back.
Imports System.Text.RegularExpressions
Imports Calrevel.Common.Logging
Imports Microsoft.Data.Sqlite

Namespace Calrevel.Data

    Public Class DCEngine

        Private ReadOnly m_ConnectionString As String = Environment.GetEnvironmentVariable("CALREVEL_SITE_DB")
        Private m_Results As DataTable
        Private m_Row As Integer
        Private m_NetworkFailure As Boolean

        ''' <summary>
        ''' Set by the caller: while True, OpenResultSet reads the persisted file instead of the database.
        ''' </summary>
        Public Property WorkDisconnected As Boolean

        ''' <summary>
        ''' True when the last OpenResultSet failed because the database could not be opened.
        ''' </summary>
        Public ReadOnly Property NetworkFailure As Boolean
            Get
                Return m_NetworkFailure
            End Get
        End Property

        Public Shared Function SQLServerStr(ByVal text As String) As String
            Return "'" & text.Replace("'", "''") & "'"
        End Function

        Public Function OpenResultSet(ByVal sql As String, ByVal fileName As String) As Boolean
            m_Results = New DataTable("ResultSet")
            m_Row = -1
            m_NetworkFailure = False
            Try
                If WorkDisconnected Then
                    m_Results.ReadXml(fileName)
                Else
                    Using connection = Connect(), command = connection.CreateCommand()
                        command.CommandText = ToSQLite(sql)
                        ' SQLite types each value on its own (a DECIMAL 6.00 is kept as the integer 6), so
                        ' the columns are of type Object and each value keeps the type that it comes with.
                        Using reader = command.ExecuteReader()
                            For column = 0 To reader.FieldCount - 1
                                m_Results.Columns.Add(reader.GetName(column), GetType(Object))
                            Next
                            Dim values(reader.FieldCount - 1) As Object
                            While reader.Read()
                                reader.GetValues(values)
                                m_Results.Rows.Add(values)
                            End While
                        End Using
                    End Using
                End If
                Return True
            Catch ex As Exception
                m_Results = Nothing
                Config.LogMessage("DCEngine", "OpenResultSet failed: " & ex.Message, Nothing)
                Return False
            End Try
        End Function

        Public Function PersistResultSet(ByVal fileName As String) As Boolean
            Try
                m_Results.WriteXml(fileName, XmlWriteMode.WriteSchema)
                Return True
            Catch ex As Exception
                Config.LogMessage("DCEngine", "PersistResultSet failed: " & ex.Message, Nothing)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Tries once to open the database again, within the minutes given, and says whether it could.
        ''' </summary>
        Public Function RetryBrokenConnection(ByVal minutes As Integer) As Boolean
            Try
                Connect().Dispose()
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function ResultsMoveNextRow() As Boolean
            If m_Results Is Nothing Then Return False
            m_Row += 1
            Return m_Row < m_Results.Rows.Count
        End Function

        Public Function ResultsValueNoNull(ByVal column As String, Optional ByVal defaultValue As Object = Nothing) As Object
            Dim value As Object = m_Results.Rows(m_Row)(column)
            Return If(IsDBNull(value), defaultValue, value)
        End Function

        Public Sub ResultsClear()
            m_Results = Nothing
        End Sub

        Private Function Connect() As SqliteConnection
            Dim connection As New SqliteConnection(m_ConnectionString)
            Try
                connection.Open()
                Return connection
            Catch
                m_NetworkFailure = True
                connection.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' "DECLARE @v ..." goes and "SET @v = x" puts x where @v stands; ISNULL and GETDATE() get their
        ''' SQLite names, and CAST and DATEADD are rewritten by Rewrite. SQLite orders a UNION only by
        ''' the names of its result columns, so the union becomes a subquery that the ORDER BY sorts.
        ''' </summary>
        Private Shared Function ToSQLite(ByVal sql As String) As String
            sql = Regex.Replace(sql, "^\s*DECLARE\s+@\w+\s+\w+\s*$", "", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            For Each setting As Match In Regex.Matches(sql, "^\s*SET\s+(@\w+)\s*=\s*(.+?)\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                sql = sql.Replace(setting.Value, "")
                sql = Regex.Replace(sql, setting.Groups(1).Value & "\b", Function(m) "(" & setting.Groups(2).Value & ")")
            Next
            sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bGETDATE\s*\(\s*\)", "datetime('now', 'localtime')", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "^(.*\bUNION\b.*?)\s*(\bORDER\s+BY\s+[^()]*)$", "SELECT * FROM ($1) $2", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Return Rewrite(sql)
        End Function

        ''' <summary>
        ''' CAST(FLOOR(CAST(x AS FLOAT)) AS DATETIME), the day of x, becomes datetime(date(x));
        ''' CAST(x AS DATETIME) becomes datetime(x); DATEADD(DAY, n, x) becomes datetime(x, 'n days').
        ''' </summary>
        Private Shared Function Rewrite(ByVal sql As String) As String
            Dim found As Match = Regex.Match(sql, "\b(CAST|DATEADD)\s*\(", RegexOptions.IgnoreCase)
            If Not found.Success Then Return sql
            Dim open As Integer = found.Index + found.Length - 1
            Dim close As Integer = open
            Dim depth As Integer = 0
            Dim quoted As Boolean = False
            Do
                Select Case sql(close)
                    Case "'"c : quoted = Not quoted
                    Case "("c : If Not quoted Then depth += 1
                    Case ")"c : If Not quoted Then depth -= 1
                End Select
                If depth = 0 Then Exit Do
                close += 1
            Loop
            Dim inner As String = sql.Substring(open + 1, close - open - 1)
            Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            Dim dayOf As Match = Regex.Match(inner, "^\s*FLOOR\s*\(\s*CAST\s*\((.*)\s+AS\s+FLOAT\s*\)\s*\)\s+AS\s+DATETIME\s*$", Options)
            Dim asDate As Match = Regex.Match(inner, "^(.*)\s+AS\s+DATETIME\s*$", Options)
            Dim addDays As Match = Regex.Match(inner, "^\s*DAY\s*,\s*([-+]?\d+)\s*,(.*)$", Options)
            Dim isCast As Boolean = found.Groups(1).Value.Equals("CAST", StringComparison.OrdinalIgnoreCase)
            Dim text As String
            If Not isCast AndAlso addDays.Success Then
                text = "datetime(" & Rewrite(addDays.Groups(2).Value) & ", '" & addDays.Groups(1).Value & " days')"
            ElseIf isCast AndAlso dayOf.Success Then
                text = "datetime(date(" & Rewrite(dayOf.Groups(1).Value) & "))"
            ElseIf isCast AndAlso asDate.Success Then
                text = "datetime(" & Rewrite(asDate.Groups(1).Value) & ")"
            Else
                text = sql.Substring(found.Index, open - found.Index + 1) & Rewrite(inner) & ")"
            End If
            Return sql.Substring(0, found.Index) & text & Rewrite(sql.Substring(close + 1))
        End Function

    End Class

End Namespace
