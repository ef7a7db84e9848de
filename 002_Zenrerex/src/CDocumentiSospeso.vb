Imports Newtonsoft.Json.Linq

''' <summary>
''' The pending documents of a card (the table's DIS entries, CSospeso): for the value of the card's
''' link field CPCOL, the rows of TARE whose document (TACONF) has that value in CPCONF and whose
''' quantity TQTRE is not all taken yet (dsq1). The user takes rows into the card's sub-table TAAR
''' (ABBI maps their columns, TQTAR gets the quantity left); each taken row carries in dsc where it
''' comes from ({C, NT, ARC, LV, GU:[{G, Q1, Q2}]}), and DB.SalvaTabella moves the quantities of the
''' source rows (dsp, dsq1, dsq2) when the card is saved.
''' </summary>
Friend Class CDocumentiSospeso

    ''' <summary>One DIS entry of the table.</summary>
    Friend Class CSospeso
        Public CPCOL As String = ""
        Public TAAR As String = ""
        Public TQTAR As String = ""
        Public TACONF As String = ""
        Public CPCONF As String = ""
        Public TARE As String = ""
        Public TQTRE As String = ""
        Public SQL As String = ""
        Public ARC As Integer = 0
        Public ABBI As JArray
    End Class

    Private ReadOnly Dettaglio As IDettaglio
    Public ReadOnly Property Sospesi As New List(Of CSospeso)
    Public Property DatiCaricati As Boolean
    Private Attuale As CSospeso

    Public Sub New(Dettaglio As IDettaglio, Voci As JArray)
        InitializeComponent()
        Me.Dettaglio = Dettaglio
        SimpleButton1.Text = MMain.NT.TR("INSERT")
        CTabella1.VisualizzaBottoni = False
        CTabella1.VistaGriglia.OptionsBehavior.Editable = False
        CTabella1.VistaGriglia.OptionsSelection.MultiSelect = True
        For Each V As JObject In Voci.OfType(Of JObject)
            Dim S As New CSospeso
            For Each F In GetType(CSospeso).GetFields
                If IsNothing(V(F.Name)) Then Continue For
                F.SetValue(S, If(F.FieldType Is GetType(JArray), TryCast(V(F.Name), JArray), If(F.FieldType Is GetType(Integer), CObj(CInt(Val(V(F.Name).ToString))), CObj(V(F.Name).ToString))))
            Next
            Sospesi.Add(S)
        Next
    End Sub

    ''' <summary>The card's field the list follows.</summary>
    Public ReadOnly Property CPCOL As String
        Get
            Return If(Sospesi.Count > 0, Sospesi(0).CPCOL, "")
        End Get
    End Property

    Public ReadOnly Property Attivo As Boolean
        Get
            Return Sospesi.Count > 0
        End Get
    End Property

    ''' <summary>The card's link field changed (or Forza): the pending rows for its value are read.</summary>
    Public Sub ValoreCambiato(Campo As CDati.CCampoControllo, Forza As Boolean)
        Attuale = Sospesi.FirstOrDefault(Function(S) S.CPCOL = Campo?.NomeCampo)
        If IsNothing(Attuale) AndAlso Forza Then Attuale = Sospesi.FirstOrDefault
        If IsNothing(Attuale) Then Exit Sub
        Dim Sistema As CSistema = MMain.NT.Sistema
        If Not Sistema.ListaTabelle.Contains(Attuale.TARE) OrElse Not Sistema.ListaTabelle.Contains(Attuale.TACONF) OrElse Not Dettaglio.ElencoCampi.ContainsKey(Attuale.CPCOL) Then Exit Sub
        Dim C As CDati.CCampoControllo = Dettaglio.ElencoCampi(Attuale.CPCOL)
        Dim SQL As String = "SELECT r.* FROM " & Attuale.TARE & " r INNER JOIN " & Attuale.TACONF & " p ON r.gguidp=p.gguid WHERE r.eli=0 AND p.eli=0 AND p.[" & Attuale.CPCONF & "]=" &
            MMain.DB.PreparaCampoXSQL(C.TipoCampo, Sistema.TipoDB, C.ValoreCampo) & " AND r.dsq1 < r.[" & Attuale.TQTRE & "]" & If(Trim(Attuale.SQL) = "", "", " AND (" & Attuale.SQL & ")") & " ORDER BY r.ind"
        If Not MMain.DB.GeneraGrigliaDati(Sistema, Attuale.TARE, CTabella1.VistaGriglia, False, MMain.Errore) Then Dettaglio.VisualizzaErrore(MMain.Errore.MessaggioErrore)
        CTabella1.TabellaDati = Sistema.Tabella(SQL)
        DatiCaricati = True
    End Sub

    Public Sub AggiornaSchermata()
        ValoreCambiato(Nothing, True)
    End Sub

    ''' <summary>
    ''' The taken rows carry their dsc, which DB.SalvaTabella turns into the quantities of the source
    ''' rows; the list itself holds nothing to write.
    ''' </summary>
    Public Function Salva(ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Return True
    End Function

    ''' <summary>A taken row deleted before the save: its source row is pending again.</summary>
    Public Sub ControlloRigaEliminata(D As IDettaglio, Tabella As CTabella, Riga As DataRow)
        If Sospesi.Any(Function(S) LCase(S.TAAR) = LCase(Tabella.NomeTabella)) AndAlso Riga.Table.Columns.Contains("dsc") AndAlso CStr(Riga("dsc")) <> "" Then AggiornaSchermata()
    End Sub

    ''' <summary>The quantity of a taken row changed: so does what it takes from its source row.</summary>
    Public Sub ModificatoValoreTabella(D As IDettaglio, Tabella As CTabella, Campo As CDati.CCampoControllo, Riga As DataRow)
        If IsNothing(Campo) OrElse Not Riga.Table.Columns.Contains("dsc") OrElse CStr(Riga("dsc")) = "" Then Exit Sub
        Dim S As CSospeso = Sospesi.FirstOrDefault(Function(X) LCase(X.TAAR) = LCase(Tabella.NomeTabella) AndAlso X.TQTAR = Campo.NomeCampo)
        If IsNothing(S) Then Exit Sub
        Dim Origine As JObject = JObject.Parse(CStr(Riga("dsc")))
        For Each G As JObject In CType(Origine("GU"), JArray)
            G("Q1") = CSng(Riga(S.TQTAR))
            G("Q2") = CSng(Riga(S.TQTAR))
        Next
        Riga("dsc") = Origine.ToString(Newtonsoft.Json.Formatting.None)
    End Sub

    ''' <summary>The selected pending rows go into the card's collecting table.</summary>
    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        If IsNothing(Attuale) OrElse Not Dettaglio.TabelleAggiuntive.ContainsKey(LCase(Attuale.TAAR)) Then Exit Sub
        Dim Destinazione As CTabella = Dettaglio.TabelleAggiuntive(LCase(Attuale.TAAR))
        For Each Origine As DataRow In CTabella1.RigheSelezionate()
            Dim Resto As Single = CSng(Origine(Attuale.TQTRE)) - CSng(Origine("dsq1"))
            Dim R As DataRow = Destinazione.AggiungiRiga(True)
            If IsNothing(R) Then Exit For
            For Each A As JObject In If(Attuale.ABBI, New JArray).OfType(Of JObject)
                Dim Da As String = MMain.NT.NPAR(If(A("FROM"), "").ToString), Verso As String = MMain.NT.NPAR(If(A("TO"), "").ToString)
                If Origine.Table.Columns.Contains(Da) AndAlso R.Table.Columns.Contains(Verso) Then R(Verso) = Origine(Da)
            Next
            If R.Table.Columns.Contains(Attuale.TQTAR) Then R(Attuale.TQTAR) = Resto
            Dim Provenienza As New JObject From {{"C", Attuale.TQTRE}, {"NT", Attuale.TARE}, {"ARC", Attuale.ARC}, {"LV", 1},
                {"GU", New JArray(New JObject From {{"G", CStr(Origine("gguid"))}, {"Q1", Resto}, {"Q2", Resto}})}}
            R("dsc") = Provenienza.ToString(Newtonsoft.Json.Formatting.None)
            R("NN") = True
            Origine.Delete()
        Next
        MMain.NT.CambioValoriTabellaDettaglio(Dettaglio, Destinazione, Nothing, Nothing)
    End Sub

End Class
