' Stand-in for the Jet OLE DB provider (System.Data.OleDb, Microsoft.Jet.OLEDB.4.0) over SQLite
' (Mono.Data.Sqlite): Jet's SQL dialect turned into SQLite's, Jet's types, and Jet's functions and
' LIKE registered as SQLite functions.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Friend NotInheritable Class JetSql

        ' SQLite has no table without columns: CREATE TABLE [x] with none gets this one, which
        ' readers and schema rowsets never show and the first added column replaces.
        Friend Const ColonnaSegnaposto As String = "~jet"
        Private Const FormatoData As String = "yyyy-MM-dd HH:mm:ss"
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
        Private Shared ReadOnly FunzioniJet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "year", "month", "day", "hour", "minute", "second", "weekday", "now", "date", "time", "dateadd", "datediff",
            "datevalue", "cdate", "format", "len", "mid", "left", "right", "ucase", "lcase", "instr", "cstr", "cint",
            "clng", "cdbl", "csng", "cbool", "val", "int", "fix"}
        Private Shared _registrate As Boolean

        Friend Class Traduzione
            Friend Testo As String
            Friend Parametri As Integer
            Friend Interrogazione As Boolean        ' gives rows
            Friend Modifica As Boolean              ' INSERT, UPDATE or DELETE
            Friend TabellaModificata As String = "" ' ALTER TABLE ... ADD
        End Class

        Friend Structure TipoJet
            Friend Tipo As Type
            Friend Codice As OleDbType
            Friend Dimensione As Integer
            Friend Sub New(tipo As Type, codice As OleDbType, Optional dimensione As Integer = 0)
                Me.Tipo = tipo
                Me.Codice = codice
                Me.Dimensione = dimensione
            End Sub
        End Structure

        Private Class Tk
            Friend Tipo As Char   ' " " space, "'" text, "d" date, "[" name, "w" word, "n" number, "?" parameter, "s" symbol
            Friend Testo As String
            Friend Sub New(tipo As Char, testo As String)
                Me.Tipo = tipo
                Me.Testo = testo
            End Sub
        End Class

        Friend Shared Sub RegistraFunzioni()
            If _registrate Then Return
            _registrate = True
            SqliteFunction.RegisterFunction(GetType(FunzioneJet))
            SqliteFunction.RegisterFunction(GetType(LikeJet))
        End Sub

        Friend Shared Function Parentesi(nome As String) As String
            Return "[" & nome & "]"
        End Function

        ' --- Types -------------------------------------------------------------------------------

        ' Jet's type for a declared type name (SQLite keeps the name the DDL gave).
        Friend Shared Function Tipo(dichiarato As String) As TipoJet
            Dim m As Match = Regex.Match(dichiarato.ToUpperInvariant, "^\s*([A-Z0-9_]+)[^(]*(\(\s*(\d+))?")
            Dim dimensione As Integer = If(m.Groups(3).Success, CInt(m.Groups(3).Value), 0)
            Select Case m.Groups(1).Value
                Case "TEXT", "VARCHAR", "CHAR", "NVARCHAR", "NCHAR", "CHARACTER", "ALPHANUMERIC", "STRING"
                    Return New TipoJet(GetType(String), OleDbType.WChar, dimensione)
                Case "MEMO", "NOTE", "LONGTEXT", "LONGCHAR", "NTEXT"
                    Return New TipoJet(GetType(String), OleDbType.WChar)
                Case "INTEGER", "INT", "LONG", "INTEGER4", "COUNTER", "AUTOINCREMENT", "IDENTITY"
                    Return New TipoJet(GetType(Integer), OleDbType.Integer)
                Case "SMALLINT", "SHORT", "INTEGER2"
                    Return New TipoJet(GetType(Short), OleDbType.SmallInt)
                Case "BYTE", "TINYINT", "INTEGER1"
                    Return New TipoJet(GetType(Byte), OleDbType.UnsignedTinyInt)
                Case "DOUBLE", "FLOAT", "FLOAT8", "NUMBER", "IEEEDOUBLE"
                    Return New TipoJet(GetType(Double), OleDbType.Double)
                ' CURRENCY, and DECIMAL/NUMERIC below, come back as Double, so amounts are not
                ' exact here. Jet through OLE DB gives Decimal for these fields.
                Case "CURRENCY", "MONEY"
                    Return New TipoJet(GetType(Double), OleDbType.Currency)
                Case "DECIMAL", "NUMERIC", "DEC"
                    Return New TipoJet(GetType(Double), OleDbType.Numeric)
                Case "SINGLE", "REAL", "FLOAT4", "IEEESINGLE"
                    Return New TipoJet(GetType(Single), OleDbType.Single)
                Case "YESNO", "BIT", "LOGICAL", "LOGICAL1", "BOOLEAN"
                    Return New TipoJet(GetType(Boolean), OleDbType.Boolean)
                Case "DATETIME", "DATE", "TIME", "TIMESTAMP"
                    Return New TipoJet(GetType(Date), OleDbType.Date)
                Case "OLEOBJECT", "LONGBINARY", "GENERAL", "BINARY", "VARBINARY", "IMAGE", "BLOB"
                    Return New TipoJet(GetType(Byte()), OleDbType.Binary, dimensione)
            End Select
            ' Any other name: SQLite's affinity rules.
            Dim u As String = dichiarato.ToUpperInvariant
            If u.Contains("INT") Then Return New TipoJet(GetType(Integer), OleDbType.Integer)
            If u.Contains("CHAR") OrElse u.Contains("CLOB") OrElse u.Contains("TEXT") Then Return New TipoJet(GetType(String), OleDbType.WChar)
            If u.Contains("BLOB") Then Return New TipoJet(GetType(Byte()), OleDbType.Binary)
            Return New TipoJet(GetType(Double), OleDbType.Double)
        End Function

        ' The type of an expression column, from its values: whole numbers as Int32 while they fit,
        ' text that is all dates as SQLite keeps them (Max of a date, Now(), DateAdd...) as DateTime.
        Friend Shared Function TipoValori(righe As List(Of Object()), i As Integer) As TipoJet
            Dim tipo As New TipoJet(GetType(String), OleDbType.WChar)
            Dim sonoDate As Boolean = False
            For Each riga As Object() In righe
                Dim v As Object = riga(i)
                If TypeOf v Is String Then
                    If Not Regex.IsMatch(CStr(v), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$") Then Return New TipoJet(GetType(String), OleDbType.WChar)
                    sonoDate = True
                ElseIf TypeOf v Is Byte() Then
                    Return New TipoJet(GetType(Byte()), OleDbType.Binary)
                ElseIf TypeOf v Is Double OrElse (TypeOf v Is Long AndAlso (CLng(v) < Integer.MinValue OrElse CLng(v) > Integer.MaxValue)) Then
                    tipo = New TipoJet(GetType(Double), OleDbType.Double)
                ElseIf TypeOf v Is Long AndAlso tipo.Tipo Is GetType(String) Then
                    tipo = New TipoJet(GetType(Integer), OleDbType.Integer)
                End If
            Next
            If sonoDate Then Return If(tipo.Tipo Is GetType(String), New TipoJet(GetType(Date), OleDbType.Date), New TipoJet(GetType(String), OleDbType.WChar))
            Return tipo
        End Function

        ' A stored value as the column's Jet type.
        Friend Shared Function Converti(v As Object, t As Type) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            If t Is GetType(String) Then Return If(TypeOf v Is Byte(), Encoding.UTF8.GetString(CType(v, Byte())), Convert.ToString(v, Inv))
            If t Is GetType(Byte()) Then Return If(TypeOf v Is Byte(), v, Encoding.UTF8.GetBytes(Convert.ToString(v, Inv)))
            If t Is GetType(Date) Then Return DataJet(v)
            If t Is GetType(Boolean) Then Return If(TypeOf v Is String, CBool(v), Convert.ToDouble(v, Inv) <> 0)
            If TypeOf v Is String Then v = Double.Parse(CStr(v), NumberStyles.Float, Inv)
            Return Convert.ChangeType(v, t, Inv)
        End Function

        ' A .NET value as SQLite stores it: dates as 'yyyy-MM-dd HH:mm:ss' text, True as -1 (Jet's).
        Friend Shared Function ValoreSqlite(v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is Date Then Return CDate(v).ToString(FormatoData, Inv)
            If TypeOf v Is Boolean Then Return If(CBool(v), -1L, 0L)
            If TypeOf v Is [Enum] OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return Convert.ToInt64(v)
            ' A Decimal is stored as a Double, so digits that Decimal holds exactly can be rounded
            ' away. Jet keeps Currency and Decimal fields exact.
            If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return Convert.ToDouble(v)
            If TypeOf v Is Char Then Return v.ToString
            Return v
        End Function

        ' A date from a stored value: text as SQLite keeps it (or as the locale writes it), or a
        ' number of days as Jet counts them.
        Friend Shared Function DataJet(v As Object) As Date
            If TypeOf v Is Date Then Return CDate(v)
            If TypeOf v Is Double OrElse TypeOf v Is Long Then Return Date.FromOADate(Convert.ToDouble(v))
            Dim s As String = Convert.ToString(v, Inv).Trim
            Dim d As Date
            If Date.TryParseExact(s, {FormatoData, "yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-dd'T'HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF"}, Inv, DateTimeStyles.None, d) Then Return d
            If Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then Return d
            Return Date.Parse(s, Inv)
        End Function

        ' --- Jet's functions and LIKE --------------------------------------------------------------

        ' The Jet functions that SQLite lacks or has with another meaning; the SQL calls them
        ' as jet('name', args...). Their meaning is Visual Basic's, as in Jet's expression service.
        Friend Shared Function Funzione(nome As String, a As Object()) As Object
            For Each x As Object In a
                If IsDBNull(x) Then Return DBNull.Value
            Next
            Select Case nome
                Case "year" : Return DataJet(a(0)).Year
                Case "month" : Return DataJet(a(0)).Month
                Case "day" : Return DataJet(a(0)).Day
                Case "hour" : Return DataJet(a(0)).Hour
                Case "minute" : Return DataJet(a(0)).Minute
                Case "second" : Return DataJet(a(0)).Second
                Case "weekday" : Return Weekday(DataJet(a(0)), If(a.Length > 1, CType(CInt(a(1)), FirstDayOfWeek), FirstDayOfWeek.Sunday))
                Case "now" : Return Now
                Case "date" : Return Today
                Case "time" : Return Date.FromOADate(0).Add(Now.TimeOfDay)
                Case "dateadd" : Return DateAdd(CStr(a(0)), CDbl(a(1)), DataJet(a(2)))
                Case "datediff" : Return DateDiff(CStr(a(0)), DataJet(a(1)), DataJet(a(2)))
                Case "datevalue" : Return DataJet(a(0)).Date
                Case "cdate" : Return DataJet(a(0))
                Case "format"
                    Dim v As Object = a(0)
                    If TypeOf v Is String AndAlso Regex.IsMatch(CStr(v), "^\d{4}-\d\d-\d\d( \d\d:\d\d(:\d\d)?)?$") Then v = DataJet(v)
                    Return Format(v, If(a.Length > 1, CStr(a(1)), ""))
                Case "len" : Return Len(CStr(a(0)))
                Case "mid" : Return If(a.Length > 2, Mid(CStr(a(0)), CInt(a(1)), CInt(a(2))), Mid(CStr(a(0)), CInt(a(1))))
                Case "left" : Return Left(CStr(a(0)), CInt(a(1)))
                Case "right" : Return Right(CStr(a(0)), CInt(a(1)))
                Case "ucase" : Return UCase(CStr(a(0)))
                Case "lcase" : Return LCase(CStr(a(0)))
                Case "instr" : Return If(a.Length > 2, InStr(CInt(a(0)), CStr(a(1)), CStr(a(2)), CompareMethod.Text), InStr(CStr(a(0)), CStr(a(1)), CompareMethod.Text))
                Case "cstr" : Return CStr(a(0))
                Case "cint" : Return CShort(a(0))
                Case "clng" : Return CInt(a(0))
                Case "cdbl" : Return CDbl(a(0))
                Case "csng" : Return CSng(a(0))
                Case "cbool" : Return CBool(a(0))
                Case "val" : Return Val(CStr(a(0)))
                Case "int" : Return Int(CDbl(a(0)))
                Case "fix" : Return Fix(CDbl(a(0)))
            End Select
            Throw New NotSupportedException("Unknown function " & nome)
        End Function

        Private Shared ReadOnly Modelli As New Dictionary(Of String, Regex)

        ' Jet's LIKE through OLE DB (ANSI-92): % any text, _ one character, [abc], [a-z] and [!abc]
        ' classes; case is ignored.
        Friend Shared Function Simile(testo As String, modello As String) As Boolean
            Dim re As Regex = Nothing
            SyncLock Modelli
                If Not Modelli.TryGetValue(modello, re) Then
                    Dim sb As New StringBuilder("^")
                    Dim i As Integer = 0
                    While i < modello.Length
                        Dim c As Char = modello(i)
                        Dim k As Integer = If(c = "["c, modello.IndexOf("]"c, i + 1), -1)
                        If c = "%"c Then
                            sb.Append(".*")
                        ElseIf c = "_"c Then
                            sb.Append(".")
                        ElseIf k > i Then
                            Dim classe As String = modello.Substring(i + 1, k - i - 1)
                            If classe.StartsWith("!") Then classe = "^" & classe.Substring(1)
                            sb.Append("[").Append(classe.Replace("\", "\\").Replace("[", "\[")).Append("]")
                            i = k
                        Else
                            sb.Append(Regex.Escape(c.ToString))
                        End If
                        i += 1
                    End While
                    re = New Regex(sb.Append("$").ToString, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
                    Modelli(modello) = re
                End If
            End SyncLock
            Return re.IsMatch(testo)
        End Function

        ' --- Jet's SQL into SQLite's --------------------------------------------------------------

        Private Shared Function Dividi(sql As String) As List(Of Tk)
            Dim l As New List(Of Tk)
            Dim i As Integer = 0, n As Integer = sql.Length
            Dim parola = Function(ch As Char) Char.IsLetterOrDigit(ch) OrElse ch = "_"c
            While i < n
                Dim c As Char = sql(i)
                Dim j As Integer = i + 1
                If Char.IsWhiteSpace(c) Then
                    While j < n AndAlso Char.IsWhiteSpace(sql(j))
                        j += 1
                    End While
                    l.Add(New Tk(" "c, sql.Substring(i, j - i)))
                ElseIf c = "'"c OrElse c = """"c Then
                    ' Jet takes both quotes for text; the quote doubled stands for itself.
                    Dim sb As New StringBuilder
                    While j < n AndAlso Not (sql(j) = c AndAlso Not (j + 1 < n AndAlso sql(j + 1) = c))
                        sb.Append(sql(j))
                        j += If(sql(j) = c, 2, 1)
                    End While
                    l.Add(New Tk("'"c, sb.ToString))
                    j += 1
                ElseIf c = "["c OrElse c = "`"c Then
                    Dim k As Integer = sql.IndexOf(If(c = "["c, "]"c, "`"c), j)
                    If k < 0 Then k = n
                    l.Add(New Tk("["c, "[" & sql.Substring(j, k - j) & "]"))
                    j = k + 1
                ElseIf c = "#"c AndAlso sql.IndexOf("#"c, j) > j AndAlso Date.TryParse(sql.Substring(j, sql.IndexOf("#"c, j) - j), Inv, DateTimeStyles.AllowWhiteSpaces, Nothing) Then
                    ' #date# literals are read as Jet reads them (US order or ISO).
                    Dim k As Integer = sql.IndexOf("#"c, j)
                    Dim testo As String = sql.Substring(j, k - j)
                    Dim d As Date = Date.Parse(testo, Inv, DateTimeStyles.AllowWhiteSpaces)
                    If Not Regex.IsMatch(testo, "[-/.]") Then d = Date.FromOADate(0).Add(d.TimeOfDay)
                    l.Add(New Tk("d"c, d.ToString(FormatoData, Inv)))
                    j = k + 1
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    While j < n AndAlso parola(sql(j))
                        j += 1
                    End While
                    l.Add(New Tk("w"c, sql.Substring(i, j - i)))
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso j < n AndAlso Char.IsDigit(sql(j))) Then
                    While j < n AndAlso (parola(sql(j)) OrElse sql(j) = "."c)
                        j += 1
                    End While
                    l.Add(New Tk("n"c, sql.Substring(i, j - i)))
                ElseIf c = "?"c OrElse (c = "@"c AndAlso j < n AndAlso parola(sql(j))) Then
                    While c = "@"c AndAlso j < n AndAlso parola(sql(j))
                        j += 1
                    End While
                    l.Add(New Tk("?"c, sql.Substring(i, j - i)))
                Else
                    If j < n AndAlso "<>!|=".IndexOf(c) >= 0 AndAlso "<>=|".IndexOf(sql(j)) >= 0 Then j += 1
                    l.Add(New Tk("s"c, sql.Substring(i, j - i)))
                End If
                i = j
            End While
            Return l
        End Function

        Friend Shared Function Traduci(sql As String) As Traduzione
            Dim l As List(Of Tk) = Dividi(sql)
            Dim t As New Traduzione
            ' Index of the next / previous token that is not a space, or -1.
            Dim dopo = Function(i As Integer) As Integer
                           For k As Integer = i + 1 To l.Count - 1
                               If l(k).Tipo <> " "c Then Return k
                           Next
                           Return -1
                       End Function
            Dim prima = Function(i As Integer) As Integer
                            For k As Integer = i - 1 To 0 Step -1
                                If l(k).Tipo <> " "c Then Return k
                            Next
                            Return -1
                        End Function
            Dim e = Function(i As Integer, testo As String) i >= 0 AndAlso i < l.Count AndAlso l(i).Tipo <> "'"c AndAlso l(i).Tipo <> "d"c AndAlso String.Equals(l(i).Testo, testo, StringComparison.OrdinalIgnoreCase)
            Dim chiusa = Function(i As Integer) As Integer
                             Dim livello As Integer = 0
                             For k As Integer = i To l.Count - 1
                                 If e(k, "(") Then livello += 1
                                 If e(k, ")") Then livello -= 1
                                 If livello = 0 Then Return k
                             Next
                             Return l.Count - 1
                         End Function
            Dim togli = Sub(i As Integer)
                            l(i).Tipo = " "c
                            l(i).Testo = ""
                        End Sub

            Dim primo As Integer = dopo(-1)
            If primo < 0 Then
                t.Testo = sql
                Return t
            End If
            Dim verbo As String = l(primo).Testo.ToUpperInvariant
            t.Interrogazione = verbo = "SELECT" OrElse verbo = "(" OrElse verbo = "WITH" OrElse verbo = "PRAGMA"
            t.Modifica = verbo = "INSERT" OrElse verbo = "UPDATE" OrElse verbo = "DELETE"
            Dim ddl As Boolean = verbo = "CREATE" OrElse verbo = "ALTER"
            ' DELETE * FROM t
            If verbo = "DELETE" AndAlso e(dopo(primo), "*") Then togli(dopo(primo))

            Dim nomi As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            Dim p As Integer = 0
            While p < l.Count
                Dim tk As Tk = l(p)
                If tk.Tipo = "w"c Then
                    Dim u As String = tk.Testo.ToUpperInvariant
                    Dim segue As Integer = dopo(p)
                    If (u = "TRUE" OrElse u = "FALSE") AndAlso Not e(segue, "(") AndAlso Not e(prima(p), ".") Then
                        tk.Tipo = "n"c
                        tk.Testo = If(u = "TRUE", "-1", "0")
                    ElseIf u = "MOD" Then
                        tk.Tipo = "s"c
                        tk.Testo = "%"
                    ElseIf Not ddl AndAlso FunzioniJet.Contains(u) AndAlso e(segue, "(") AndAlso Not e(prima(p), ".") Then
                        ' Name( -> jet('name', ...
                        tk.Testo = "jet"
                        l.Insert(segue + 1, New Tk("'"c, u.ToLowerInvariant))
                        If Not e(dopo(segue + 1), ")") Then l.Insert(segue + 2, New Tk("s"c, ","))
                    ElseIf u = "SELECT" Then
                        ' SELECT [DISTINCT] TOP n -> ... LIMIT n at the end of this SELECT
                        Dim k As Integer = dopo(p)
                        If e(k, "DISTINCT") OrElse e(k, "ALL") Then k = dopo(k)
                        If e(k, "TOP") AndAlso dopo(k) >= 0 AndAlso l(dopo(k)).Tipo = "n"c Then
                            ' LIMIT n yields at most n rows. Jet's TOP n also returns any further
                            ' rows that tie with the last one under the ORDER BY.
                            Dim limite As String = " LIMIT " & l(dopo(k)).Testo & " "
                            togli(dopo(k))
                            togli(k)
                            Dim fine As Integer = If(e(prima(p), "("), chiusa(prima(p)), -1)
                            If fine >= 0 Then
                                l.Insert(fine, New Tk(" "c, limite))
                            ElseIf e(prima(l.Count), ";") Then
                                l.Insert(prima(l.Count), New Tk(" "c, limite))
                            Else
                                l.Add(New Tk(" "c, limite))
                            End If
                        End If
                    End If
                ElseIf tk.Tipo = "s"c Then
                    ' & joins text; so does + next to a text literal.
                    If tk.Testo = "&" OrElse (tk.Testo = "+" AndAlso ((prima(p) >= 0 AndAlso l(prima(p)).Tipo = "'"c) OrElse (dopo(p) >= 0 AndAlso l(dopo(p)).Tipo = "'"c))) Then tk.Testo = "||"
                ElseIf tk.Tipo = "?"c Then
                    ' Jet binds parameters by position; a name used again is the same parameter.
                    Dim k As Integer
                    If tk.Testo = "?" OrElse Not nomi.TryGetValue(tk.Testo, k) Then
                        k = t.Parametri
                        t.Parametri += 1
                        If tk.Testo <> "?" Then nomi(tk.Testo) = k
                    End If
                    tk.Testo = "@p" & k
                End If
                p += 1
            End While

            If ddl Then
                Dim tabella As Integer = dopo(dopo(primo))
                If e(dopo(primo), "TABLE") AndAlso tabella >= 0 Then
                    Dim nome As String = l(tabella).Testo.Trim("["c, "]"c)
                    ' A column definition: Jet's type names kept where SQLite gives them the right
                    ' affinity, text compared without regard to case as Jet does.
                    Dim colonna = Sub(a As Integer, b As Integer)
                                      If e(a, "CONSTRAINT") OrElse e(a, "PRIMARY") OrElse e(a, "UNIQUE") OrElse e(a, "FOREIGN") OrElse e(a, "CHECK") Then Return
                                      Dim k As Integer = dopo(a)
                                      If k < 0 OrElse k > b OrElse l(k).Tipo <> "w"c Then Return
                                      Dim fine As Integer = If(e(dopo(k), "("), chiusa(dopo(k)), k)
                                      Select Case l(k).Testo.ToUpperInvariant
                                          Case "COUNTER", "AUTOINCREMENT", "IDENTITY"
                                              l(k).Testo = "INTEGER PRIMARY KEY AUTOINCREMENT"
                                              For x As Integer = k + 1 To b
                                                  If e(x, "PRIMARY") AndAlso e(dopo(x), "KEY") Then togli(dopo(x))
                                                  If x <= fine OrElse e(x, "PRIMARY") Then togli(x)
                                              Next
                                          Case "MEMO", "NOTE", "LONGTEXT", "LONGCHAR", "NTEXT"
                                              l(k).Testo = "LONGTEXT"
                                              l(fine).Testo &= " COLLATE NOCASE"
                                          Case "TEXT", "VARCHAR", "CHAR", "NVARCHAR", "NCHAR", "CHARACTER", "ALPHANUMERIC", "STRING"
                                              l(fine).Testo &= " COLLATE NOCASE"
                                      End Select
                                  End Sub
                    Dim aperta As Integer = dopo(tabella)
                    If verbo = "CREATE" AndAlso e(aperta, "(") Then
                        Dim fine As Integer = chiusa(aperta)
                        Dim a As Integer = aperta
                        For k As Integer = aperta + 1 To fine
                            If e(k, "(") Then k = chiusa(k)
                            If k = fine OrElse e(k, ",") Then
                                colonna(dopo(a), k - 1)
                                a = k
                            End If
                        Next
                    ElseIf verbo = "CREATE" AndAlso aperta < 0 Then
                        l.Add(New Tk(" "c, " (" & Parentesi(ColonnaSegnaposto) & " INTEGER)"))
                    ElseIf verbo = "ALTER" AndAlso e(aperta, "ADD") Then
                        Dim a As Integer = dopo(aperta)
                        If e(a, "COLUMN") Then a = dopo(a)
                        colonna(a, l.Count - 1)
                        t.TabellaModificata = nome
                    End If
                End If
            End If

            Dim sb As New StringBuilder
            For Each tk As Tk In l
                sb.Append(If(tk.Tipo = "'"c OrElse tk.Tipo = "d"c, "'" & tk.Testo.Replace("'", "''") & "'", tk.Testo))
            Next
            t.Testo = sb.ToString
            Return t
        End Function

    End Class

    <SqliteFunction(Name:="jet", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Friend NotInheritable Class FunzioneJet
        Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            ' An error goes back to SQLite as the statement's error.
            Try
                Dim a(args.Length - 2) As Object
                Array.Copy(args, 1, a, 0, a.Length)
                Return JetSql.ValoreSqlite(JetSql.Funzione(CStr(args(0)), a))
            Catch ex As Exception
                Return ex
            End Try
        End Function
    End Class

    ' SQLite calls like(pattern, text) for "text LIKE pattern".
    <SqliteFunction(Name:="like", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend NotInheritable Class LikeJet
        Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            Try
                If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
                Return If(JetSql.Simile(Convert.ToString(args(1), CultureInfo.InvariantCulture), Convert.ToString(args(0), CultureInfo.InvariantCulture)), -1L, 0L)
            Catch ex As Exception
                Return ex
            End Try
        End Function
    End Class

End Namespace
