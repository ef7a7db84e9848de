' Edits one table-definition row. Setting RigaTabella works on a copy of the row: it fills the
' grid editor rows and several shared lists from the row's columns and from the JSON text in its
' "param" column, and fills combo boxes with the table's fields read from so_fields. The save
' handler posts pending grid edits and, for document modules, may first create a companion rows
' table. It then rebuilds the JSON through PreparaDizionario from the same grid rows and lists,
' and copies the working copy back into the original row. The setter must therefore run before
' saving, because it clears and reloads every list that PreparaDizionario reads.
Imports DevExpress.XtraEditors
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Friend Class FTabella
    Inherits DevExpress.XtraEditors.XtraForm
    ''' <summary>
    ''' Getter returns the original row, while all editing happens on the separate Riga copy built
    ''' by the setter.
    ''' </summary>
    Public Property RigaTabella As DataRow
        Get
            Return _RigaTabella
        End Get
        Set(value As DataRow)
            _RigaTabella = value
            ' A detached NewRow with the same ItemArray gives a working copy, so changes stay out
            ' of the original row until the save handler copies them back with ItemArray.
            Riga = _RigaTabella.Table.NewRow()
            Riga.ItemArray = _RigaTabella.ItemArray
            ' The caption holds the table name, and the save handler builds the rows-table name
            ' from Text.
            Text = Riga("tablename")

            ' *** LOGIN TABELLE ***
            Me.row24.Properties.Value = Riga("lgroup")

            ' *** DISPLAYABLE ***
            If Riga("eli") = 0 Then
                ' An "eli" of 0 hides the row12 checkbox and unchecks it; any other value shows it
                ' checked. The save handler writes "eli" back from this checkbox.
                row12.Visible = False
                row12.Properties.Value = False
            Else
                row12.Visible = True
                row12.Properties.Value = True
            End If

            ' *** CONTROLLI ***

            ' **** LISTA DI TUTTI I CAMPI DI QUESTA TABELLA PER MANDARE I POSSIBILI TRIGGER  *** 
            Dim TT As DataTable = MMain.NT.Sistema.Tabella("SELECT * FROM so_fields WHERE tablename='" & Replace(Riga("tablename").ToString, "'", "''") & "' ORDER BY fieldname")
            ' Rows marked Deleted are skipped, and each remaining field name becomes a plain combo
            ' entry.
            For Each RT As DataRow In TT.Rows
                If RT.RowState <> DataRowState.Deleted Then
                    Me.RepositoryItemComboBox1.Items.Add(RT("fieldname"))
                End If
            Next

            ' *** LISTA DI TUTTI I CAMPI MULTISTATO  *** 
            TT = MMain.NT.Sistema.Tabella("SELECT * FROM so_fields WHERE tablename='" & Replace(Riga("tablename").ToString, "'", "''") & "' and fieldtype=2 ORDER BY fieldname")
            ' The empty first entry lets the user choose no field. Multistate fields (fieldtype=2)
            ' are listed in brackets, e.g. field stato becomes "[stato]".
            Me.RepositoryItemComboBox2.Items.Add("")
            For Each RT As DataRow In TT.Rows
                If RT.RowState <> DataRowState.Deleted Then
                    Me.RepositoryItemComboBox2.Items.Add("[" & RT("fieldname") & "]")
                End If
            Next

            ' *** Controllo nel dizionario  ***
            Dim Dic As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Riga("param"))
            If IsNothing(Dic) Then
                Dic = New Dictionary(Of String, Object)
            End If
            If Dic.ContainsKey("list_layout") Then
                ' Only "image" is checked for presence; title, subtitle, value and HR are read
                ' directly, so list_layout is expected to carry all four.
                Dim O As JObject = Dic("list_layout")
                row.Properties.Value = O("title").ToString
                row2.Properties.Value = O("subtitle").ToString
                row3.Properties.Value = O("value").ToString
                row11.Properties.Value = O("HR").ToObject(Of Integer)
                If O.TryGetValue("image", Nothing) Then
                    row25.Properties.Value = O("image").ToString
                End If
            Else
                row.Properties.Value = ""
                row2.Properties.Value = ""
                row3.Properties.Value = ""
                ' Without a saved layout, HR defaults to 25 and all texts to empty.
                row11.Properties.Value = 25
                row25.Properties.Value = ""
            End If
            If Dic.ContainsKey("TTYPE") Then
                ' Each TipiTabelle entry pairs a display value (index 0) with a stored code (index
                ' 1). The first entry whose code equals the saved TTYPE sets row1; with no match,
                ' row1 keeps its current value.
                For Each v In MMain.DB.TipiTabelle
                    If v(1) = Dic("TTYPE") Then
                        row1.Properties.Value = v(0)
                        Exit For
                    End If
                Next
            Else
                row1.Properties.Value = MMain.DB.TipiTabelle(0)(0)
            End If
            If Dic.ContainsKey("TACC") Then
                ' Flags are stored as integers. CONVBO turns them into checkbox values here, and
                ' PreparaDizionario uses CONVBO to convert them back.
                row4.Properties.Value = MMain.NT.CONVBO(CInt(Dic("TACC")))
            Else
                row4.Properties.Value = False
            End If
            If Dic.ContainsKey("SEXP") Then
                row9.Properties.Value = MMain.NT.CONVBO(CInt(Dic("SEXP")))
            Else
                row9.Properties.Value = False
            End If
            If Dic.ContainsKey("HELP") Then
                row19.Properties.Value = Dic("HELP")
            Else
                row19.Properties.Value = ""
            End If
            If Dic.ContainsKey("HELPM") Then
                row20.Properties.Value = Dic("HELPM")
            Else
                row20.Properties.Value = ""
            End If

            ' After clearing, FiltriMobile is replaced by the parsed JSON value itself, so later
            ' edits act on that object.
            FiltriMobile.Clear()
            If Dic.ContainsKey("fields_data") Then
                FiltriMobile = Dic("fields_data")
            End If

            ' *** LEGGI PROMEMORIA ***
            row23.Properties.Value = False
            TemplatePromemoria.Clear()
            If Dic.ContainsKey("reminder") Then
                Dim A As JObject = Dic("reminder")
                ' The reminder checkbox is checked only when "A" equals 1. The template is taken
                ' over as stored.
                If CInt(A("A")) = 1 Then
                    row23.Properties.Value = True
                End If
                TemplatePromemoria = A("template")
            End If

            ' *** TABELLE AGGIUNTIVE
            TabelleAggiuntive.Clear()
            If Dic.ContainsKey("additionals_tables") Then
                Dim JAT As JArray = Dic("additionals_tables")
                ' Names are lowercased in place and added only when no case-insensitive match is
                ' already in the list. For example, ["Clienti","clienti"] yields a single
                ' "clienti".
                For Each Tab As JValue In JAT
                    Tab.Value = LCase(Tab.Value)
                    Dim Trovata As Boolean = False
                    For Each R2 As JValue In TabelleAggiuntive
                        If LCase(R2.Value) = LCase(Tab.Value) Then
                            Trovata = True
                            Exit For
                        End If
                    Next
                    If Trovata = False Then
                        TabelleAggiuntive.Add(Tab)
                    End If
                Next
            End If

            ' *** TABELLE PER DUPLICAZIONE NASCOSTA  ***
            TabelleDuplicazione.Clear()
            If Dic.ContainsKey("duplications_tables") Then
                Dim JAT As JArray = Dic("duplications_tables")
                For Each Tab As JValue In JAT
                    ' Duplication tables are kept as strings, unlike the other arrays, which keep
                    ' their JSON tokens.
                    TabelleDuplicazione.Add(Tab.ToString)
                Next
            End If

            ' **** ESTRAZIONI **** 
            Estrazioni.Clear()
            If Dic.ContainsKey("extractions") Then
                Dim JAT As JArray = Dic("extractions")
                ' Each array below is expected to hold only JSON objects. The For Each casts each
                ' element to JObject and adds it unchanged, and PreparaDizionario writes the list
                ' back under the same key.
                For Each Tab As JObject In JAT
                    Estrazioni.Add(Tab)
                Next
            End If

            ' *** TRIGGER  
            TriggerLettura.Clear()
            If Dic.ContainsKey("trigger") Then
                Dim JA As JArray = Dic("trigger")
                For Each JT As JObject In JA
                    TriggerLettura.Add(JT)
                Next
            End If
            ' "trigger" and "triggerw" are loaded into two separate lists and are never merged.
            TriggerScrittura.Clear()
            If Dic.ContainsKey("triggerw") Then
                Dim JA As JArray = Dic("triggerw")
                For Each JT As JObject In JA
                    TriggerScrittura.Add(JT)
                Next
            End If

            ' *** DOCUMENTIINSOSPESO
            DocumentiInSospeso.Clear()
            If Dic.ContainsKey("DIS") Then
                Dim JA As JArray = Dic("DIS")
                For Each JT As JObject In JA
                    DocumentiInSospeso.Add(JT)
                Next
            End If

            ' *** MODIFICA  ***
            Modificatori.Clear()
            If Dic.ContainsKey("MOD") Then
                Dim JA As JArray = Dic("MOD")
                For Each JT As JObject In JA
                    Modificatori.Add(JT)
                Next
            End If

            ' *** COMMENTI ***
            Commenti.Clear()
            If Dic.ContainsKey("NOTE") Then
                Dim JA As JArray = Dic("NOTE")
                For Each JT As JObject In JA
                    Commenti.Add(JT)
                Next
            End If

            ' *** REGOLE FATTURAZIONE ***
            RegoleF.Clear()
            If Dic.ContainsKey("FRULE") Then
                Dim JA As JArray = Dic("FRULE")
                For Each JT As JObject In JA
                    RegoleF.Add(JT)
                Next
            End If

            ' *** RIPARTITORI ***
            Ripartitori.Clear()
            If Dic.ContainsKey("SPLIT") Then
                Dim JA As JArray = Dic("SPLIT")
                For Each JT As JObject In JA
                    Ripartitori.Add(JT)
                Next
            End If

            If Dic.ContainsKey("TTYPE") Then
                ' TipoTabellaAttuale is only updated when TTYPE is present; otherwise it keeps
                ' whatever value it had.
                TipoTabellaAttuale = Dic("TTYPE")
            End If

        End Set
    End Property
    Private Sub SimpleButton4_Click(sender As Object, e As EventArgs) Handles SimpleButton4.Click
        ' Closing and posting both grids' editors pushes any value still being typed into
        ' Properties.Value before the values are read below.
        VGridControl1.CloseEditor()
        VGridControl2.CloseEditor()
        VGridControl1.PostEditor()
        VGridControl2.PostEditor()

        ' The module type chosen in row1 decides whether a companion rows table is needed.
        Dim TModulo As CDati.TipoModulo = MMain.DB.TipiModuliTONumero(row1.Properties.Value)
        If TModulo = CDati.TipoModulo.Documento Then
            ' *** SE E' UN DOCUMENTO CREO LE RIGHE ***
            If MMain.NT.Sistema.ListaTabelle.Contains(Text & MMain.NT.SuffissoRighe) = False Then
                ' The rows table is named after this table plus SuffissoRighe, and is only offered
                ' when ListaTabelle lacks it. Answering No aborts the whole save, so nothing is
                ' written back.
                If MMain.NT.CBOX(MMain.NT.TR("OCCREATESUBTABLE") & " " & Text & MMain.NT.SuffissoRighe & "." & MMain.NT.TR("PROCEDE"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.No Then
                    Exit Sub
                End If
                ' *** CREO UNA TABELLA DI RIGHE ***
                If MMain.DB.CreaTabella(Text & MMain.NT.SuffissoRighe, MMain.NT.Sistema, MMain.Errore, False) = False Then
                    ' If creation fails, the error is shown and the save stops before any field is
                    ' written back.
                    MMain.FM.VisualizzaErrore(MMain.Errore.MessaggioErrore)
                    Exit Sub
                End If
                ' When opened from the table editor, a definition row for the new rows table is
                ' read from so_tables and added to the same DataTable as the edited row. This
                ' assumes so_tables already returns a row for it.
                If DaEditor And IsNothing(MMain.FM.PaginaOpzioni) = False Then
                    Dim TR As DataTable = MMain.NT.Sistema.Tabella("SELECT * FROM so_tables WHERE tablename='" & Replace(Text & MMain.NT.SuffissoRighe, "'", "''") & "'")
                    RigaNuova = _RigaTabella.Table.NewRow
                    For Each CC As DataColumn In TR.Columns
                        ' Columns are copied by name, so the edited row's table must contain every
                        ' column of so_tables.
                        RigaNuova(CC.ColumnName) = TR.Rows(0)(CC.ColumnName)
                    Next
                    RigaNuova("tvisualizzabile") = MMain.DB.GeneraStringaCategorieUtenti(MMain.NT.Sistema, TR.Rows(0)("displayable"))
                    RigaNuova("teliminabile") = MMain.DB.GeneraStringaCategorieUtenti(MMain.NT.Sistema, TR.Rows(0)("eliminable"))
                    RigaNuova("teditabile") = MMain.DB.GeneraStringaCategorieUtenti(MMain.NT.Sistema, TR.Rows(0)("editable"))
                    RigaNuova("tscaricabile_si") = MMain.DB.GeneraStringaCategorieUtenti(MMain.NT.Sistema, TR.Rows(0)("syncyes"))
                    RigaNuova("tscaricabile_sel") = MMain.DB.GeneraStringaCategorieUtenti(MMain.NT.Sistema, TR.Rows(0)("syncsel"))
                    ' NN true with CC and DD at 0 marks the row as new for the editor's own save.
                    RigaNuova("NN") = True
                    RigaNuova("CC") = 0
                    RigaNuova("DD") = 0
                    _RigaTabella.Table.Rows.Add(RigaNuova)
                    ' ***
                    MODATT = True
                End If
                ' Base tables are reloaded so ListaTabelle includes the table just created.
                MMain.DB.CaricaTabelleBase(MMain.NT.Sistema, MMain.Errore)
                CreataTabella = True
            End If
        End If

        ' lgroup is always copied, even when the param comparison below finds no change.
        Riga("lgroup") = row24.Properties.Value

        Dim S As String = JsonConvert.SerializeObject(PreparaDizionario(TModulo))
        ' The param text is compared as a whole string, so any difference in key order or
        ' formatting from the stored JSON also counts as a change. eli and CC are written back
        ' when the param text or the "eliminated" flag differs.
        If Riga("param") <> S Or Riga("eli") <> MMain.NT.CONVBO(row12.Properties.Value) Then
            MODATT = True
            Riga("param") = S
            Riga("NN") = True
            Riga("eli") = MMain.NT.CONVBO(row12.Properties.Value)
            ' CC mirrors the new eli value.
            Riga("CC") = Riga("eli")
        End If

        ' Copying ItemArray back applies every change, including lgroup, to the original row in
        ' one step.
        _RigaTabella.ItemArray = Riga.ItemArray

        ' *** DOPO VEDIAMO SE E' UN EDITOR COSI' LO SALVO ***
        If DaEditor And IsNothing(MMain.FM.PaginaOpzioni) = False Then
            ' In editor mode, the table editor is saved and a silent sync follows. Otherwise the
            ' caller must persist the updated row itself.
            MMain.FM.PaginaOpzioni.CEditorTabelle1.Salva(MMain.Errore)
            MMain.FM.SincronizzaSilenzioso()
        End If

        Close()
    End Sub
    ''' <summary>
    ''' RESTITUISCE UN DIZIONARIO CONTENENTE LA DEFINIZIONE DELLA TABELLA
    ''' </summary>
    Private Function PreparaDizionario(TModulo As CDati.TipoModulo) As Dictionary(Of String, Object)
        ' TTYPE, TACC, SEXP, HELP, HELPM, list_layout and reminder are always written. Each list
        ' is added only when non-empty, and the setter treats a missing key as an empty list, so
        ' empty lists survive a reload.
        Dim D As New Dictionary(Of String, Object)
        D.Add("TTYPE", MMain.DB.TipiTabelleTONumero(row1.Properties.Value))
        D.Add("TACC", MMain.NT.CONVBO(row4.Properties.Value))
        D.Add("SEXP", MMain.NT.CONVBO(row9.Properties.Value))
        D.Add("HELP", row19.Properties.Value)
        D.Add("HELPM", row20.Properties.Value)

        Dim B As New Dictionary(Of String, Object)
        B.Add("title", row.Properties.Value)
        B.Add("subtitle", row2.Properties.Value)
        B.Add("value", row3.Properties.Value)
        B.Add("image", row25.Properties.Value)
        ' HR is written as the grid value, and the setter reads it back with ToObject(Of Integer).
        B.Add("HR", row11.Properties.Value)
        D.Add("list_layout", B)

        If FiltriMobile.Count > 0 Then
            D.Add("fields_data", FiltriMobile)
        End If

        If TabelleAggiuntive.Count > 0 Then
            D.Add("additionals_tables", TabelleAggiuntive)
        End If
        Dim O As New JObject
        ' The reminder object is always present, with "A" set to 1 or 0 and the template even if
        ' empty.
        If row23.Properties.Value = True Then
            O.Add("A", 1)
        Else
            O.Add("A", 0)
        End If
        O.Add("template", TemplatePromemoria)
        D.Add("reminder", O)

        If TabelleDuplicazione.Count > 0 Then
            D.Add("duplications_tables", TabelleDuplicazione)
        End If

        If Estrazioni.Count > 0 Then
            D.Add("extractions", Estrazioni)
        End If

        If TriggerLettura.Count > 0 Then
            D.Add("trigger", TriggerLettura)
        End If
        If TriggerScrittura.Count > 0 Then
            D.Add("triggerw", TriggerScrittura)
        End If

        If DocumentiInSospeso.Count > 0 Then
            D.Add("DIS", DocumentiInSospeso)
        End If

        If Modificatori.Count > 0 Then
            D.Add("MOD", Modificatori)
        End If

        If Commenti.Count > 0 Then
            D.Add("NOTE", Commenti)
        End If

        If RegoleF.Count > 0 Then
            D.Add("FRULE", RegoleF)
        End If

        If Ripartitori.Count > 0 Then
            D.Add("SPLIT", Ripartitori)
        End If

        Return D
    End Function
    ''' <summary>
    ''' Lists the non-eliminated fields (eli=0) of the edited table in a single-selection dialog. It
    ''' appends the chosen field in brackets to the given editor row's value.
    ''' </summary>
    Private Sub ScegliCampiTitolo(RigaEditor As DevExpress.XtraVerticalGrid.Rows.EditorRow)
        Dim FS As New FSceltaSuTabella
        FS.Text = MMain.NT.TR("SELECTFIELDS")
        FS.Width = 300
        FS.CTabella1.VisualizzaBottoni = False
        FS.SelezioneSingola = True
        ' *** CREO LA TABELLA DEI RISULTATI 
        Dim Tab As New DataTable
        Dim CC As DataColumn
        CC = New DataColumn
        CC.ColumnName = "nomecampo"
        CC.DataType = System.Type.GetType("System.String")
        Tab.Columns.Add(CC)
        CC = New DataColumn
        CC.ColumnName = "etichetta"
        CC.DataType = System.Type.GetType("System.String")
        Tab.Columns.Add(CC)

        ' CreaColonneBase must supply the NN and CC columns that each result row sets below.
        MMain.DB.CreaColonneBase(Tab)
        MMain.DB.AggiungiColonnaGriglia(MMain.NT.Sistema, FS.CTabella1.VistaGriglia, FS.CTabella1, New CDati.CCampo(CDati.TipoCampo.Testo, "etichetta", MMain.NT.TR("FIELD"), 150, MMain.NT.ColoreTestoColonna, MMain.NT.ColoreDisattivatoCampo), False, MMain.Errore, False)

        Dim TT As DataTable = MMain.NT.Sistema.Tabella("SELECT * FROM so_fields WHERE tablename = '" & Replace(_RigaTabella("tablename").ToString, "'", "''") & "' and eli=0 ORDER BY fieldname")
        Dim I As Integer = 0
        For Each RT As DataRow In TT.Rows
            If RT.RowState <> DataRowState.Deleted Then
                Dim RC As DataRow = Tab.NewRow
                RC("nomecampo") = RT("fieldname")
                RC("etichetta") = RT("fieldlabel")
                I += 1

                RC("NN") = False
                RC("CC") = 0

                Tab.Rows.Add(RC)
            End If
        Next
        FS.CTabella1.TabellaDati = Tab
        FS.ShowDialog()
        If FS.ChiusoConX = False Then
            ' The selection is appended, not replaced. For example, "[nome]" plus a chosen citta
            ' gives "[nome][citta]". Closing with X leaves the value untouched.
            RigaEditor.Properties.Value = RigaEditor.Properties.Value & "[" & FS.RigaSelezionata("nomecampo") & "]"
        End If
        FS.Dispose()

    End Sub

    Private Sub RepositoryItemButtonEdit1_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles RepositoryItemButtonEdit1.ButtonClick
        ' The focused row of VGridControl1 is cast to an EditorRow, since only editor rows carry
        ' the button editor.
        Dim R As DevExpress.XtraVerticalGrid.Rows.EditorRow = VGridControl1.FocusedRow
        Dim F As New FEditorAbbinamento
        F.Text = MMain.NT.TR("SELECTFIELDS")
        F.Label1.Text = MMain.NT.TR("FIELDTITLE")
        F.Testo.Text = R.Properties.Value
        F.PerEspressioni = False
        ' The matching editor starts from the current text and is limited to this table's fields,
        ' without expressions.
        F.SoloTabella = True
        F.NomeTabella = _RigaTabella("tablename")
        F.ShowDialog()
        ' The value is replaced only when the editor reports a valid match.
        ' BeginDataUpdate/EndDataUpdate surround the change so the grid refreshes once.
        If F.AbbinamentoCorretto Then
            VGridControl1.BeginDataUpdate()
            R.Properties.Value = F.Testo.Text
            VGridControl1.EndDataUpdate()
        End If
        F.Dispose()
    End Sub

End Class
