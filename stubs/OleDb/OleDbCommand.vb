' Stand-in for the Jet OLE DB provider (System.Data.OleDb, Microsoft.Jet.OLEDB.4.0) over SQLite
' (Mono.Data.Sqlite): commands, parameters and the data adapter. The SQL is Jet's; JetSql turns it
' into SQLite's before it runs.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbCommand
        Inherits DbCommand

        Private _testo As String = ""
        Private _cn As OleDbConnection
        Private _transazione As DbTransaction
        Private ReadOnly _parametri As New OleDbParameterCollection

        Public Sub New()
        End Sub
        Public Sub New(cmdText As String, connection As OleDbConnection)
            _testo = cmdText
            _cn = connection
        End Sub

        Public Overrides Property CommandText As String
            Get
                Return _testo
            End Get
            Set(value As String)
                _testo = If(value, "")
            End Set
        End Property
        Public Overrides Property CommandTimeout As Integer = 30
        ''' <summary>
        ''' CommandType is stored but never read, so text marked StoredProcedure or TableDirect
        ''' still runs as plain SQL, unlike the real OleDbCommand.
        ''' </summary>
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Public Shadows Property Connection As OleDbConnection
            Get
                Return _cn
            End Get
            Set(value As OleDbConnection)
                _cn = value
            End Set
        End Property
        Protected Overrides Property DbConnection As DbConnection
            Get
                Return _cn
            End Get
            Set(value As DbConnection)
                _cn = CType(value, OleDbConnection)
            End Set
        End Property
        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return _transazione
            End Get
            Set(value As DbTransaction)
                ' The transaction is kept but never handed to the SQLite command, whereas OleDb
                ' runs the command within it.
                _transazione = value
            End Set
        End Property
        Public Shadows ReadOnly Property Parameters As OleDbParameterCollection
            Get
                Return _parametri
            End Get
        End Property
        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return _parametri
            End Get
        End Property
        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New OleDbParameter()
        End Function
        ''' <summary>
        ''' Cancel and Prepare do nothing in this stub, whereas OleDb asks the provider to stop or
        ''' prepare the command.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub
        Public Overrides Sub Prepare()
        End Sub

        ' The SQLite command for the translated text, with the parameters bound by position as Jet does.
        Private Function Prepara(t As JetSql.Traduzione) As SqliteCommand
            If _cn Is Nothing OrElse _cn.State <> ConnectionState.Open Then Throw New InvalidOperationException("The command's connection is not open.")
            If t.Parametri > _parametri.Count Then Throw New InvalidOperationException("No value given for one or more required parameters.")
            Dim c As New SqliteCommand(t.Testo, _cn.Sqlite)
            c.CommandTimeout = CommandTimeout
            For k As Integer = 0 To t.Parametri - 1
                c.Parameters.Add(New SqliteParameter("@p" & k, JetSql.ValoreSqlite(_parametri(k).Value)))
            Next
            Return c
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Return Esegui(JetSql.Traduci(_testo))
        End Function
        Private Function Esegui(t As JetSql.Traduzione) As Integer
            Dim n As Integer
            Using c As SqliteCommand = Prepara(t)
                n = c.ExecuteNonQuery()
            End Using
            ' A column added to a table made without columns takes the place of the filler column.
            If t.TabellaModificata <> "" Then
                Dim cc As List(Of String()) = _cn.ColonneTabella(t.TabellaModificata, True)
                If cc.Count > 1 AndAlso cc.Exists(Function(x) x(0) = JetSql.ColonnaSegnaposto) Then
                    _cn.EseguiSqlite("ALTER TABLE " & JetSql.Parentesi(t.TabellaModificata) & " DROP COLUMN " & JetSql.Parentesi(JetSql.ColonnaSegnaposto))
                End If
            End If
            Return If(t.Modifica, n, -1)
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Using r As OleDbDataReader = ExecuteReader()
                If r.FieldCount > 0 AndAlso r.Read() Then Return r.GetValue(0)
            End Using
            Return Nothing
        End Function

        Public Shadows Function ExecuteReader() As OleDbDataReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function
        ''' <summary>
        ''' Of the behavior flags only KeyInfo reaches the reader; CloseConnection and the rest are
        ''' ignored, while OleDb closes the connection along with the reader when CloseConnection is
        ''' given.
        ''' </summary>
        Public Shadows Function ExecuteReader(behavior As CommandBehavior) As OleDbDataReader
            Dim t As JetSql.Traduzione = JetSql.Traduci(_testo)
            ' A statement that gives no rows runs to its end here, so it holds nothing open even
            ' when the caller never closes the reader; the reader only carries RecordsAffected.
            If Not t.Interrogazione Then Return New OleDbDataReader(Esegui(t))
            Using c As SqliteCommand = Prepara(t), r As SqliteDataReader = c.ExecuteReader()
                Return New OleDbDataReader(r, (behavior And CommandBehavior.KeyInfo) <> 0)
            End Using
        End Function
        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return ExecuteReader(behavior)
        End Function

    End Class

    Public NotInheritable Class OleDbParameter
        Inherits DbParameter

        Public Sub New()
        End Sub
        ' As with OLE DB, a second argument that is not an OleDbType (the code passes a SqlDbType) is the value.
        Public Sub New(name As String, value As Object)
            ParameterName = name
            Me.Value = value
        End Sub

        ''' <summary>
        ''' DbType stays Object whatever Value holds, while OleDb infers it from the value; this
        ''' stub also has no OleDbType property.
        ''' </summary>
        Public Overrides Property DbType As DbType = DbType.Object
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property ParameterName As String = ""
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumn As String = ""
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value As Object
        Public Overrides Sub ResetDbType()
            DbType = DbType.Object
        End Sub
    End Class

    Public NotInheritable Class OleDbParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly l As New List(Of OleDbParameter)

        Public Overloads Function Add(value As OleDbParameter) As OleDbParameter
            ' The same parameter may be added twice or to two collections here; OleDb throws an
            ' ArgumentException for that.
            l.Add(value)
            Return value
        End Function
        Default Public Shadows Property Item(index As Integer) As OleDbParameter
            Get
                Return l(index)
            End Get
            Set(value As OleDbParameter)
                l(index) = value
            End Set
        End Property
        Public Overrides ReadOnly Property Count As Integer
            Get
                Return l.Count
            End Get
        End Property
        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return l
            End Get
        End Property
        Public Overloads Overrides Function Add(value As Object) As Integer
            l.Add(CType(value, OleDbParameter))
            Return l.Count - 1
        End Function
        Public Overrides Sub AddRange(values As Array)
            For Each v As Object In values
                Add(v)
            Next
        End Sub
        Public Overrides Sub Clear()
            l.Clear()
        End Sub
        Public Overloads Overrides Function Contains(value As Object) As Boolean
            Return l.Contains(TryCast(value, OleDbParameter))
        End Function
        Public Overloads Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function
        Public Overrides Sub CopyTo(array As Array, index As Integer)
            CType(l, ICollection).CopyTo(array, index)
        End Sub
        Public Overrides Function GetEnumerator() As IEnumerator
            Return l.GetEnumerator()
        End Function
        Protected Overloads Overrides Function GetParameter(index As Integer) As DbParameter
            Return l(index)
        End Function
        Protected Overloads Overrides Function GetParameter(parameterName As String) As DbParameter
            ' An unknown name makes IndexOf give -1 and so an ArgumentOutOfRangeException from the
            ' list, here and in RemoveAt and SetParameter by name, where OleDb throws
            ' IndexOutOfRangeException.
            Return l(IndexOf(parameterName))
        End Function
        Public Overloads Overrides Function IndexOf(value As Object) As Integer
            Return l.IndexOf(TryCast(value, OleDbParameter))
        End Function
        Public Overloads Overrides Function IndexOf(parameterName As String) As Integer
            Return l.FindIndex(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Overrides Sub Insert(index As Integer, value As Object)
            l.Insert(index, CType(value, OleDbParameter))
        End Sub
        Public Overrides Sub Remove(value As Object)
            l.Remove(CType(value, OleDbParameter))
        End Sub
        Public Overloads Overrides Sub RemoveAt(index As Integer)
            l.RemoveAt(index)
        End Sub
        Public Overloads Overrides Sub RemoveAt(parameterName As String)
            l.RemoveAt(IndexOf(parameterName))
        End Sub
        Protected Overloads Overrides Sub SetParameter(index As Integer, value As DbParameter)
            l(index) = CType(value, OleDbParameter)
        End Sub
        Protected Overloads Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            l(IndexOf(parameterName)) = CType(value, OleDbParameter)
        End Sub
    End Class

    ' Fill comes from DbDataAdapter; the reader gives it Jet's column types and keys.
    Public NotInheritable Class OleDbDataAdapter
        Inherits DbDataAdapter

        Public Sub New(selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub
    End Class

End Namespace
