Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The grid dialog of FTabella's rule editors (triggers, extractions, expressions, suspended
''' documents, modifiers, comments, formatting rules, allocators, reminder templates): one rule per
''' row of CTabella1.TabellaDati, which FTabella reads back once Confermato. ImpostaColonne declares
''' the columns, each under the rule's JSON key (a dotted path for a nested one), so that Carica
''' fills the rows from the stored rules. A column with Sottocolonne holds a JSON array and, on
''' click, opens a FEditorRegole of its own over it (conditions, field pairings). The bar adds,
''' deletes and moves rows; OK confirms when Controlla accepts the rows, X leaves Confermato False.
''' </summary>
Friend Class FEditorRegole
    Inherits FSceltaSuTabella

    ''' <summary>A column: its name in the table, its key in the rule, its caption and its editor.</summary>
    Friend Class CColonna
        Public Nome As String, Chiave As String, Etichetta As String
        Public Tipo As Type = GetType(String)
        ''' <summary>The values the cell's list offers; with SoloElenco no other value may be typed.</summary>
        Public Elenco As IEnumerable(Of String)
        Public SoloElenco As Boolean
        ''' <summary>The labels of a code: the cell holds the label, the rule its position.</summary>
        Public Etichette As String()
        ''' <summary>The columns of the JSON array of sub-rules the cell holds.</summary>
        Public Sottocolonne As CColonna()
        ''' <summary>A 0/1 check box (Tipo Int32).</summary>
        Public Check As Boolean
        ''' <summary>The cell has a button that calls PremutoPulsante.</summary>
        Public Pulsante As Boolean

        Public Sub New(Nome As String, Chiave As String, Etichetta As String, Optional Elenco As IEnumerable(Of String) = Nothing)
            Me.Nome = Nome
            Me.Chiave = Chiave
            Me.Etichetta = Etichetta
            Me.Elenco = Elenco
        End Sub
    End Class

    Public Confermato As Boolean = False
    Protected Colonne As New List(Of CColonna)

    ''' <summary>The grid's columns, in this order.</summary>
    Public Sub ImpostaColonne(ParamArray Lista() As CColonna)
        Colonne.Clear()
        CTabella1.VistaGriglia.Columns.Clear()
        For Each C As CColonna In Lista
            Colonne.Add(C)
            Dim G As New DevExpress.XtraGrid.Columns.GridColumn With {.FieldName = C.Nome, .Caption = C.Etichetta, .VisibleIndex = Colonne.Count - 1, .Width = 120}
            Dim E As RepositoryItem = Nothing
            If Not IsNothing(C.Sottocolonne) Then
                Dim L As New RepositoryItemHyperLinkEdit With {.TextEditStyle = TextEditStyles.DisableTextEditor}
                AddHandler L.Click, AddressOf ApriLista
                E = L
            ElseIf C.Check Then
                E = New RepositoryItemCheckEdit With {.ValueChecked = 1, .ValueUnchecked = 0}
            ElseIf Not IsNothing(C.Elenco) OrElse Not IsNothing(C.Etichette) Then
                Dim L As New RepositoryItemComboBox
                If C.SoloElenco OrElse Not IsNothing(C.Etichette) Then L.TextEditStyle = TextEditStyles.DisableTextEditor
                For Each V As String In If(C.Etichette, C.Elenco)
                    L.Items.Add(V)
                Next
                E = L
            ElseIf C.Pulsante Then
                Dim B As New RepositoryItemButtonEdit
                AddHandler B.ButtonClick, AddressOf PremutoBottoneCella
                E = B
            End If
            If Not IsNothing(E) Then
                AddHandler E.EditValueChanged, AddressOf CTabella1.CambioValoreRepository
                CTabella1.Griglia.RepositoryItems.Add(E)
                G.ColumnEdit = E
            End If
            CTabella1.VistaGriglia.Columns.Add(G)
        Next
    End Sub

    ''' <summary>One row per rule (a JObject or a dictionary), its cells taken from the rule's keys.</summary>
    Public Sub Carica(Regole As IEnumerable)
        Dim T As New DataTable
        For Each C As CColonna In Colonne
            T.Columns.Add(C.Nome, C.Tipo)
        Next
        For Each Regola As Object In Regole
            Dim J As JObject = JObject.Parse(JsonConvert.SerializeObject(Regola))
            Dim R As DataRow = T.NewRow
            For Each C As CColonna In Colonne
                R(C.Nome) = ValoreCella(C, J.SelectToken(C.Chiave))
            Next
            T.Rows.Add(R)
        Next
        CTabella1.TabellaDati = T
    End Sub

    ''' <summary>The cell's value for a rule's token; a missing token gives the column's empty value.</summary>
    Private Function ValoreCella(C As CColonna, Token As JToken) As Object
        If Not IsNothing(Token) AndAlso Token.Type <> JTokenType.Null Then
            Try
                If Not IsNothing(C.Sottocolonne) Then Return Token.ToString(Formatting.None)
                If Not IsNothing(C.Etichette) Then Return C.Etichette(CInt(Token))
                If TypeOf Token Is JValue Then Return Convert.ChangeType(CType(Token, JValue).Value, C.Tipo, Globalization.CultureInfo.InvariantCulture)
                Return Token.ToString(Formatting.None)
            Catch ex As Exception
            End Try
        End If
        If Not IsNothing(C.Sottocolonne) Then Return "[]"
        If Not IsNothing(C.Etichette) Then Return C.Etichette(0)
        If C.SoloElenco Then Return If(C.Elenco.FirstOrDefault, "")
        Return DB.ValoreDefaultRiga(New DataColumn(C.Nome, C.Tipo))
    End Function

    ''' <summary>The rule of a row: each column under its key, a code as its position, a list as its array.</summary>
    Public Function ComeJObject(R As DataRow) As JObject
        Dim J As New JObject
        For Each C As CColonna In Colonne
            Dim V As JToken
            If Not IsNothing(C.Sottocolonne) Then
                V = JArray.Parse(R(C.Nome).ToString)
            ElseIf Not IsNothing(C.Etichette) Then
                V = Math.Max(0, Array.IndexOf(C.Etichette, R(C.Nome).ToString))
            Else
                V = JToken.FromObject(R(C.Nome))
            End If
            Dim Parti() As String = C.Chiave.Split("."c)
            Dim O As JObject = J
            For I As Integer = 0 To Parti.Length - 2
                If IsNothing(O(Parti(I))) Then O(Parti(I)) = New JObject
                O = O(Parti(I))
            Next
            O(Parti.Last) = V
        Next
        Return J
    End Function

    ''' <summary>The rules of all rows, as a JSON array.</summary>
    Public Function ComeJSON() As String
        Dim A As New JArray
        For Each R As DataRow In CTabella1.TabellaDati.Rows
            If R.RowState <> DataRowState.Deleted Then A.Add(ComeJObject(R))
        Next
        Return A.ToString(Formatting.None)
    End Function

    ''' <summary>Whether the rows may be confirmed; a refusal shows its own message.</summary>
    Protected Overridable Function Controlla() As Boolean
        Return True
    End Function

    ''' <summary>The columns of the sub-rules a list cell of row R holds.</summary>
    Protected Overridable Function ColonneLista(C As CColonna, R As DataRow) As CColonna()
        Return C.Sottocolonne
    End Function

    ''' <summary>The new value of a button cell of row R, or Nothing to leave it.</summary>
    Protected Overridable Function PremutoPulsante(C As CColonna, R As DataRow) As Object
        Return Nothing
    End Function

    ''' <summary>The fields of a table, as "[field]" or bare, from its loaded definition.</summary>
    Public Shared Function Campi(NomeTabella As String, Optional Parentesi As Boolean = True) As List(Of String)
        Dim T As CDati.CTabellaDB = DB.CreaCTabellaDB(NT.Sistema, NomeTabella)
        If IsNothing(T) Then Return New List(Of String)
        Return T.ListaCampi.Select(Function(C) If(Parentesi, "[" & C & "]", C)).ToList
    End Function

    ''' <summary>A column of field pairings [{FROM, TO}]: what FROM gives goes into the field TO.</summary>
    Public Shared Function Abbinamenti(Nome As String, Chiave As String, Etichetta As String, Optional CampiDa As List(Of String) = Nothing, Optional CampiA As List(Of String) = Nothing) As CColonna
        Return New CColonna(Nome, Chiave, Etichetta) With {.Sottocolonne = {New CColonna("FROM", "FROM", NT.TR("FROM"), CampiDa), New CColonna("TO", "TO", NT.TR("TO"), CampiA)}}
    End Function

    ''' <summary>The tables of the database but the system's own.</summary>
    Public Shared Function Tabelle() As List(Of String)
        Return NT.Sistema.ListaTabelle.Where(Function(T) Not LCase(T).StartsWith("so_")).OrderBy(Function(T) T).ToList
    End Function

    Private Function ColonnaFocalizzata() As CColonna
        Dim G = CTabella1.VistaGriglia.FocusedColumn
        If IsNothing(G) Then Return Nothing
        Return Colonne.Find(Function(C) C.Nome = G.FieldName)
    End Function

    Private Sub ApriLista(sender As Object, e As EventArgs)
        Dim R As DataRow = CTabella1.VistaGriglia.GetFocusedDataRow
        Dim C As CColonna = ColonnaFocalizzata()
        If IsNothing(R) OrElse IsNothing(C) Then Exit Sub
        CTabella1.VistaGriglia.CloseEditor()
        Dim F As New FEditorRegole With {.Text = Text & " - " & C.Etichetta, .Width = Math.Max(500, Width - 100)}
        F.ImpostaColonne(ColonneLista(C, R))
        F.Carica(JArray.Parse(R(C.Nome).ToString))
        F.ShowDialog()
        If F.Confermato Then
            R(C.Nome) = F.ComeJSON
            CTabella1.CambioValoriRiga(Nothing, R, False)
        End If
    End Sub

    Private Sub PremutoBottoneCella(sender As Object, e As ButtonPressedEventArgs)
        Dim R As DataRow = CTabella1.VistaGriglia.GetFocusedDataRow
        Dim C As CColonna = ColonnaFocalizzata()
        If IsNothing(R) OrElse IsNothing(C) Then Exit Sub
        ' The editor stays open under the dialog (closing it would dispose the button being pressed);
        ' the new value, written into the row, closes it.
        CTabella1.VistaGriglia.PostEditor()
        Dim V As Object = PremutoPulsante(C, R)
        If Not IsNothing(V) Then
            R(C.Nome) = V
            CTabella1.CambioValoriRiga(Nothing, R, False)
        End If
    End Sub

    Private Sub CTabella1_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String) Handles CTabella1.EventoBottonePremuto
        Select Case Verbo
            Case "AGGIUNGI"
                Dim R As DataRow = CTabella1.AggiungiRiga(False)
                If IsNothing(R) Then Exit Sub
                For Each C As CColonna In Colonne
                    R(C.Nome) = ValoreCella(C, Nothing)
                Next
            Case "ELIMINA"
                CTabella1.EliminaRighe()
        End Select
    End Sub

    ''' <summary>OK: empty cells take their column's empty value (the readers convert every cell), then Controlla decides.</summary>
    Private Sub FEditorRegole_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If ChiusoConX OrElse Confermato OrElse IsNothing(CTabella1.TabellaDati) Then Exit Sub
        For Each R As DataRow In CTabella1.TabellaDati.Rows
            If R.RowState = DataRowState.Deleted Then Continue For
            For Each C As CColonna In Colonne
                If IsDBNull(R(C.Nome)) Then R(C.Nome) = ValoreCella(C, Nothing)
            Next
        Next
        If Controlla() Then
            Confermato = True
        Else
            ChiusoConX = True
            e.Cancel = True
        End If
    End Sub

End Class
