' Stand-in for the Jet OLE DB provider (System.Data.OleDb, Microsoft.Jet.OLEDB.4.0) over SQLite
' (Mono.Data.Sqlite): the data reader. Each column keeps the type Jet gives its declared type
' (String, Int32, Double, Single, Boolean, DateTime, Byte()), and every value is converted to it.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbDataReader
        Inherits DbDataReader

        Private ReadOnly _record As Integer = -1
        Private ReadOnly _nomi As New List(Of String)
        Private ReadOnly _tipi As New List(Of JetSql.TipoJet)
        Private ReadOnly _righe As New List(Of Object())
        Private ReadOnly _schema As DataTable
        Private _riga As Integer = -1
        Private _chiuso As Boolean

        ' The reader of a statement that gives no rows.
        Friend Sub New(recordsAffected As Integer)
            _record = recordsAffected
        End Sub

        ' The rows are read at once and SQLite's statement ends here, so a reader that its caller
        ' never closes holds no lock on the tables.
        Friend Sub New(r As SqliteDataReader, chiavi As Boolean)
            Dim colonne As New List(Of Integer)
            Dim dichiarati As New List(Of String)
            For j As Integer = 0 To r.FieldCount - 1
                If r.GetName(j) = JetSql.ColonnaSegnaposto Then Continue For
                colonne.Add(j)
                _nomi.Add(r.GetName(j))
                dichiarati.Add(r.GetDataTypeName(j))
            Next
            Dim schema As DataTable = If(chiavi, r.GetSchemaTable(), Nothing)
            While r.Read()
                Dim v(colonne.Count - 1) As Object
                For i As Integer = 0 To colonne.Count - 1
                    v(i) = Grezzo(r, colonne(i))
                Next
                _righe.Add(v)
            End While
            ' A column with no declared type (an expression) takes its type from its values.
            For i As Integer = 0 To colonne.Count - 1
                _tipi.Add(If(dichiarati(i) <> "", JetSql.Tipo(dichiarati(i)), JetSql.TipoValori(_righe, i)))
            Next
            For Each v As Object() In _righe
                For i As Integer = 0 To v.Length - 1
                    v(i) = JetSql.Converti(v(i), _tipi(i).Tipo)
                Next
            Next
            If schema Is Nothing Then Return
            ' SQLite's schema (keys, NOT NULL, autoincrement, base table and column) with Jet's types.
            _schema = schema.Clone()
            For i As Integer = 0 To colonne.Count - 1
                _schema.ImportRow(schema.Rows(colonne(i)))
                Dim riga As DataRow = _schema.Rows(i)
                riga("ColumnOrdinal") = i
                riga("DataType") = _tipi(i).Tipo
                riga("ProviderType") = CInt(_tipi(i).Codice)
                riga("ColumnSize") = If(_tipi(i).Dimensione > 0, _tipi(i).Dimensione, -1)
                riga("IsLong") = _tipi(i).Dimensione = 0 AndAlso (_tipi(i).Tipo Is GetType(String) OrElse _tipi(i).Tipo Is GetType(Byte()))
            Next
        End Sub

        ' SQLite's own reading by declared type can refuse a stored text (a date it can't parse);
        ' the stored value is then read as it is.
        Private Shared Function Grezzo(r As SqliteDataReader, j As Integer) As Object
            If r.IsDBNull(j) Then Return DBNull.Value
            Try
                Return r.GetValue(j)
            Catch
                Try
                    Return r.GetString(j)
                Catch
                    Return r.GetDouble(j)
                End Try
            End Try
        End Function

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return _record
            End Get
        End Property
        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return _nomi.Count
            End Get
        End Property
        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return _righe.Count > 0
            End Get
        End Property
        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return _chiuso
            End Get
        End Property
        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property
        Public Overrides Function Read() As Boolean
            ' A closed reader gives False here, where the OleDb provider's reader throws
            ' InvalidOperationException.
            If _chiuso Then Return False
            _riga += 1
            Return _riga < _righe.Count
        End Function
        Public Overrides Function NextResult() As Boolean
            Return False
        End Function
        Public Overrides Sub Close()
            _chiuso = True
        End Sub
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides Function GetName(ordinal As Integer) As String
            Return _nomi(ordinal)
        End Function
        Public Overrides Function GetOrdinal(name As String) As Integer
            For i As Integer = 0 To _nomi.Count - 1
                If String.Equals(GetName(i), name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Throw New IndexOutOfRangeException(name)
        End Function
        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Return _tipi(ordinal).Tipo
        End Function
        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return "DBTYPE_" & _tipi(ordinal).Codice.ToString.ToUpperInvariant
        End Function
        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return TypeOf GetValue(ordinal) Is DBNull
        End Function
        Public Overrides Function GetValue(ordinal As Integer) As Object
            Return _righe(_riga)(ordinal)
        End Function
        Public Overrides Function GetValues(values As Object()) As Integer
            Dim n As Integer = Math.Min(values.Length, _nomi.Count)
            For i As Integer = 0 To n - 1
                values(i) = GetValue(i)
            Next
            Return n
        End Function
        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return GetValue(ordinal)
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property
        ''' <summary>
        ''' The typed getters convert the stored value with Visual Basic's conversions, so GetString
        ''' of a number gives its text and GetInt32 of a numeric string gives its number, where the
        ''' OleDb provider's reader throws InvalidCastException for a column whose type differs.
        ''' </summary>
        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return CBool(GetValue(ordinal))
        End Function
        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return CByte(GetValue(ordinal))
        End Function
        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return CChar(GetValue(ordinal))
        End Function
        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return CDate(GetValue(ordinal))
        End Function
        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return CDec(GetValue(ordinal))
        End Function
        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return CDbl(GetValue(ordinal))
        End Function
        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return CSng(GetValue(ordinal))
        End Function
        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return New Guid(GetValue(ordinal).ToString)
        End Function
        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return CShort(GetValue(ordinal))
        End Function
        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return CInt(GetValue(ordinal))
        End Function
        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return CLng(GetValue(ordinal))
        End Function
        Public Overrides Function GetString(ordinal As Integer) As String
            Return CStr(GetValue(ordinal))
        End Function
        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer As Byte(), bufferOffset As Integer, length As Integer) As Long
            Dim b As Byte() = CType(GetValue(ordinal), Byte())
            If buffer Is Nothing Then Return b.Length
            Dim n As Integer = CInt(Math.Max(0, Math.Min(length, b.Length - dataOffset)))
            Array.Copy(b, dataOffset, buffer, bufferOffset, n)
            Return n
        End Function
        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer As Char(), bufferOffset As Integer, length As Integer) As Long
            Dim s As String = GetString(ordinal)
            If buffer Is Nothing Then Return s.Length
            Dim n As Integer = CInt(Math.Max(0, Math.Min(length, s.Length - dataOffset)))
            s.CopyTo(CInt(dataOffset), buffer, bufferOffset, n)
            Return n
        End Function
        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function

        ' Given when the command ran with CommandBehavior.KeyInfo, as DbDataAdapter asks for it.
        Public Overrides Function GetSchemaTable() As DataTable
            ' A reader made without KeyInfo gives null here, unlike the OleDb provider, which
            ' gives a schema table for any command that returns rows.
            Return _schema
        End Function

    End Class

End Namespace
