''' <summary>
''' The users' categories (so_categories): each has a name and one bit (bitwiseindex) of the masks
''' that users, tables, prints and LUA scripts carry. A category is added or deleted here; the
''' change is written by Salva, which then tells the options page to bring its panels in step.
''' </summary>
Friend Class CEditorCategorie
    Implements IOpzioni

    ''' <summary>
    ''' Raised only at the end of a successful Salva, after the system's category list has been read
    ''' again.
    ''' </summary>
    Public Event CategorieAggiornate()

    Public Sub New()
        InitializeComponent()
        Me.BackColor = NT.ColoreSfondo
        CTabella1.Sfondo = NT.ColoreSfondo
    End Sub

    Public ReadOnly Property MODATT As Boolean Implements IOpzioni.MODATT
        Get
            Return CTabella1.MODATT
        End Get
    End Property

    Public Function CaricaCategorie(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            ' The grid's settings and its single column are set up only on the first load; the
            ' reload in Salva finds the column already there and only replaces the data.
            If CTabella1.VistaGriglia.Columns.Count = 0 Then
                CTabella1.VistaGriglia.OptionsCustomization.AllowFilter = False
                CTabella1.VistaGriglia.OptionsCustomization.AllowSort = False
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Su) = False
                CTabella1.VisualizzaBottone(CTabella.TipoBottone.Giu) = False
                CTabella1.VisualizzaBottoniSettaggi = False
                CTabella1.VisualizzaBottoneTabella = False
                CTabella1.VisualizzaBottoneGuida = False
                If IsNothing(DB.AggiungiColonnaGriglia(NT.Sistema, CTabella1.VistaGriglia, CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "categoryname", NT.TR("CATEGORY"), 200, NT.ColoreTestoColonna, NT.ColoreSfondoColonna), False, errore, False)) Then Return False
            End If
            CTabella1.TabellaDati = NT.Sistema.Tabella("SELECT * FROM so_categories WHERE eli=0 ORDER BY bitwiseindex")
        Catch ex As Exception
            ' Any exception becomes error E188 with its message, and the caller gets False.
            errore.CodiceErrore = "E188"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    Private Sub CTabella1_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String) Handles CTabella1.EventoBottonePremuto
        Select Case Verbo
            Case "AGGIUNGI"
                Dim Nome As String = Trim(NT.CINPUT(NT.TR("INSERTNEWNAMECATEGORY"), "", False))
                If Nome = "" Then Exit Sub
                ' The first bit that no category holds; the masks are 31 bits long (PermessoTotale).
                Dim Usati As Long = 0
                For Each R As DataRow In CTabella1.TabellaDati.Rows
                    ' A row deleted in the grid frees its bit for reuse. The name check ignores
                    ' case, so "Admin" and "ADMIN" count as the same.
                    If R.RowState = DataRowState.Deleted Then Continue For
                    If UCase(R("categoryname")) = UCase(Nome) Then
                        FM.VisualizzaErrore(NT.TR("CATEGORYALREADYEXIST"))
                        Exit Sub
                    End If
                    Usati = Usati Or CLng(R("bitwiseindex"))
                Next
                ' Example: categories holding bits 1, 2 and 8 give Usati = 11; Bit 1 and Bit 2 are
                ' taken, so the loop stops at 4.
                Dim Bit As Long = 1
                While (Bit And Usati) <> 0 AndAlso Bit < DB.PermessoTotale
                    Bit *= 2
                End While
                ' If the search ran past PermessoTotale, every bit is taken and no row is added.
                If Bit > DB.PermessoTotale Then Exit Sub
                Dim Riga As DataRow = CTabella1.AggiungiRiga(False)
                If IsNothing(Riga) Then Exit Sub
                Riga("categoryname") = Nome
                Riga("bitwiseindex") = Bit
            Case "ELIMINA"
                CTabella1.EliminaRighe()
        End Select
    End Sub

    ''' <summary>Writes the new categories and deletes the removed ones, then reloads the system's list.</summary>
    Public Function Salva(ByRef errore As CPocketSell.CErrore) As Boolean Implements IOpzioni.Salva
        errore.Reset()
        Try
            For Each R As DataRow In CTabella1.TabellaDati.Rows
                ' A gguid longer than six characters marks a row already stored, so only rows
                ' added in the grid are inserted.
                If R.RowState = DataRowState.Deleted OrElse Len(R("gguid")) > 6 Then Continue For
                If Not COpzioni.InserisciRiga("so_categories", New Dictionary(Of String, Object) From {{"categoryname", R("categoryname")}, {"bitwiseindex", R("bitwiseindex")}}, errore, "269") Then Return False
            Next
            For Each R As DataRow In CTabella1.RigheEliminate
                If Not DB.EliminaDefinitivamenteLight(NT.Sistema, "so_categories", R("gguid"), errore) Then Return False
            Next
            ' The old list is copied before DB.CaricaCategorieUtenti replaces the system's list.
            COpzioni.CategoriePrecedenti.CategorieUtenti = NT.Sistema.CategorieUtenti
            If Not DB.CaricaCategorieUtenti(NT.Sistema, errore) Then Return False
            ' Reloading gives the new rows their stored gguid, so a later Salva won't insert them
            ' again.
            If Not CaricaCategorie(errore) Then Return False
            RaiseEvent CategorieAggiornate()
        Catch ex As Exception
            ' Errors in Salva are reported as E189; any rows already written stay written.
            errore.CodiceErrore = "E189"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

End Class
