Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The settings of the buttons widget (CDPulsanti.ImpostaParametri): a row per button with its
''' label, icon (ticona, a label of DB.TipiIconeMenu), text and back colours, width (larghezza, the
''' text of FULL, HALF, AQUARTER or ONEEIGHTH) and actions (tvalore, the ACTIONS JSON, set through
''' the link of imposta). OK sets ParametriPulsantiCorretti.
''' </summary>
Friend Class FPulsantiWidget

    ''' <summary>
    ''' Stays False if the window is closed any way other than with OK, so the caller can ignore the
    ''' edits.
    ''' </summary>
    Public ParametriPulsantiCorretti As Boolean = False

    Public Sub New()
        InitializeComponent()
        Text = NT.TR("BUTTONS")
        SimpleButton1.Text = NT.TR("OK")
        ' The two colour columns hold integers and every other column holds text. The table is
        ' bound to CTabella1 before its grid columns are added.
        Dim T As New DataTable
        For Each C As String In {"label", "ticona", "larghezza", "tvalore", "imposta"}
            T.Columns.Add(C, GetType(String))
        Next
        T.Columns.Add("forecolor", GetType(Integer))
        T.Columns.Add("backcolor", GetType(Integer))
        CTabella1.TabellaDati = T
        Dim V = CTabella1.VistaGriglia
        DB.AggiungiColonnaGriglia(NT.Sistema, V, CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "label", NT.TR("DESCRIPTION"), 150), True, Errore, True)
        DB.AggiungiColonnaGriglia(NT.Sistema, V, CTabella1, New CDati.CCampo(CDati.TipoCampo.ElencoTipiIconeMenu, "ticona", NT.TR("IMAGE"), 120), True, Errore, True)
        DB.AggiungiColonnaGriglia(NT.Sistema, V, CTabella1, New CDati.CCampo(CDati.TipoCampo.Colore, "forecolor", NT.TR("TEXT"), 80), True, Errore, True)
        DB.AggiungiColonnaGriglia(NT.Sistema, V, CTabella1, New CDati.CCampo(CDati.TipoCampo.Colore, "backcolor", NT.TR("COLOR"), 80), True, Errore, True)
        Dim Larghezza = DB.AggiungiColonnaGriglia(NT.Sistema, V, CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "larghezza", NT.TR("WIDTH"), 100), True, Errore, True)
        ' With the text editor disabled, only the listed widths can be picked. The row stores the
        ' translated text, not the key.
        Dim Larghezze As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox With {.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor}
        For Each L As String In {"FULL", "HALF", "AQUARTER", "ONEEIGHTH"}
            Larghezze.Items.Add(NT.TR(L))
        Next
        CTabella1.Griglia.RepositoryItems.Add(Larghezze)
        Larghezza.ColumnEdit = Larghezze
        Dim Imposta = DB.AggiungiColonnaGriglia(NT.Sistema, V, CTabella1, New CDati.CCampo(CDati.TipoCampo.LinkImpostazioni, "imposta", NT.TR("ACTIONS"), 80), True, Errore, True)
        ' A click on a row's imposta link opens the action editor for the focused row.
        AddHandler Imposta.ColumnEdit.Click, AddressOf ImpostaAzioni
    End Sub

    Private Sub CTabella1_EventoBottonePremuto(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs, Verbo As String) Handles CTabella1.EventoBottonePremuto
        Select Case Verbo
            Case "AGGIUNGI"
                ' A new row starts with default label, icon, colours and full width, and with
                ' tvalore "[]", an empty action list.
                Dim R As DataRow = CTabella1.AggiungiRiga(False)
                If IsNothing(R) Then Exit Sub
                R("label") = NT.TR("BUTTON")
                R("ticona") = DB.TipiIconeMenu("0")(0)
                R("forecolor") = NT.COLORE(Color.Black)
                R("backcolor") = NT.COLORE(Color.WhiteSmoke)
                R("larghezza") = NT.TR("FULL")
                R("tvalore") = "[]"
                R("imposta") = NT.TR("IMPOST")
            Case "ELIMINA"
                CTabella1.EliminaRighe()
        End Select
    End Sub

    ''' <summary>
    ''' The action of the focused button, the one a dashboard can run: open a link (type 1) or run a
    ''' program button's LUA script (type 2, by its GGUID); "nothing" leaves no action.
    ''' </summary>
    Private Sub ImpostaAzioni(sender As Object, e As EventArgs)
        ' Closing the editor commits a pending cell edit before the row is read.
        CTabella1.VistaGriglia.CloseEditor()
        Dim R As DataRow = CTabella1.VistaGriglia.GetDataRow(CTabella1.VistaGriglia.FocusedRowHandle)
        If IsNothing(R) Then Exit Sub
        ' An empty tvalore is read as an empty array, so new rows open with no action.
        Dim Azioni As JArray = JsonConvert.DeserializeObject(Of JArray)(If(R("tvalore").ToString = "", "[]", R("tvalore").ToString))
        Dim Tipi As New List(Of String) From {NT.TR("NOTHINGB"), NT.TR("OPENLINK"), NT.TR("SCRIPT")}
        Dim Script As New Dictionary(Of String, String)
        For Each S As CLUA.CScriptLUA In NT.Sistema.ElencoScriptLUA
            ' Only program-button scripts are listed, by name with their GGUID. For a duplicate
            ' name, the first script met is kept.
            If S.TipoScript = CEditorScript.TipoScript.PulsanteProgramma AndAlso Not Script.ContainsKey(S.NomeScript) Then Script.Add(S.NomeScript, S.GGUID)
        Next
        Dim F As New FSceltaSuVGriglia With {.Text = NT.TR("ACTIONS"), .Height = 200}
        F.AggiungiRigaElenco(NT.TR("ACTION"), "TYPE", Tipi)
        F.AggiungiRiga(NT.TR("LINK"), "LINK", FSceltaSuVGriglia.TipoRiga.Testo, "")
        F.AggiungiRigaElenco(NT.TR("SCRIPT"), "SCRIPT", Script.Keys.ToList)
        F.Valore("TYPE") = Tipi(0)
        ' Only the first stored action is shown. For example, [{"type":1,"param":"abc"}] opens
        ' with OPENLINK chosen and LINK set to abc.
        If Azioni.Count > 0 Then
            Select Case CInt(Azioni(0)("type"))
                Case 1
                    F.Valore("TYPE") = Tipi(1)
                    F.Valore("LINK") = Azioni(0)("param").ToString
                Case 2
                    F.Valore("TYPE") = Tipi(2)
                    ' The stored GGUID is mapped back to its script name. If no script has it any
                    ' more, the key is Nothing and no script is selected.
                    F.Valore("SCRIPT") = Script.FirstOrDefault(Function(S) S.Value = Azioni(0)("param").ToString).Key
            End Select
        End If
        F.ShowDialog()
        ' Closing with X leaves tvalore as it was.
        If F.ChiusoConX Then Exit Sub
        Dim Azione As New JObject
        ' Index 0 (nothing) or a choice not in the list leaves Azione empty, so tvalore becomes
        ' "[]". A script name not in the map also leaves it empty.
        Select Case Tipi.IndexOf(If(F.Valore("TYPE"), "").ToString)
            Case 1
                Azione("type") = 1
                Azione("param") = If(F.Valore("LINK"), "").ToString
            Case 2
                If Script.ContainsKey(If(F.Valore("SCRIPT"), "").ToString) Then
                    Azione("type") = 2
                    Azione("param") = Script(F.Valore("SCRIPT").ToString)
                End If
        End Select
        Azioni = New JArray
        If Azione.Count > 0 Then Azioni.Add(Azione)
        ' The row holds at most one action, for example [{"type":2,"param":<the script GGUID>}].
        R("tvalore") = JsonConvert.SerializeObject(Azioni)
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        ' The open cell edit is committed before the caller reads the rows.
        CTabella1.VistaGriglia.CloseEditor()
        ParametriPulsantiCorretti = True
        Close()
    End Sub
End Class
