' Stand-in for the Jet OLE DB provider (System.Data.OleDb, Microsoft.Jet.OLEDB.4.0) over SQLite
' (Mono.Data.Sqlite): the connection and its schema rowsets. A .mdb file is a SQLite file.
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
        Public Shared ReadOnly Columns As New Guid("c8b52214-5cf3-11ce-ade5-00aa0044773d")
    End Class

    ' The OLE DB type codes that the schema rowsets and the readers report.
    Public Enum OleDbType
        SmallInt = 2
        [Integer] = 3
        [Single] = 4
        [Double] = 5
        Currency = 6
        [Date] = 7
        [Boolean] = 11
        UnsignedTinyInt = 17
        Binary = 128
        WChar = 130
        Numeric = 131
    End Enum

    Public NotInheritable Class OleDbConnection
        Inherits DbConnection

        Private _stringa As String = ""
        Private _percorso As String = ""
        Friend Sqlite As SqliteConnection

        ' Only "Data Source" is used; the provider, the password and the other Jet keys are ignored.
        Public Overrides Property ConnectionString As String
            Get
                Return _stringa
            End Get
            Set(value As String)
                ' Any string is accepted here, while OleDb parses the string on assignment and
                ' throws on a malformed one.
                _stringa = If(value, "")
            End Set
        End Property
        Public Overrides ReadOnly Property Database As String
            Get
                Return ""
            End Get
        End Property
        Public Overrides ReadOnly Property DataSource As String
            Get
                Return _percorso
            End Get
        End Property
        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return "04.00.0000"
            End Get
        End Property
        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return If(Sqlite Is Nothing, ConnectionState.Closed, Sqlite.State)
            End Get
        End Property

        ''' <summary>
        ''' A missing file raises FileNotFoundException here, where the Jet provider raises an
        ''' OleDbException.
        ''' </summary>
        Public Overrides Sub Open()
            If Sqlite IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
            _percorso = ""
            For Each parte As String In _stringa.Split(";"c)
                Dim k As Integer = parte.IndexOf("="c)
                If k > 0 AndAlso String.Equals(parte.Substring(0, k).Trim, "Data Source", StringComparison.OrdinalIgnoreCase) Then
                    _percorso = parte.Substring(k + 1).Trim.Trim(""""c)
                End If
            Next
            If _percorso = "" Then Throw New InvalidOperationException("The ConnectionString has no Data Source.")
            ' The native library does not go through MONO_IOMAP, so the path gets this system's separator.
            Dim p As String = _percorso.Replace("\"c, Path.DirectorySeparatorChar)
            ' Jet opens only an existing database.
            If Not File.Exists(p) Then Throw New FileNotFoundException("Could not find file '" & _percorso & "'.", _percorso)
            JetSql.RegistraFunzioni()
            Dim cn As New SqliteConnection("Data Source=" & p)
            cn.Open()
            Sqlite = cn
            OnStateChange(New StateChangeEventArgs(ConnectionState.Closed, ConnectionState.Open))
        End Sub

        Public Overrides Sub Close()
            If Sqlite Is Nothing Then Return
            Sqlite.Close()
            Sqlite.Dispose()
            Sqlite = Nothing
            OnStateChange(New StateChangeEventArgs(ConnectionState.Open, ConnectionState.Closed))
        End Sub

        Public Shadows Function CreateCommand() As OleDbCommand
            Return New OleDbCommand("", Me)
        End Function
        Protected Overrides Function CreateDbCommand() As DbCommand
            Return CreateCommand()
        End Function
        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            ' Transactions always throw here, unlike OleDb, whose BeginTransaction starts one on
            ' the Jet provider.
            Throw New NotSupportedException("Transactions are not provided by this stand-in.")
        End Function
        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException()
        End Sub

        ' Runs one SQLite statement (already in SQLite's dialect) and gives the rows changed.
        Friend Function EseguiSqlite(sql As String) As Integer
            Using c As New SqliteCommand(sql, Sqlite)
                Return c.ExecuteNonQuery()
            End Using
        End Function

        ' Name, declared type and NOT NULL flag of each column of a table, from SQLite's catalogue;
        ' the filler column of a table made without columns only when asked for.
        Friend Function ColonneTabella(tabella As String, Optional conSegnaposto As Boolean = False) As List(Of String())
            Dim l As New List(Of String())
            Using c As New SqliteCommand("PRAGMA table_info(" & JetSql.Parentesi(tabella) & ")", Sqlite), r As SqliteDataReader = c.ExecuteReader()
                While r.Read()
                    If conSegnaposto OrElse r.GetValue(1).ToString <> JetSql.ColonnaSegnaposto Then
                        l.Add(New String() {r.GetValue(1).ToString, r.GetValue(2).ToString, r.GetValue(3).ToString})
                    End If
                End While
            End Using
            Return l
        End Function

        ' Names and kinds ("TABLE" or "VIEW") of the tables, in name order, without SQLite's own.
        Private Function Tabelle() As List(Of String())
            Dim l As New List(Of String())
            Using c As New SqliteCommand("SELECT name, type FROM sqlite_master WHERE type IN ('table','view') ORDER BY name", Sqlite), r As SqliteDataReader = c.ExecuteReader()
                While r.Read()
                    Dim nome As String = r.GetValue(0).ToString
                    If Not nome.StartsWith("sqlite_", StringComparison.OrdinalIgnoreCase) Then l.Add(New String() {nome, r.GetValue(1).ToString.ToUpperInvariant})
                End While
            End Using
            Return l
        End Function

        ' The Tables and Columns rowsets with the restrictions {catalog, schema, table, type|column}.
        Public Function GetOleDbSchemaTable(schema As Guid, restrictions As Object()) As DataTable
            If Sqlite Is Nothing Then Throw New InvalidOperationException("The connection is closed.")
            Dim filtro = Function(k As Integer, valore As String) restrictions Is Nothing OrElse restrictions.Length <= k OrElse restrictions(k) Is Nothing OrElse IsDBNull(restrictions(k)) OrElse String.Equals(restrictions(k).ToString, valore, StringComparison.OrdinalIgnoreCase)
            ' The rowsets carry only these few columns, and the Tables one reports only TABLE or
            ' VIEW, while the Jet rowsets also have catalog, schema, description and date columns
            ' and kinds such as SYSTEM TABLE.
            Dim dt As New DataTable(If(schema = OleDbSchemaGuid.Tables, "Tables", "Columns"))
            If schema = OleDbSchemaGuid.Tables Then
                dt.Columns.Add("TABLE_NAME", GetType(String))
                dt.Columns.Add("TABLE_TYPE", GetType(String))
                For Each t As String() In Tabelle()
                    If filtro(2, t(0)) AndAlso filtro(3, t(1)) Then dt.Rows.Add(t(0), t(1))
                Next
            ElseIf schema = OleDbSchemaGuid.Columns Then
                dt.Columns.Add("TABLE_NAME", GetType(String))
                dt.Columns.Add("COLUMN_NAME", GetType(String))
                dt.Columns.Add("ORDINAL_POSITION", GetType(Long))
                dt.Columns.Add("IS_NULLABLE", GetType(Boolean))
                dt.Columns.Add("DATA_TYPE", GetType(Integer))
                dt.Columns.Add("CHARACTER_MAXIMUM_LENGTH", GetType(Long))
                For Each t As String() In Tabelle()
                    If Not filtro(2, t(0)) Then Continue For
                    Dim n As Long = 0
                    For Each c As String() In ColonneTabella(t(0))
                        n += 1
                        If Not filtro(3, c(0)) Then Continue For
                        Dim tipo As JetSql.TipoJet = JetSql.Tipo(c(1))
                        dt.Rows.Add(t(0), c(0), n, c(2) = "0", CInt(tipo.Codice), If(tipo.Tipo Is GetType(String), CObj(If(tipo.Dimensione > 0, tipo.Dimensione, 536870910L)), DBNull.Value))
                    Next
                Next
            Else
                ' Any other schema GUID throws, though OleDb supplies many more rowsets.
                Throw New NotSupportedException("Schema rowset " & schema.ToString & " is not provided by this stand-in.")
            End If
            Return dt
        End Function

    End Class

End Namespace
