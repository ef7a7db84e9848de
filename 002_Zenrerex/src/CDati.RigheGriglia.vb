' Adds one row to a DevExpress vertical grid for a field definition and picks the in-place editor
' that matches the field's type. Separators become non-focusable category rows. Every other field
' gets an editor row linked both ways to a new CRigaVerticale, kept in Campo.Controllo, whose
' flags the type-specific branches read afterwards. Most editor kinds are shared: the grid's
' RepositoryItems are searched by type and Tag, and a new editor is built only when none matches.
' Date, tree and sub-table fields also store popup controls in the BoxData, BoxAlbero and
' SottoTabelle dictionaries under the key held in Campo.Controllo.Chiave.
Imports System.Data.SqlClient
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Mask
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraVerticalGrid
Imports Ionic.Zip
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Class CDati


    ''' <summary>
    ''' Returns True when the row is built, and also when a list field has no parameters and keeps
    ''' the grid's default editor. Returns False when an exception is caught, with errore holding a
    ''' code and the message. Each call appends to Griglia.Rows, so rows appear in call order.
    ''' </summary>
    Function AggiungiRigaGriglia(Sistema As CSistema, Dettaglio As IDettaglio, Griglia As DevExpress.XtraVerticalGrid.VGridControl, Campo As CCampoControllo, ByRef errore As CPocketSell.CErrore) As Boolean

        ' Clears errore first, so a caller reading it after a True result does not see a failure
        ' from an earlier call. The same object is later handed to RecuperaElenco and
        ' CaricaAlbero.
        errore.Reset()

        Try

            Dim R As Rows.BaseRow = Nothing
            ' Separators carry no value, so Controllo is cleared and a CategoryRow is used as a
            ' heading. AllowFocus False keeps keyboard navigation from stopping on it. No case of
            ' the later Select handles Separatore, so after styling nothing more is done for this
            ' row.
            If (Campo.TipoCampo = TipoCampo.Separatore) Then
                Campo.Controllo = Nothing
                R = New Rows.CategoryRow()
                ' The tooltip shows the internal field name in brackets, e.g. a field named codice
                ' shows "[codice]", while the caption shows the user label.
                R.Properties.ToolTip = "[" & Campo.NomeCampo & "]"
                R.Height = 25
                R.Properties.Caption = Campo.EtichettaCampo
                R.OptionsRow.AllowFocus = False
                Griglia.Rows.Add(R)
            Else
                ' The editor row is added to the grid before its editor is chosen. A
                ' CRigaVerticale links field, row and controller in both directions
                ' (Campo.Controllo.Campo, R.Tag, Riga), so code holding any one of them can reach
                ' the others.
                R = New Rows.EditorRow()
                R.Height = 25
                R.Properties.ToolTip = "[" & Campo.NomeCampo & "]"
                R.Properties.Caption = Campo.EtichettaCampo
                Griglia.Rows.Add(R)
                Campo.Controllo = New CRigaVerticale()
                Campo.Controllo.Campo = Campo
                R.Tag = Campo.Controllo
                DirectCast(Campo.Controllo, CRigaVerticale).Riga = R
                Campo.Controllo.Obbligatorio = Campo.Obbligatorio
                ' Editabile and Visualizzabile are derived through NT.NPER with the current
                ' system. The list, sub-table, e-mail, link, position and text branches read
                ' Campo.Controllo.Editabile, so these assignments must stay ahead of the Select.
                Campo.Controllo.Editabile = NT.NPER(Campo.Editabile, Sistema)
                Campo.Controllo.Visualizzabile = NT.NPER(Campo.Visualizzabile, Sistema)
                ' Each controller of the same detail gets the detail's field list and the detail
                ' itself.
                Campo.Controllo.ElencoCampi = Dettaglio.ElencoCampi
                Campo.Controllo.Dettaglio = Dettaglio
            End If



            If (IsNothing(R)) Then
                Return False
            End If

            ' The Use flags make the row's own colours and font take precedence over the grid's
            ' appearance; without them the values set below would not be applied.
            R.Appearance.Options.UseForeColor = True
            R.Appearance.Options.UseBackColor = True
            R.Appearance.Options.UseFont = True

            ' Style entries "CDT" and "CDS" override text and background colour after conversion
            ' through NT.COLORE. When a key is absent, the NT defaults for field text and
            ' background are used.
            If (Campo.Stile.ContainsKey("CDT")) Then
                R.Appearance.ForeColor = NT.COLORE(Campo.Stile("CDT"))
            Else
                R.Appearance.ForeColor = NT.ColoreTestoCampo
            End If
            If (Campo.Stile.ContainsKey("CDS")) Then
                R.Appearance.BackColor = NT.COLORE(Campo.Stile("CDS"))
            Else
                R.Appearance.BackColor = NT.ColoreSfondoCampo
            End If
            ' A TF value of 1 gives bold and 2 gives italic, both in the FontCampoMobile face and
            ' size. Any other value leaves the font the row would otherwise use.
            Select Case Campo.Stile("TF")
                Case 1
                    R.Appearance.Font = New Font(FontCampoMobile.Name, FontCampoMobile.Size, FontStyle.Bold)
                Case 2
                    R.Appearance.Font = New Font(FontCampoMobile.Name, FontCampoMobile.Size, FontStyle.Italic)
            End Select

            ' tr records whether a reusable editor was found in the grid's repository. Each branch
            ' resets it before searching and builds a new editor only when it stays False.
            Dim tr As Boolean = False


            Select Case Campo.TipoCampo

                ' Button fields use a hyperlink editor; the search looks for one whose Tag is
                ' "##pulsante##". A newly built one copies its normal colours into the focused
                ' appearance, so the cell looks the same when selected, and its clicks go to
                ' BottoneSceltaPulsante.
                Case TipoCampo.Pulsante
                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemHyperLinkEdit) Then
                            Continue For
                        End If
                        Dim pul = DirectCast(S, RepositoryItemHyperLinkEdit)
                        If (pul.Tag = "##pulsante##") Then
                            R.Properties.RowEdit = pul
                            tr = True
                            Exit For
                        End If
                    Next
                    If (tr = False) Then
                        Dim hyperLink As RepositoryItemHyperLinkEdit = New RepositoryItemHyperLinkEdit()
                        hyperLink.Tag = "###pulsante##"
                        hyperLink.AllowMouseWheel = False
                        AddHandler hyperLink.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository
                        Griglia.RepositoryItems.Add(hyperLink)
                        ' The translated "EXECUTE" text is written into the row value, so it is
                        ' what the hyperlink displays. It is set only on the path that builds a
                        ' new editor.
                        R.Properties.Value = NT.TR("EXECUTE")
                        hyperLink.AppearanceFocused.BackColor = hyperLink.Appearance.BackColor
                        hyperLink.AppearanceFocused.ForeColor = hyperLink.Appearance.ForeColor

                        AddHandler hyperLink.Click, AddressOf Me.BottoneSceltaPulsante
                        R.Properties.RowEdit = hyperLink
                    End If

                ' Both integer kinds use a spin editor with IsFloatValue False, so values stay
                ' whole numbers. The mouse wheel is disabled so scrolling over the grid cannot
                ' change the value under the pointer.
                Case TipoCampo.NumeroInteroBIG, TipoCampo.NumeroIntero
                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemSpinEdit) Then
                            Continue For
                        End If
                        Dim tex = DirectCast(S, RepositoryItemSpinEdit)
                        If (tex.Tag = "##numerointero##") Then
                            R.Properties.RowEdit = tex
                            tr = True
                            Exit For
                        End If
                    Next
                    If (tr = False) Then
                        Dim Spin As RepositoryItemSpinEdit = New RepositoryItemSpinEdit()
                        Spin.Tag = "###numerointero##"
                        Spin.IsFloatValue = False
                        Spin.AllowMouseWheel = False

                        AddHandler Spin.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                        Griglia.RepositoryItems.Add(Spin)
                        R.Properties.RowEdit = Spin
                    End If

                ' For percentages, ND sets the decimal digits. The mask becomes "P" followed by
                ' ND, with "P0" collapsed to plain "P", and the editor is shared by the tag
                ' "##P<nd>##". Example: ND 3 gives mask "P3", tag "##P3##" and Precision 3;
                ' without ND the mask is "P", the tag "##P2##" and Precision 2.
                Case TipoCampo.Percentuale
                    Dim MascheraPercentuale As String = "P"
                    Dim nd = 2
                    If (Campo.Parametri.ContainsKey("ND")) Then
                        nd = Campo.Parametri("ND")
                        MascheraPercentuale = "P" & Campo.Parametri("ND").ToString()
                        If (MascheraPercentuale = "P0") Then
                            MascheraPercentuale = "P"
                        End If
                    End If
                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemCalcEdit) Then
                            Continue For
                        End If
                        Dim calc = DirectCast(S, RepositoryItemCalcEdit)
                        ' Every calculator editor visited during the search gets its mouse wheel
                        ' turned off, not only the matching one. Editors built by the decimal and
                        ' currency branches are therefore affected too.
                        calc.AllowMouseWheel = False
                        If (calc.Tag = "##P" & nd & "##") Then
                            R.Properties.RowEdit = calc
                            tr = True
                            Exit For
                        End If
                    Next
                    If (tr = False) Then
                        Dim Calc As RepositoryItemCalcEdit = New RepositoryItemCalcEdit()
                        Calc.Tag = "##P" & nd & "##"
                        Calc.Mask.MaskType = MaskType.Numeric
                        Calc.Mask.EditMask = MascheraPercentuale
                        Calc.Mask.UseMaskAsDisplayFormat = True
                        Calc.Precision = nd

                        AddHandler Calc.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                        Griglia.RepositoryItems.Add(Calc)
                        R.Properties.RowEdit = Calc
                    End If

                ' Decimal numbers default to mask "n2". With ND 4 the mask is "n4", the tag
                ' "##n4##" and Precision 4, so all four-decimal fields share one editor. The tag
                ' differs from the percentage and currency tags, so those editors are never picked
                ' here.
                Case TipoCampo.NumeroVirgola
                    Dim MascheraDecimali As String = "n2"
                    Dim nd = 2
                    If (Campo.Parametri.ContainsKey("ND")) Then
                        MascheraDecimali = "n" & Campo.Parametri("ND").ToString()
                        nd = Campo.Parametri("ND")
                    End If
                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemCalcEdit) Then
                            Continue For
                        End If
                        Dim calc = DirectCast(S, RepositoryItemCalcEdit)
                        calc.AllowMouseWheel = False
                        If (calc.Tag = "##" & MascheraDecimali & "##") Then
                            R.Properties.RowEdit = calc
                            tr = True
                            Exit For
                        End If
                    Next
                    If (tr = False) Then
                        Dim Calc As RepositoryItemCalcEdit = New RepositoryItemCalcEdit()
                        Calc.Tag = "##" & MascheraDecimali & "##"
                        Calc.Mask.MaskType = MaskType.Numeric
                        Calc.Mask.EditMask = MascheraDecimali
                        Calc.Mask.UseMaskAsDisplayFormat = True
                        Calc.Precision = nd

                        Griglia.RepositoryItems.Add(Calc)

                        AddHandler Calc.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                        R.Properties.RowEdit = Calc
                    End If
                    ' The row starts at 0.0 whether the editor was found or newly created.
                    R.Properties.Value = 0.0
                ' Any existing check editor is reused, with no tag test. A new one stores 1 for
                ' checked and 0 for unchecked, and shows a null value as unchecked rather than in
                ' the third state.
                Case TipoCampo.Check
                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemCheckEdit) Then
                            Continue For
                        End If
                        Dim chk = DirectCast(S, RepositoryItemCheckEdit)
                        R.Properties.RowEdit = chk
                        tr = True
                        Exit For
                    Next
                    If (tr = False) Then
                        Dim CheckBox As RepositoryItemCheckEdit = New RepositoryItemCheckEdit()
                        CheckBox.NullStyle = StyleIndeterminate.Unchecked
                        CheckBox.ValueChecked = 1
                        CheckBox.ValueUnchecked = 0

                        AddHandler CheckBox.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                        Griglia.RepositoryItems.Add(CheckBox)
                        R.Properties.RowEdit = CheckBox
                    End If
                ' Colours likewise reuse the first colour editor found. StoreColorAsInteger makes
                ' the edit value an integer instead of a Color structure.
                Case TipoCampo.Colore
                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemColorEdit) Then
                            Continue For
                        End If
                        Dim colo = DirectCast(S, RepositoryItemColorEdit)
                        R.Properties.RowEdit = colo
                        tr = True
                        Exit For
                    Next
                    If (tr = False) Then
                        Dim Colore As RepositoryItemColorEdit = New RepositoryItemColorEdit()
                        AddHandler Colore.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                        Colore.StoreColorAsInteger = True
                        Griglia.RepositoryItems.Add(Colore)
                        R.Properties.RowEdit = Colore
                    End If
                ' For checked lists with no parameters, the method returns True and the row keeps
                ' the grid's default editor. The editor is shared by the "glist" name, so fields
                ' bound to the same list use one instance whose items were loaded once, when it
                ' was built.
                Case TipoCampo.ElencoCheck
                    If (IsNothing(Campo.Parametri)) Then
                        Return True
                    End If
                    Dim gl As String = CType(Campo.Parametri("glist"), String)
                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemCheckedComboBoxEdit) Then
                            Continue For
                        End If
                        Dim chk = DirectCast(S, RepositoryItemCheckedComboBoxEdit)
                        If (chk.Tag = gl) Then
                            R.Properties.RowEdit = chk
                            tr = True
                            Exit For
                        End If
                    Next
                    If (tr = False) Then
                        Dim BoxUtenti As RepositoryItemCheckedComboBoxEdit = New RepositoryItemCheckedComboBoxEdit()
                        BoxUtenti.Tag = gl

                        ' The Plus button is added only when the field that builds the editor is
                        ' editable. Fields that later reuse the editor get the same buttons
                        ' whatever their own flag says.
                        If (Campo.Controllo.Editabile) Then
                            Dim ButtonAggiungi As New Controls.EditorButton()
                            ButtonAggiungi.Kind = Controls.ButtonPredefines.Plus
                            BoxUtenti.Buttons.Add(ButtonAggiungi)
                        End If
                        BoxUtenti.TextEditStyle = TextEditStyles.DisableTextEditor
                        Griglia.RepositoryItems.Add(BoxUtenti)


                        AddHandler BoxUtenti.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository
                        ' Pressing the Plus button raises ButtonPressed, which is handled by
                        ' Dettaglio.BottoneElenco.
                        AddHandler BoxUtenti.ButtonPressed, AddressOf Dettaglio.BottoneElenco
                        R.Properties.RowEdit = BoxUtenti

                        ' Items come from the list named by "glist"; each record's "v" entry
                        ' becomes one text item.
                        Dim elenco = DB.RecuperaElenco(CType(Campo.Parametri("glist"), String), NT.Sistema, errore)
                        For Each rec In elenco
                            BoxUtenti.Items.Add(rec("v").ToString())
                        Next
                    End If
                ' For the user list, one shared editor is tagged "#elencoutenti#". The keys of
                ' Sistema.ListaUtenti are copied and sorted, and the matching values are added in
                ' key order; with keys "b" and "a", the value for "a" is listed first.
                Case TipoCampo.ElencoUtenti
                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemComboBox) Then
                            Continue For
                        End If
                        Dim ch = DirectCast(S, RepositoryItemComboBox)
                        If (ch.Tag = "#elencoutenti#") Then
                            R.Properties.RowEdit = ch
                            tr = True
                            Exit For
                        End If
                    Next
                    If (tr = False) Then
                        Dim BoxUtenti As RepositoryItemComboBox = New RepositoryItemComboBox()
                        BoxUtenti.Tag = "#elencoutenti#"
                        BoxUtenti.TextEditStyle = TextEditStyles.DisableTextEditor
                        Griglia.RepositoryItems.Add(BoxUtenti)

                        AddHandler BoxUtenti.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                        R.Properties.RowEdit = BoxUtenti
                        Dim listNrec As New List(Of String)(Sistema.ListaUtenti.Keys)
                        listNrec.Sort()
                        'qui carica gli utenti
                        For Each chiave In listNrec
                            BoxUtenti.Items.Add(Sistema.ListaUtenti.Item(chiave))
                        Next
                    End If
                ' Plain lists share editors by "glist" name and follow the same Plus button rule
                ' as the checked list. They use a single-choice combo box in which text cannot be
                ' typed.
                Case TipoCampo.Elenco
                    If (IsNothing(Campo.Parametri)) Then
                        Return True
                    End If
                    Dim gl As String = CType(Campo.Parametri("glist"), String)
                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemComboBox) Then
                            Continue For
                        End If
                        Dim ch = DirectCast(S, RepositoryItemComboBox)
                        If (ch.Tag = gl) Then
                            R.Properties.RowEdit = ch
                            tr = True
                            Exit For
                        End If
                    Next
                    If (tr = False) Then
                        Dim Lista As RepositoryItemComboBox = New RepositoryItemComboBox()
                        Lista.Tag = gl

                        If (Campo.Controllo.Editabile) Then
                            Dim ButtonAggiungi As New Controls.EditorButton()
                            ButtonAggiungi.Kind = Controls.ButtonPredefines.Plus
                            Lista.Buttons.Add(ButtonAggiungi)
                        End If
                        Lista.TextEditStyle = TextEditStyles.DisableTextEditor
                        Griglia.RepositoryItems.Add(Lista)

                        AddHandler Lista.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                        AddHandler Lista.ButtonPressed, AddressOf Dettaglio.BottoneElenco

                        R.Properties.RowEdit = Lista

                        Dim elenco = DB.RecuperaElenco(CType(Campo.Parametri("glist"), String), NT.Sistema, errore)
                        For Each rec In elenco
                            Lista.Items.Add(rec("v").ToString())
                        Next
                    End If
                ' Without a "dtype" style, the mask string stays "data". With one, "data" or
                ' "date" become "d", "ora" or "time" become "t", "dataora" becomes "g", and any
                ' other value falls back to "t".
                Case TipoCampo.Data
                    Dim MascheraData = "data"
                    If (Campo.Stile.ContainsKey("dtype")) Then
                        MascheraData = CType(Campo.Stile("dtype"), String)
                        Select Case MascheraData
                            Case "data", "date"
                                MascheraData = "d"
                            Case "ora", "time"
                                MascheraData = "t"
                            Case "dataora"
                                MascheraData = "g"
                            Case Else
                                MascheraData = "t"
                        End Select
                    End If
                    ' Each date row gets its own button editor, tagged with a new GUID and never
                    ' reused. Its buttons are cleared and replaced by one glyph button tagged "0".
                    Dim data As RepositoryItemButtonEdit = New RepositoryItemButtonEdit()
                    data.Tag = Guid.NewGuid().ToString()
                    data.Buttons.Clear()


                    Dim Bottone = New Controls.EditorButton()
                    Bottone.Kind = Controls.ButtonPredefines.Glyph
                    Bottone.Tag = "0"
                    data.Buttons.Add(Bottone)

                    data.Mask.MaskType = MaskType.DateTime
                    data.Mask.EditMask = MascheraData


                    ' The same GUID is stored as the controller's key and as the BoxData key for
                    ' the calendar popup. This string is the link between the row and its
                    ' calendar.
                    Campo.Controllo.Chiave = data.Tag


                    ' The calendar control is hosted in a ToolStripDropDown through a
                    ' ToolStripControlHost. Its TipoCalendario is the same format string as the
                    ' mask, and its parent control, table and current row are set to Nothing.
                    Dim cBoxData As New CBoxData()
                    cBoxData.Campo = Campo

                    Dim contenitoreTool = New ToolStripDropDown()
                    cBoxData.Contenitore = contenitoreTool
                    cBoxData.TipoCalendario = MascheraData
                    cBoxData.ControlloPadre = Nothing
                    cBoxData.TabellaPadre = Nothing
                    cBoxData.RigaAttuale = Nothing

                    Dim tsi = New ToolStripControlHost(cBoxData)
                    contenitoreTool.Items.Add(tsi)

                    ' Button clicks go to BottoneSceltaData; changes to the edit value go to
                    ' Dettaglio.CambioValoreRepository.
                    AddHandler data.ButtonClick, AddressOf BottoneSceltaData


                    AddHandler data.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                    Griglia.RepositoryItems.Add(data)

                    R.Properties.RowEdit = data
                    ' The display format uses the same format string as the mask, so the text
                    ' shown when not editing matches the text typed.
                    R.Properties.RowEdit.DisplayFormat.FormatType = FormatType.DateTime
                    R.Properties.RowEdit.DisplayFormat.FormatString = MascheraData

                    BoxData.Add(data.Tag, cBoxData)

                ' A tree field's key is its GGUID plus "G". The popup tree is built and stored in
                ' BoxAlbero only the first time that key is seen, loading the "TREE" parameter
                ' when present. A new button editor is still created on every call.
                Case TipoCampo.Albero
                    Dim albero As RepositoryItemButtonEdit = New RepositoryItemButtonEdit()
                    albero.Tag = Campo.GGUID & "G"
                    Campo.Controllo.Chiave = albero.Tag
                    albero.Buttons.Clear()
                    albero.TextEditStyle = Controls.TextEditStyles.DisableTextEditor
                    Dim Bottone = New Controls.EditorButton()
                    Bottone.Kind = Controls.ButtonPredefines.Glyph
                    Bottone.Tag = "0"
                    albero.Buttons.Add(Bottone)
                    If (Not BoxAlbero.ContainsKey(albero.Tag)) Then
                        Dim cBoxAlbero As New CBoxAlbero()
                        If (Campo.Parametri.ContainsKey("TREE")) Then
                            cBoxAlbero.CaricaAlbero(Campo.Parametri("TREE"), errore)
                        End If
                        cBoxAlbero.Campo = Campo
                        Dim contenitoreTool = New ToolStripDropDown()
                        cBoxAlbero.Contenitore = contenitoreTool
                        cBoxAlbero.ControlloPadre = Nothing
                        cBoxAlbero.TabellaPadre = Nothing
                        cBoxAlbero.RigaAttuale = Nothing

                        Dim tsi = New ToolStripControlHost(cBoxAlbero)
                        contenitoreTool.Items.Add(tsi)
                        BoxAlbero.Add(albero.Tag, cBoxAlbero)
                    End If


                    AddHandler albero.ButtonClick, AddressOf Me.BottoneSceltaAlbero

                    AddHandler albero.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                    Griglia.RepositoryItems.Add(albero)

                    R.Properties.RowEdit = albero
                ' Sub-tables get an editor only when the field is editable. Otherwise no RowEdit
                ' is set and the row shows the grid's default editor.
                Case TipoCampo.SottoTabella

                    If (Campo.Controllo.Editabile) Then
                        Dim sottoT As RepositoryItemButtonEdit = New RepositoryItemButtonEdit()
                        sottoT.Buttons.Clear()
                        ' Button order matters: index 0 is the glyph (Tag "0"), 1 the Plus (Tag
                        ' "1") and 2 the Delete (Tag "2"). The visibility code below addresses
                        ' them by these indexes.
                        Dim Bottone = New Controls.EditorButton()
                        Bottone.Kind = Controls.ButtonPredefines.Glyph
                        Bottone.Tag = "0"
                        sottoT.Buttons.Add(Bottone)

                        Dim add = New Controls.EditorButton()
                        add.Kind = Controls.ButtonPredefines.Plus
                        add.Tag = "1"
                        sottoT.Buttons.Add(add)

                        Dim removeb = New Controls.EditorButton()
                        removeb.Kind = Controls.ButtonPredefines.Delete
                        removeb.Tag = "2"
                        sottoT.Buttons.Add(removeb)

                        sottoT.Tag = Campo.GGUID & "G"
                        Campo.Controllo.Chiave = sottoT.Tag
                        ' The sub-table popup is created once per GGUID-based key, hosted in a
                        ' drop-down, and given the current Dettaglio.
                        If (Not SottoTabelle.ContainsKey(sottoT.Tag)) Then
                            Dim cSotto As New CBOXSottoTabella()
                            cSotto.Campo = Campo
                            Dim contenitoreTool = New ToolStripDropDown()
                            cSotto.Contenitore = contenitoreTool
                            cSotto.ControlloPadre = Nothing
                            cSotto.TabellaPadre = Nothing
                            cSotto.Dettaglio = Dettaglio
                            Dim tsi = New ToolStripControlHost(cSotto)
                            contenitoreTool.Items.Add(tsi)
                            SottoTabelle.Add(sottoT.Tag, cSotto)
                        End If


                        ' This editor reports EditValueChanging to CambiamentoRigaSottoTabella and
                        ' button clicks to BottoneRigaSottoTabella. Unlike the other editors here,
                        ' it is not wired to CambioValoreRepository.
                        AddHandler sottoT.EditValueChanging, AddressOf CambiamentoRigaSottoTabella

                        AddHandler sottoT.ButtonClick, AddressOf BottoneRigaSottoTabella

                        sottoT.TextEditStyle = Controls.TextEditStyles.DisableTextEditor
                        ' Button visibility depends on the source table named by "ntab". If that
                        ' table is not editable by NT.NPER, Delete hides. If it is not viewable,
                        ' cannot be built, or "ntab" is missing, all three buttons hide. When
                        ' Parametri is Nothing, all buttons stay visible.
                        If Not IsNothing(Campo.Parametri) Then
                            If (Campo.Parametri.ContainsKey("ntab")) Then
                                Dim tabsource As CTabellaDB = DB.CreaCTabellaDB(NT.Sistema, CStr(Campo.Parametri("ntab")))
                                If (Not IsNothing(tabsource)) Then
                                    If (Not NT.NPER(tabsource.Editabile)) Then
                                        sottoT.Buttons(2).Visible = False
                                    End If
                                    If (Not NT.NPER(tabsource.Visualizzabile)) Then
                                        sottoT.Buttons(0).Visible = False
                                        sottoT.Buttons(1).Visible = False
                                        sottoT.Buttons(2).Visible = False
                                    End If
                                Else
                                    sottoT.Buttons(0).Visible = False
                                    sottoT.Buttons(1).Visible = False
                                    sottoT.Buttons(2).Visible = False
                                End If
                            Else
                                sottoT.Buttons(0).Visible = False
                                sottoT.Buttons(1).Visible = False
                                sottoT.Buttons(2).Visible = False
                            End If
                        End If
                        Griglia.RepositoryItems.Add(sottoT)
                        R.Properties.RowEdit = sottoT
                    End If


                ' The e-mail editor is shared under "##email##". The button a new
                ' RepositoryItemButtonEdit starts with becomes an ellipsis with the mail10 image,
                ' and its clicks go to BottoneInvioMail. Typing is allowed only if the field that
                ' built the editor is editable.
                Case TipoCampo.Email
                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemButtonEdit) Then
                            Continue For
                        End If
                        Dim pul = DirectCast(S, RepositoryItemButtonEdit)
                        If (pul.Tag = "##email##") Then
                            R.Properties.RowEdit = pul
                            tr = True
                            Exit For
                        End If
                    Next
                    If (tr = False) Then
                        Dim link As RepositoryItemButtonEdit = New RepositoryItemButtonEdit()
                        link.Tag = "##email##"
                        link.Buttons(0).Kind = Controls.ButtonPredefines.Ellipsis
                        link.Buttons(0).Image = My.Resources.Resources.mail10
                        If (Campo.Controllo.Editabile) Then
                            link.TextEditStyle = Controls.TextEditStyles.Standard
                        Else
                            link.TextEditStyle = Controls.TextEditStyles.DisableTextEditor
                        End If


                        AddHandler link.ButtonClick, AddressOf Me.BottoneInvioMail

                        AddHandler link.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                        Griglia.RepositoryItems.Add(link)
                        R.Properties.RowEdit = link
                    End If
                ' Links follow the same pattern with the "##link##" tag, the rete16 image and
                ' clicks sent to BottoneURL.
                Case TipoCampo.Link
                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemButtonEdit) Then
                            Continue For
                        End If
                        Dim pul = DirectCast(S, RepositoryItemButtonEdit)
                        If (pul.Tag = "##link##") Then
                            R.Properties.RowEdit = pul
                            tr = True
                            Exit For
                        End If
                    Next
                    If (tr = False) Then
                        Dim link As RepositoryItemButtonEdit = New RepositoryItemButtonEdit()
                        link.Tag = "##link##"
                        link.Buttons(0).Kind = Controls.ButtonPredefines.Ellipsis
                        link.Buttons(0).Image = My.Resources.Resources.rete16
                        If (Campo.Controllo.Editabile) Then
                            link.TextEditStyle = Controls.TextEditStyles.Standard
                        Else
                            link.TextEditStyle = Controls.TextEditStyles.DisableTextEditor
                        End If


                        AddHandler link.ButtonClick, AddressOf Me.BottoneURL

                        AddHandler link.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                        Griglia.RepositoryItems.Add(link)
                        R.Properties.RowEdit = link
                    End If


                ' The allocator list is one shared combo tagged "##ripartitori##". It is filled
                ' once from so_allocators rows whose eli column is 0, ordered by allocatorname.
                Case TipoCampo.RipartitoreValore
                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemComboBox) Then
                            Continue For
                        End If
                        Dim ch = DirectCast(S, RepositoryItemComboBox)
                        If (ch.Tag = "##ripartitori##") Then
                            R.Properties.RowEdit = ch
                            tr = True
                            Exit For
                        End If
                    Next
                    If (tr = False) Then
                        Dim BoxAllocator As RepositoryItemComboBox = New RepositoryItemComboBox()
                        BoxAllocator.Tag = "##ripartitori##"
                        BoxAllocator.TextEditStyle = TextEditStyles.DisableTextEditor
                        AddHandler BoxAllocator.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                        Griglia.RepositoryItems.Add(BoxAllocator)
                        R.Properties.RowEdit = BoxAllocator
                        Dim s = "SELECT allocatorname FROM so_allocators WHERE eli=0 ORDER BY allocatorname"
                        Dim TabA As DataTable = Sistema.Tabella(s)
                        For Each rAllo As DataRow In TabA.Rows
                            ' Rows in the Deleted state are skipped, because reading a column of a
                            ' deleted DataRow throws.
                            If (rAllo.RowState <> DataRowState.Deleted) Then
                                BoxAllocator.Items.Add(rAllo("allocatorname"))
                            End If
                        Next

                    End If

                ' Geographic position uses a shared "##posizionegeografica##" editor with the
                ' mondo10 image. Clicks go to BottonePosizioneGeografica, and typing follows the
                ' same editable rule as e-mail.
                Case TipoCampo.PosizioneGeografica
                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemButtonEdit) Then
                            Continue For
                        End If
                        Dim pul = DirectCast(S, RepositoryItemButtonEdit)
                        If (pul.Tag = "##posizionegeografica##") Then
                            R.Properties.RowEdit = pul
                            tr = True
                            Exit For
                        End If
                    Next
                    If (tr = False) Then
                        Dim link As RepositoryItemButtonEdit = New RepositoryItemButtonEdit()
                        link.Tag = "##posizionegeografica##"
                        link.Buttons(0).Kind = Controls.ButtonPredefines.Ellipsis
                        link.Buttons(0).Image = My.Resources.Resources.mondo10
                        If (Campo.Controllo.Editabile) Then
                            link.TextEditStyle = Controls.TextEditStyles.Standard
                        Else
                            link.TextEditStyle = Controls.TextEditStyles.DisableTextEditor
                        End If


                        AddHandler link.ButtonClick, AddressOf Me.BottonePosizioneGeografica

                        AddHandler link.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                        Griglia.RepositoryItems.Add(link)
                        R.Properties.RowEdit = link
                    End If

                ' Text gets its own editor only when the field is editable and "NCAR" is positive.
                ' Editors are shared by MaxLength, so all fields limited to 50 characters use one
                ' editor. In every other case the row keeps the grid's default editor, with no
                ' length limit.
                Case TipoCampo.Testo


                    If (Campo.Controllo.Editabile) Then
                        If (Campo.Parametri.ContainsKey("NCAR")) Then
                            If (Campo.Parametri("NCAR") > 0) Then
                                tr = False
                                For Each S In Griglia.RepositoryItems
                                    If (Not TypeOf S Is RepositoryItemTextEdit) Then
                                        Continue For
                                    End If
                                    Dim tex = DirectCast(S, RepositoryItemTextEdit)
                                    ' Matching uses MaxLength alone, so any text editor with the
                                    ' same limit qualifies, whatever its Tag.
                                    If (tex.MaxLength = Campo.Parametri("NCAR")) Then
                                        R.Properties.RowEdit = tex
                                        tr = True
                                        Exit For
                                    End If
                                Next
                                If (tr = False) Then

                                    Dim texte As RepositoryItemTextEdit = New RepositoryItemTextEdit()

                                    AddHandler texte.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository
                                    texte.MaxLength = Campo.Parametri("NCAR")

                                    Griglia.RepositoryItems.Add(texte)
                                    R.Properties.RowEdit = texte
                                End If
                            End If
                        End If
                    End If
                ' State lists use an image combo shared by "glist" name. Each state's picture
                ' lives in the shared FM.ElencoImmagini collection under the key
                ' "table|field|value".
                Case TipoCampo.ElencoStati
                    If (IsNothing(Campo.Parametri)) Then
                        Return True
                    End If
                    Dim gl As String = CType(Campo.Parametri("glist"), String)
                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemImageComboBox) Then
                            Continue For
                        End If
                        Dim ch = DirectCast(S, RepositoryItemImageComboBox)
                        If (ch.Tag = gl) Then
                            R.Properties.RowEdit = ch
                            tr = True
                            Exit For
                        End If
                    Next
                    If (tr = False) Then
                        Dim Lista As RepositoryItemImageComboBox = New RepositoryItemImageComboBox()
                        Lista.Tag = gl

                        If (Campo.Controllo.Editabile) Then
                            Dim ButtonAggiungi As New Controls.EditorButton()
                            ButtonAggiungi.Kind = Controls.ButtonPredefines.Plus
                            Lista.Buttons.Add(ButtonAggiungi)
                        End If


                        Griglia.RepositoryItems.Add(Lista)

                        AddHandler Lista.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository


                        AddHandler Lista.ButtonPressed, AddressOf Dettaglio.BottoneElenco

                        R.Properties.RowEdit = Lista

                        Lista.LargeImages = FM.ElencoImmagini
                        Lista.SmallImages = FM.ElencoImmagini

                        Lista.TextEditStyle = TextEditStyles.DisableTextEditor

                        Dim elenco = DB.RecuperaElenco(CType(Campo.Parametri("glist"), String), NT.Sistema, errore)
                        For Each rec In elenco

                            Dim nomestato As String = Campo.NomeTabella & "|" & Campo.NomeCampo & "|" & rec("v").ToString()
                            ' This is a linear scan of the image keys. indice keeps the position
                            ' of the last match, and l ends equal to the number of keys.
                            Dim indice As Integer = -1
                            Dim l As Integer = 0
                            For Each s In FM.ElencoImmagini.Images.Keys
                                If (s = nomestato) Then
                                    indice = l
                                End If
                                l += 1
                            Next
                            Dim tui As ImageComboBoxItem = New ImageComboBoxItem()
                            tui.Description = rec("v").ToString()
                            Dim colstato As Color = NT.COLORE(rec("c"))
                            ' When no image exists for the state, a 16x16 bitmap filled with the
                            ' record's "c" colour is added, and l is used as its index because it
                            ' follows the l existing images. Example: with 7 images and no match,
                            ' l is 7 and the new square becomes image 7.
                            If (indice = -1) Then
                                Dim newimage As Bitmap = New Bitmap(16, 16)
                                Dim gr As Graphics = Graphics.FromImage(newimage)

                                Using br As SolidBrush = New SolidBrush(colstato)
                                    ' Filling from (1,1) leaves a one-pixel unfilled edge at the
                                    ' top and left; the part beyond the bitmap is clipped.
                                    gr.FillRectangle(br, 1, 1, 16, 16)
                                End Using
                                ' Only the Graphics object is disposed here; the bitmap itself is
                                ' handed to the image collection.
                                gr.Dispose()


                                FM.ElencoImmagini.AddImage(newimage, nomestato)
                                tui.ImageIndex = l
                            Else
                                tui.ImageIndex = indice
                            End If
                            tui.Value = rec("v").ToString()
                            Lista.Items.Add(tui)
                        Next

                    End If

                ' Global counters and phone numbers share one plain text editor tagged
                ' "##testo##".
                Case TipoCampo.ContatoreGlobale, TipoCampo.Telefono

                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemTextEdit) Then
                            Continue For
                        End If
                        Dim pul = DirectCast(S, RepositoryItemTextEdit)
                        If (pul.Tag = "##testo##") Then
                            R.Properties.RowEdit = pul
                            tr = True
                            Exit For
                        End If
                    Next
                    If (tr = False) Then

                        Dim texte As RepositoryItemTextEdit = New RepositoryItemTextEdit()
                        texte.Tag = "##testo##"

                        AddHandler texte.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                        Griglia.RepositoryItems.Add(texte)
                        R.Properties.RowEdit = texte
                    End If

                ' Notes use a pop-up memo editor shared under "##nota##", with its icon hidden.
                Case TipoCampo.Nota

                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemMemoExEdit) Then
                            Continue For
                        End If
                        Dim pul = DirectCast(S, RepositoryItemMemoExEdit)
                        If (pul.Tag = "##nota##") Then
                            R.Properties.RowEdit = pul
                            tr = True
                            Exit For
                        End If
                    Next
                    If (tr = False) Then
                        Dim mem As RepositoryItemMemoExEdit = New RepositoryItemMemoExEdit()
                        mem.Tag = "##nota##"
                        mem.ShowIcon = False

                        AddHandler mem.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                        Griglia.RepositoryItems.Add(mem)
                        R.Properties.RowEdit = mem
                    End If

                ' For document status, the editor is keyed by the field's GGUID, so each field has
                ' its own. States come from the "state" array of the parameters, each entry
                ' supplying "statename", "statecolor" and "def". Images follow the same
                ' lookup-or-add scheme as the state lists.
                Case TipoCampo.StatoDocumento
                    If (IsNothing(Campo.Parametri)) Then
                        Return True
                    End If
                    Dim gl As String = Campo.GGUID
                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemImageComboBox) Then
                            Continue For
                        End If
                        Dim ch = DirectCast(S, RepositoryItemImageComboBox)
                        If (ch.Tag = gl) Then
                            R.Properties.RowEdit = ch
                            tr = True
                            Exit For
                        End If
                    Next
                    If (tr = False) Then
                        Dim Lista As RepositoryItemImageComboBox = New RepositoryItemImageComboBox()
                        Lista.Tag = gl

                        Griglia.RepositoryItems.Add(Lista)

                        R.Properties.RowEdit = Lista

                        Lista.LargeImages = FM.ElencoImmagini
                        Lista.SmallImages = FM.ElencoImmagini

                        AddHandler Lista.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                        ' States are read only when Parametri holds entries; otherwise the combo
                        ' stays empty and no default is set.
                        If (Campo.Parametri.Count > 0) Then
                            Dim clist As JArray = Campo.Parametri("state")
                            Dim l = 0
                            Dim indice As Integer = -1
                            Dim statodefault As String = ""
                            For Each rec As JObject In clist
                                Dim nomestato As String = Campo.NomeTabella & "|" & Campo.NomeCampo & "|" & rec("statename").ToString()
                                ' l and indice are reset for every state, so each scan starts
                                ' again from the first image.
                                l = 0
                                indice = -1
                                For Each s In FM.ElencoImmagini.Images.Keys
                                    If (s = nomestato) Then
                                        indice = l
                                    End If
                                    l += 1
                                Next
                                Dim tui As ImageComboBoxItem = New ImageComboBoxItem()
                                tui.Description = rec("statename").ToString()
                                Dim colstato As Color = NT.COLORE(rec("statecolor"))
                                If (indice = -1) Then
                                    Dim newimage As Bitmap = New Bitmap(16, 16)
                                    Dim gr As Graphics = Graphics.FromImage(newimage)
                                    Using br As SolidBrush = New SolidBrush(colstato)
                                        gr.FillRectangle(br, 1, 1, 16, 16)
                                    End Using
                                    gr.Dispose()


                                    FM.ElencoImmagini.AddImage(newimage, nomestato)
                                    tui.ImageIndex = l
                                Else
                                    tui.ImageIndex = indice
                                End If
                                tui.Value = rec("statename").ToString()
                                Lista.Items.Add(tui)
                                ' The last state whose "def" is 1 becomes the default; if none has
                                ' it, the default stays the empty string. Both the row value and
                                ' Campo.ValoreCampo receive it, only on the path that builds the
                                ' editor.
                                If (rec("def").ToObject(Of Integer)() = 1) Then
                                    statodefault = rec("statename").ToString()
                                End If
                            Next
                            R.Properties.Value = statodefault
                            Campo.ValoreCampo = statodefault
                        End If
                    End If
                ' Currency uses mask "c" plus ND (default "c2") and a culture taken from "CU1"
                ' (default "it-IT"). Both go into the sharing tag, e.g. "##it-ITc2##", so fields
                ' that differ in culture or decimals get separate editors.
                Case TipoCampo.Valuta

                    Dim MascheraValuta As String = "c2"
                    Dim nd = 2
                    If (Campo.Parametri.ContainsKey("ND")) Then
                        MascheraValuta = "c" & Campo.Parametri("ND").ToString()
                        nd = Campo.Parametri("ND")
                    End If
                    Dim CurrencySelected As String = "it-IT"
                    If (Campo.Parametri.ContainsKey("CU1")) Then
                        CurrencySelected = Campo.Parametri("CU1")
                    End If


                    tr = False
                    For Each S In Griglia.RepositoryItems
                        If (Not TypeOf S Is RepositoryItemCalcEdit) Then
                            Continue For
                        End If
                        Dim calc = DirectCast(S, RepositoryItemCalcEdit)
                        calc.AllowMouseWheel = False
                        If (calc.Tag = "##" & CurrencySelected & MascheraValuta & "##") Then
                            R.Properties.RowEdit = calc
                            tr = True
                            Exit For
                        End If
                    Next
                    If (tr = False) Then
                        Dim newc As RepositoryItemCalcEdit = New RepositoryItemCalcEdit()
                        newc.Tag = "##" & CurrencySelected & MascheraValuta & "##"
                        newc.Precision = nd

                        Griglia.RepositoryItems.Add(newc)

                        AddHandler newc.EditValueChanged, AddressOf Dettaglio.CambioValoreRepository

                        R.Properties.RowEdit = newc
                    End If
                    ' The value and display format are applied on every call, including to a
                    ' reused editor. The custom format with a CultureInfo as provider makes the
                    ' "c" format print that culture's currency symbol and separators.
                    R.Properties.Value = 0.0
                    R.Properties.RowEdit.DisplayFormat.FormatType = FormatType.Custom
                    R.Properties.RowEdit.DisplayFormat.Format = New System.Globalization.CultureInfo(CurrencySelected)
                    R.Properties.RowEdit.DisplayFormat.FormatString = MascheraValuta


            End Select

        Catch ex As Exception
            ' Any exception while building the row ends in False, with code "E374" and the
            ' exception message. The row may already have been added to the grid by then.
            errore.CodiceErrore = "E374"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        ' Reached after every branch, including types with no case here, which keep the grid's
        ' default editor.
        Return True

    End Function


End Class
