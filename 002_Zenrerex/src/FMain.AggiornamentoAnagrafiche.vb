' Keeps the grids of open tabs in step with saved data and builds the items of a popup menu. Each
' update method walks ContenitoreTAB.TabPages, takes a page's first control when it is an IPagina,
' and works on the CAnagrafica pages whose module table matches, while CDashBoard pages only get
' AggiornaDati. AggiornaColonne adds or removes one grid column, ForzaAggiornaAnagrafica reloads
' whole data sources, and AggiornaAnagrafiche patches or inserts the grid row of one saved detail.
' Failures come back as False, with a code and the exception message in the ByRef CErrore, which
' each method resets first. The popup helpers share the BottoniMenuPop list, which ResettaPopMenu
' empties after taking its items out of BM.
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid.Columns
Imports Newtonsoft.Json

Partial Class FMain
	Inherits DevExpress.XtraEditors.XtraForm

	'pubblica

	Public Function AggiornaColonne(NomeTabella As String, NomeCampo As String, Elimina As Boolean, ByRef errore As CPocketSell.CErrore) As Boolean
		' Adds or removes the grid column for NomeCampo in open CAnagrafica pages of NomeTabella.
		' A column matches when its Tag is a CCampo or CCampoControllo with that field name. The
		' table comparison here is case-sensitive. Returns True when there was nothing to do, and
		' False with code E106 on an exception.
		errore.Reset()
		Try
			'scandaglio tutti i tab aperti
			For Each tb As Global.DevExpress.XtraTab.XtraTabPage In ContenitoreTAB.TabPages
				' Only pages whose first control is an IPagina are examined; other tabs are passed
				' over.
				If tb.Controls.Count > 0 AndAlso TypeOf tb.Controls(0) Is IPagina Then
					Dim pw As IPagina = CType(tb.Controls(0), IPagina)
					If pw.VoceMenu.Modulo.NomeTabella = NomeTabella Then
						If TypeOf pw Is CAnagrafica Then
							Dim w As CAnagrafica = pw
							If Elimina Then
								For Each gc As GridColumn In w.Tabella.VistaGriglia.Columns
									If TypeOf gc.Tag Is CDati.CCampo AndAlso CType(gc.Tag, CDati.CCampo).NomeCampo = NomeCampo Then
										' The Return straight after Remove means the For Each over
										' Columns is never resumed on the changed collection; it
										' also ends the whole scan, so only the first matching
										' column in the first matching tab is removed.
										w.Tabella.VistaGriglia.Columns.Remove(gc)
										Return True
									ElseIf TypeOf gc.Tag Is CDati.CCampoControllo AndAlso CType(gc.Tag, CDati.CCampoControllo).NomeCampo = NomeCampo Then
										w.Tabella.VistaGriglia.Columns.Remove(gc)
										Return True
									End If
								Next
							Else
								Dim aggiunta As Boolean = False
								For Each gc As GridColumn In w.Tabella.VistaGriglia.Columns
									' An existing column returns True at once, so later tabs are
									' not visited.
									If TypeOf gc.Tag Is CDati.CCampo AndAlso CType(gc.Tag, CDati.CCampo).NomeCampo = NomeCampo Then
										'esiste già
										Return True
									ElseIf TypeOf gc.Tag Is CDati.CCampoControllo AndAlso CType(gc.Tag, CDati.CCampoControllo).NomeCampo = NomeCampo Then
										'esiste già
										Return True
									End If
								Next
								If Not aggiunta Then
									'aggiungo la colonna alla griglia
									Dim c As CDati.CCampo
									' The field description is built by DB.CreaCCampo for this
									' table and field, and its Editabile value goes through
									' NT.NPER into AggiungiColonnaGriglia.
									c = DB.CreaCCampo(NT.Sistema, NomeTabella, NomeCampo)
									Dim colonna As GridColumn = DB.AggiungiColonnaGriglia(NT.Sistema, w.Tabella.VistaGriglia, w.Tabella, c, NT.NPER(c.Editabile), errore, False)
									' Nothing means AggiungiColonnaGriglia failed; errore keeps
									' what that call set, and False is returned.
									If IsNothing(colonna) Then
										Return False
									End If
									colonna.OptionsColumn.FixedWidth = True
								End If
							End If
						End If
					End If
				End If
			Next
		Catch ex As Exception
			errore.CodiceErrore = "E106"
			errore.MessaggioErrore = ex.Message
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Reloads the data of open CAnagrafica pages by running the menu item's StringaSQL again
	''' through CaricaDati. A page matches when its table equals NomeTabella ignoring case; an empty
	''' NomeTabella matches every page. Each CDashBoard page gets AggiornaDati with the lower-cased
	''' name whether or not it matches. The first failed load returns False with CaricaDati's error;
	''' an exception gives E265.
	''' </summary>
	Public Function ForzaAggiornaAnagrafica(NomeTabella As String, ByRef errore As CPocketSell.CErrore) As Boolean
		errore.Reset()
		Try
			Dim caricaTab As Boolean = False
			'scandaglio tutti i tab aperti
			For Each tb As Global.DevExpress.XtraTab.XtraTabPage In ContenitoreTAB.TabPages
				If tb.Controls.Count > 0 AndAlso TypeOf tb.Controls(0) Is IPagina Then
					Dim pw As IPagina = CType(tb.Controls(0), IPagina)
					If TypeOf pw Is CAnagrafica Then
						' Reset for each page, so a match on one tab does not carry over to the
						' next.
						caricaTab = False
						If LCase(pw.VoceMenu.Modulo.NomeTabella) = LCase(NomeTabella) Then
							caricaTab = True
						End If
						If NomeTabella = "" Then
							caricaTab = True
						End If
						If caricaTab Then
							If Not pw.CaricaDati(pw.VoceMenu.StringaSQL, errore) Then
								Return False
							End If
						End If
					End If
					If TypeOf pw Is CDashBoard Then
						CType(pw, CDashBoard).AggiornaDati(LCase(NomeTabella))
					End If
				End If
			Next
		Catch ex As Exception
			errore.CodiceErrore = "E265"
			errore.MessaggioErrore = ex.Message
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Called with a saved detail: refreshes its title and menu caption, then brings matching grids
	''' in line with its field values without a full reload where it can. A detail without TabellaDB
	''' skips all grid work but still reaches MVersione.AggiornaSezioniSpecifiche. An exception
	''' gives E107 and False.
	''' </summary>
	Public Function AggiornaAnagrafiche(Dettaglio As IDettaglio, ByRef errore As CPocketSell.CErrore) As Boolean
		errore.Reset()
		Try
			'verifico che il dettaglio sia di un modulo che gira su di un database (nel caso I PDA non prevedano tabelle )
			If Not IsNothing(Dettaglio.TabellaDB) Then
				' The keys are copied into a list, and the loops below walk this copy of the field
				' names.
				Dim ElencoCampi As List(Of String) = New List(Of String)(Dettaglio.ElencoCampi.Keys)
				Dim NomeTabella As String = Dettaglio.TabellaDB.NomeTabella
				'aggiorno l'etichetta (se previsto dag il codice) e aggiorno la voce di menu (se presente) 
				Dettaglio.Etichetta = DB.CreaTitolo(NT.Sistema, Dettaglio)
				If Not IsNothing(Dettaglio.VoceMenu) Then
					Dettaglio.VoceMenu.Text = Dettaglio.Etichetta
				End If
				'scandaglio tutti i tab aperti
				For Each tb As Global.DevExpress.XtraTab.XtraTabPage In ContenitoreTAB.TabPages
					If tb.Controls.Count > 0 AndAlso TypeOf tb.Controls(0) Is IPagina Then
						Dim pw As IPagina = CType(tb.Controls(0), IPagina)
						' Every dashboard is told about each saved detail, with the table name as
						' given rather than lower-cased.
						If TypeOf pw Is CDashBoard Then
							CType(pw, CDashBoard).AggiornaDati(NomeTabella)
						Else
							If LCase(pw.VoceMenu.Modulo.NomeTabella) = LCase(Dettaglio.TabellaDB.NomeTabella) Then
								If TypeOf pw Is CAnagrafica Then
									Dim w As CAnagrafica = pw

									Dim gestito As Boolean = False
									' With a non-empty FSQLV parameter the grid is bound to a new
									' table from StringaSQL, and the row patching below is
									' skipped.
									If pw.VoceMenu.Modulo.Parametri.ContainsKey("FSQLV") Then
										If pw.VoceMenu.Modulo.Parametri.Item("FSQLV") <> "" Then
											'è previsto l'utilizzo della vista quindi forzo sempre il caricamento della sorgente dati, e poi basta (in quanto difficile verificare se record allinterno dei filtri)
											w.Tabella.Griglia.DataSource = NT.Sistema.Tabella(pw.VoceMenu.StringaSQL)
											PostAggiornamentoAnagrafica(w)
											gestito = True
										End If
									End If

									If Not gestito Then
										' The grid's DataSource must be a DataTable here; the
										' detail's rows are those whose gguid column equals
										' Dettaglio.GGUID.
										Dim dtb As DataTable = CType(w.Tabella.Griglia.DataSource, DataTable)
										Dim rowsArray As DataRow() = dtb.Select("gguid='" & Dettaglio.GGUID & "'")
										If rowsArray.Count > 0 Then 'modifica
											'esiste già, modifico
											w.Tabella.VistaGriglia.BeginDataUpdate()
											For Each row As DataRow In rowsArray
												For Each NomeCampo As String In ElencoCampi
													' Separator and button fields have no grid column
													' and are skipped; any other field whose value is
													' Nothing is cleared to DBNull.
													If Dettaglio.ElencoCampi.Item(NomeCampo).TipoCampo <> CDati.TipoCampo.Separatore And Dettaglio.ElencoCampi.Item(NomeCampo).TipoCampo <> CDati.TipoCampo.Pulsante Then
														If Not IsNothing(Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo) Then
															If Dettaglio.ElencoCampi.Item(NomeCampo).TipoCampo = CDati.TipoCampo.File Then
																' ValoreCampo of a file field is a JSON object;
																' file_<field> gets the full file name that
																' NT.SmontaPercorso returns for its "nomefile"
																' entry, or "" when the JSON deserializes to
																' Nothing.
																Dim dd As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo)
																If Not IsNothing(dd) Then
																	row("file_" & Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = NT.SmontaPercorso(dd("nomefile")).NomeFileCompleto
																Else
																	row("file_" & Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = ""
																End If
															ElseIf Dettaglio.ElencoCampi.Item(NomeCampo).TipoCampo = CDati.TipoCampo.Immagine Then
																Dim dd As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo)
																If Not IsNothing(dd) Then
																	' The thumbnail is rewritten only when the JSON's
																	' gguidfile is a key of ElencoTEMPFile and the field
																	' has a control. The control's current image is
																	' encoded in the format chosen by NT.TipoImmagine
																	' and stored as bytes in thumb_<field>. No image
																	' gives DBNull. In every other case the cell is left
																	' as it was.
																	If Dettaglio.ElencoTEMPFile.ContainsKey(dd("gguidfile")) Then
																		If Not IsNothing(Dettaglio.ElencoCampi.Item(NomeCampo).Controllo) Then
																			If Not IsNothing(CType(Dettaglio.ElencoCampi.Item(NomeCampo).Controllo, CImmagine).TextEdit1.Image) Then
																				Using ms As New IO.MemoryStream()
																					Dim ii As System.Drawing.Image = CType(Dettaglio.ElencoCampi.Item(NomeCampo).Controllo, CImmagine).TextEdit1.Image
																					ii.Save(ms, NT.TipoImmagine(ii))
																					row("thumb_" & Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = ms.ToArray
																				End Using
																			Else
																				row("thumb_" & Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = DBNull.Value
																			End If
																		End If
																	End If
																End If
															ElseIf Dettaglio.ElencoCampi.Item(NomeCampo).TipoCampo = CDati.TipoCampo.Firma Then
																' Same handling as the image field, but the picture
																' is read from a CFirma control.
																Dim dd As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo)
																If Not IsNothing(dd) Then
																	If Dettaglio.ElencoTEMPFile.ContainsKey(dd("gguidfile")) Then
																		If Not IsNothing(Dettaglio.ElencoCampi.Item(NomeCampo).Controllo) Then
																			If Not IsNothing(CType(Dettaglio.ElencoCampi.Item(NomeCampo).Controllo, CFirma).TextEdit1.Image) Then
																				Using ms As New IO.MemoryStream()
																					Dim ii As System.Drawing.Image = CType(Dettaglio.ElencoCampi.Item(NomeCampo).Controllo, CFirma).TextEdit1.Image
																					ii.Save(ms, NT.TipoImmagine(ii))
																					row("thumb_" & Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = ms.ToArray
																				End Using
																			Else
																				row("thumb_" & Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = DBNull.Value
																			End If
																		End If
																	End If
																End If
																'setto la firma
															ElseIf Dettaglio.ElencoCampi.Item(NomeCampo).TipoCampo = CDati.TipoCampo.Data Then
																' Date values are copied as they are, DBNull
																' included.
																row(Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo
															Else
																' In this branch a DBNull value leaves the existing
																' cell unchanged.
																If Not IsDBNull(Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo) Then
																	' A cell already holding a Double gets the text with
																	' dots turned into commas before CDbl. For example
																	' "12.5" becomes "12,5", which CDbl reads as 12.5
																	' under a culture whose decimal separator is the
																	' comma.
																	If TypeOf row(Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) Is Double Then
																		row(Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = CDbl(Replace(Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo, ".", ","))
																	Else
																		row(Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo
																	End If
																End If
															End If
														Else
															row(Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = DBNull.Value
														End If
													End If
												Next
											Next
											w.Tabella.VistaGriglia.EndDataUpdate()
										Else
											'non esiste, bisogna aggiungere il record
											w.Tabella.VistaGriglia.BeginDataUpdate()
											For Each row As DataRow In rowsArray
												w.Tabella.TabellaDati.Rows.Remove(row)
											Next
											w.Tabella.VistaGriglia.EndDataUpdate()
										End If
										' A new row is added only when no row had this gguid and
										' the detail's arc and eli values equal the page's
										' NumeroArchivio and Cestino, so a record saved outside
										' the set the page shows is not inserted.
										If rowsArray.Count = 0 AndAlso (Dettaglio.ElencoCampi.Item("arc").ValoreCampo = w.NumeroArchivio And Dettaglio.ElencoCampi.Item("eli").ValoreCampo = w.Cestino) Then
											'anagrafica non presente e nuovo record, quindi inserimento nella griglia
											w.Tabella.VistaGriglia.BeginDataUpdate()
											Dim row As DataRow = dtb.NewRow()
											' These fixed grid columns are given explicit starting
											' values before the detail's own fields are copied in.
											row("NN") = False
											row("CC") = 0
											row("utc") = ""
											row("tidc") = 0
											row("tap") = ""
											row("dsp") = ""
											row("dsc") = ""
											row("dsq1") = 0
											row("dsq2") = 0
											For Each NomeCampo As String In ElencoCampi
												' A file, picture or signature field's own column holds its file's JSON, beside file_ and thumb_.
												If {CDati.TipoCampo.File, CDati.TipoCampo.Immagine, CDati.TipoCampo.Firma}.Contains(Dettaglio.ElencoCampi.Item(NomeCampo).TipoCampo) Then row(Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo
												' File, image and signature fields are filled as in
												' the update branch above.
												If Dettaglio.ElencoCampi.Item(NomeCampo).TipoCampo = CDati.TipoCampo.File Then
													Dim dd As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo)
													If Not IsNothing(dd) Then
														row("file_" & Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = NT.SmontaPercorso(dd("nomefile")).NomeFileCompleto
													Else
														row("file_" & Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = ""
													End If
												ElseIf Dettaglio.ElencoCampi.Item(NomeCampo).TipoCampo = CDati.TipoCampo.Immagine Then
													Dim dd As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo)
													If Not IsNothing(dd) Then
														If Dettaglio.ElencoTEMPFile.ContainsKey(dd("gguidfile")) Then
															If Not IsNothing(Dettaglio.ElencoCampi.Item(NomeCampo).Controllo) Then
																If Not IsNothing(CType(Dettaglio.ElencoCampi.Item(NomeCampo).Controllo, CImmagine).TextEdit1.Image) Then
																	Using ms As New IO.MemoryStream()
																		Dim ii As System.Drawing.Image = CType(Dettaglio.ElencoCampi.Item(NomeCampo).Controllo, CImmagine).TextEdit1.Image
																		ii.Save(ms, NT.TipoImmagine(ii))
																		row("thumb_" & Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = ms.ToArray
																	End Using
																Else
																	row("thumb_" & Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = DBNull.Value
																End If
															End If
														End If
													End If
												ElseIf Dettaglio.ElencoCampi.Item(NomeCampo).TipoCampo = CDati.TipoCampo.Firma Then
													Dim dd As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo)
													If Not IsNothing(dd) Then
														If Dettaglio.ElencoTEMPFile.ContainsKey(dd("gguidfile")) Then
															If Not IsNothing(Dettaglio.ElencoCampi.Item(NomeCampo).Controllo) Then
																If Not IsNothing(CType(Dettaglio.ElencoCampi.Item(NomeCampo).Controllo, CFirma).TextEdit1.Image) Then
																	Using ms As New IO.MemoryStream()
																		Dim ii As System.Drawing.Image = CType(Dettaglio.ElencoCampi.Item(NomeCampo).Controllo, CFirma).TextEdit1.Image
																		ii.Save(ms, NT.TipoImmagine(ii))
																		row("thumb_" & Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = ms.ToArray
																	End Using
																Else
																	row("thumb_" & Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = DBNull.Value
																End If
															End If
														End If
													End If
												ElseIf Dettaglio.ElencoCampi.Item(NomeCampo).TipoCampo <> CDati.TipoCampo.Separatore And Dettaglio.ElencoCampi.Item(NomeCampo).TipoCampo <> CDati.TipoCampo.Pulsante Then
													' For NumeroVirgola, Valuta and Percentuale, text
													' has dots turned into commas, e.g. "3.75" into
													' "3,75", and the column converts it. If that
													' assignment throws, the raw value is stored
													' instead. A DBNull value leaves the cell unset.
													If (Dettaglio.ElencoCampi.Item(NomeCampo).TipoCampo = CDati.TipoCampo.NumeroVirgola Or Dettaglio.ElencoCampi.Item(NomeCampo).TipoCampo = CDati.TipoCampo.Valuta Or Dettaglio.ElencoCampi.Item(NomeCampo).TipoCampo = CDati.TipoCampo.Percentuale) Then
														If Not IsDBNull(Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo) Then
															If TypeOf Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo Is String Then
																Try
																	row(Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = Replace(Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo, ".", ",")
																Catch ex As Exception
																	row(Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo
																End Try
															Else
																row(Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo
															End If
														End If
													Else
														' For other types a DBNull value becomes DBNull for
														' Data fields and "" for the rest.
														If Not IsDBNull(Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo) Then
															row(Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = Dettaglio.ElencoCampi.Item(NomeCampo).ValoreCampo
														Else
															If Dettaglio.ElencoCampi.Item(NomeCampo).TipoCampo = CDati.TipoCampo.Data Then
																row(Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = DBNull.Value
															Else
																row(Dettaglio.ElencoCampi.Item(NomeCampo).NomeCampo) = ""
															End If
														End If
													End If
												End If
											Next
											' The row goes into the same DataTable the grid is
											' bound to, so it shows up after EndDataUpdate.
											dtb.Rows.Add(row)
											w.Tabella.VistaGriglia.EndDataUpdate()
										End If
										' Runs after a patch or an insert, and also when no row
										' matched and none was inserted.
										PostAggiornamentoAnagrafica(w)
									End If
								End If
							End If
						End If
					End If
				Next
			End If
			'aggiorno eventuali versioni specifiche
			MVersione.AggiornaSezioniSpecifiche(Dettaglio, errore)
		Catch ex As Exception
			errore.CodiceErrore = "E107"
			errore.MessaggioErrore = ex.Message
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Removes from BM.Items every item the helpers below registered in BottoniMenuPop, then
	''' empties the list. Items made with AggiungiAMenu set to False are not in the list, so they
	''' stay.
	''' </summary>
	Public Sub ResettaPopMenu()
		For Each b As BarItem In BottoniMenuPop
			BM.Items.Remove(b)
		Next
		BottoniMenuPop.Clear()
	End Sub

	''' <summary>
	''' Builds a static caption item with a light grey-blue background in menus (ARGB 255, 226, 229,
	''' 234) and bold 10 pt Arial that wraps. Unlike the two helpers below, it is not created
	''' through BM.Items. It is added to BottoniMenuPop only when AggiungiAMenu is True.
	''' </summary>
	Public Function AggiungiTestoPopMenu(Descrizione As String, Immagine As System.Drawing.Image, Optional AggiungiAMenu As Boolean = True) As BarStaticItem
		Dim vv As BarStaticItem = New BarStaticItem()
		vv.Caption = Descrizione
		vv.Glyph = Immagine
		vv.ItemInMenuAppearance.Normal.Options.UseBackColor = True
		vv.ItemInMenuAppearance.Normal.BackColor = Color.FromArgb(255, 226, 229, 234)
		vv.ItemInMenuAppearance.Normal.Options.UseBackColor = True
		vv.ItemAppearance.Normal.Options.UseFont = True
		vv.ItemAppearance.Normal.Font = New Font("Arial", 10, FontStyle.Bold)
		vv.ItemAppearance.Normal.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
		If AggiungiAMenu Then
			BottoniMenuPop.Add(vv)
		End If
		Return vv
	End Function

	''' <summary>
	''' BM.Items.CreateMenu builds a submenu holding the given Bottoni in their list order; its
	''' caption, glyph and FontEtichetta font are then set on it.
	''' </summary>
	Public Function AggiungiMenuPopMenu(Descrizione As String, Immagine As System.Drawing.Image, Bottoni As List(Of BarItem), Optional AggiungiAMenu As Boolean = True) As BarItem
		Dim bp As BarItem
		bp = BM.Items.CreateMenu(Descrizione, Bottoni.ToArray)
		bp.Caption = Descrizione
		bp.Glyph = Immagine
		bp.ItemAppearance.SetFont(MMain.FontEtichetta)
		If AggiungiAMenu Then
			BottoniMenuPop.Add(bp)
		End If
		Return bp
	End Function

	''' <summary>
	''' Creates a button whose Tag carries Verbo, for the click handler to read back. A missing
	''' image is replaced by the vuoto32 resource, so every button gets a glyph.
	''' </summary>
	Public Function AggiungiVocePopMenu(Descrizione As String, Verbo As Object(), Immagine As System.Drawing.Image, Optional AggiungiAMenu As Boolean = True) As BarItem
		Dim bp As BarItem
		bp = BM.Items.CreateButton(Descrizione)
		bp.Tag = Verbo
		If Not IsNothing(Immagine) Then
			bp.Glyph = Immagine
		Else
			bp.Glyph = My.Resources.Resources.vuoto32
		End If
		bp.ItemAppearance.SetFont(MMain.FontEtichetta)
		If AggiungiAMenu Then
			BottoniMenuPop.Add(bp)
		End If
		Return bp
	End Function

End Class
