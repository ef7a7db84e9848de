' Builds and shows the context pop-up menu of actions for one record detail, anchored under the
' button that was pressed. PulsanteAzioniDettaglio reads the detail's fields, its table settings
' and the system's lists of prints, scripts and external tools, then adds entries through FM's
' pop-up helpers. Each entry's click goes to PremoBottonePOPDettaglio and carries an object array
' whose first element is the detail and whose second is an action keyword such as STAMPA or
' DUPLICA, followed by any arguments. Leaf items are collected into lists that become submenus,
' and the menu is shown only after every section has been added.
Partial Class CPocketSell

    ''' <summary>
    ''' Decides between a reduced menu and a full menu by the gguid field. Script actions and
    ''' external tools are appended in both cases. If FM.BottoniMenuPop ends up empty, a single text
    ''' entry is shown instead.
    ''' </summary>
    Public Sub PulsanteAzioniDettaglio(Dettaglio As IDettaglio, Bottone As Control)

        ' ResettaPopMenu runs before any entry is built. The same call is repeated before the
        ' fallback text entry at the end.
        MMain.FM.ResettaPopMenu()
        Dim bi As DevExpress.XtraBars.BarItem

        ' *************************************
        Dim debugSezioni As New List(Of String)
        debugSezioni.Add(Now.ToString + " - Inizio Azioni")

        ' **********************************************
        ' ***   AGGIORNAMENTO FORMULE
        If Dettaglio.EspressioniDiverse Then
            ' The formula-update entry is added before any other entry, whether or not the record
            ' has a gguid. It uses True as the last argument, like the other stand-alone and group
            ' entries, while items gathered into lists pass False.
            bi = FM.AggiungiVocePopMenu(TR("UPDATEEXPRESSION"), New Object() {Dettaglio, "AGGIORNAESPRESSIONI"}, My.Resources.Resources.abacus32, True)
            AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
        End If

        ' An empty gguid field leads to the reduced branch, which offers only print entries; any
        ' other value leads to the full set of delete, archive, print, mail, duplicate and
        ' reminder sections.
        If Dettaglio.ElencoCampi("gguid").ValoreCampo = "" Then

            ''  ***************************************
            ''  ***   STAMPE SU NUOVO
            ''
            debugSezioni.Add(Now.ToString + " - stampe su nuovo")

            ' Same lookup and the same item-building loop as the full branch further down, but
            ' here the print group is added only when ElencoStampe has entries, because no LUA
            ' print scripts are considered.
            Dim elenco = DB.ElencoStampe(NT.Sistema, Dettaglio.NomeTabella)

            If elenco.Count > 0 Then
                ' *** dettagli
                Dim menuPopStampeDettaglio As New List(Of DevExpress.XtraBars.BarItem)
                Dim lista = New List(Of String)(elenco.Keys)
                For Each chiave In lista
                    ' Each print value is indexed by position: (0) is the label and (1) selects
                    ' the icon, with 0 giving the word_wrap icon and any other value the labels
                    ' icon. The dictionary key itself is passed as the STAMPA argument.
                    If elenco(chiave)(1) = 0 Then
                        bi = FM.AggiungiVocePopMenu(elenco(chiave)(0), New Object() {Dettaglio, "STAMPA", chiave}, My.Resources.Resources.word_wrap232, False)
                    Else
                        bi = FM.AggiungiVocePopMenu(elenco(chiave)(0), New Object() {Dettaglio, "STAMPA", chiave}, My.Resources.Resources.labels32, False)
                    End If
                    AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                    menuPopStampeDettaglio.Add(bi)
                Next


                ' The items collected in the loop become one PRINTER submenu added with True.
                FM.AggiungiMenuPopMenu(TR("PRINTER"), My.Resources.Resources.printer32, menuPopStampeDettaglio, True)

            End If

        Else

            ''  ********************************************
            ''  ***   ELIMINA RECORD
            ''  ********************************************
            '' LO METTIAMO PRIMA COSI' SE VIENE ELIMINATA LA SCHEDA LE ALTRE COSE NON PARTONO

            If NT.NPER(Dettaglio.TabellaDB.Editabile) Then

                ''  ********************************************
                ''  ***   ELIMINA E RIPRISTINA RECORD
                ''
                debugSezioni.Add(Now.ToString + " - eliminazione ripristino")

                ' An eli value of 0 gives the delete menu; any other value gives the separate
                ' definitive-delete and restore groups below.
                If Dettaglio.ElencoCampi("eli").ValoreCampo = 0 Then


                    Dim menuPopEliminaRecord As New List(Of DevExpress.XtraBars.BarItem)
                    Dim menuPopEliminaRecordMetti As New List(Of DevExpress.XtraBars.BarItem)
                    Dim menuPopEliminaRecordEleimina As New List(Of DevExpress.XtraBars.BarItem)


                    ' Putting the record in the basket also needs one of VersionePro, SuperU or
                    ' Sistema.Cloud. Its confirm entry is wrapped in its own submenu, which is
                    ' then nested under DELETE, so the user goes two levels down before anything
                    ' runs.
                    If NT.NPER(Dettaglio.TabellaDB.Editabile) AndAlso (NT.VersionePro Or NT.SuperU Or NT.Sistema.Cloud) Then
                        bi = FM.AggiungiVocePopMenu(TR("ICONFIRM"), New Object() {Dettaglio, "METTIINCESTINO"}, My.Resources.Resources.checkmark32, False)
                        AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                        menuPopEliminaRecordMetti.Add(bi)

                        Dim bi27 As DevExpress.XtraBars.BarItem
                        bi27 = FM.AggiungiMenuPopMenu(TR("PUTINBASKET"), My.Resources.Resources.trash_can32, menuPopEliminaRecordMetti, False)
                        menuPopEliminaRecord.Add(bi27)

                    End If

                    ' The definitive-delete path checks TabellaDB.Eliminabile rather than
                    ' Editable, so a table can offer only one of the two options.
                    If NT.NPER(Dettaglio.TabellaDB.Eliminabile) Then
                        bi = FM.AggiungiVocePopMenu(TR("ICONFIRM"), New Object() {Dettaglio, "ELIMINADEFINITIVAMENTE"}, My.Resources.Resources.checkmark32, False)
                        AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                        menuPopEliminaRecordEleimina.Add(bi)

                        Dim bi27 As DevExpress.XtraBars.BarItem
                        bi27 = FM.AggiungiMenuPopMenu(TR("DELETEDEF"), My.Resources.Resources.cancel32, menuPopEliminaRecordEleimina, False)
                        menuPopEliminaRecord.Add(bi27)

                    End If

                    ' When neither condition held, the DELETE group is not added at all, which
                    ' avoids an empty submenu.
                    If menuPopEliminaRecord.Count > 0 Then
                        FM.AggiungiMenuPopMenu(TR("DELETE"), My.Resources.Resources.trash_can32, menuPopEliminaRecord, True)
                    End If


                Else
                    ' *************** RIPRISTINA E ELIMINA DEF PER RECORD IN ERRORE


                    If NT.NPER(Dettaglio.TabellaDB.Eliminabile) Then

                        Dim menuPopEliminadef As New List(Of DevExpress.XtraBars.BarItem)

                        ' For a record whose eli is not 0, definitive delete and restore appear as
                        ' two separate top-level groups, each holding a single confirm item.
                        bi = FM.AggiungiVocePopMenu(TR("ICONFIRM"), New Object() {Dettaglio, "ELIMINADEFINITIVAMENTE"}, My.Resources.Resources.checkmark32, False)
                        AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                        menuPopEliminadef.Add(bi)
                        FM.AggiungiMenuPopMenu(TR("DELETEDEF"), My.Resources.Resources.cancel32, menuPopEliminadef, True)

                    End If

                    If NT.NPER(Dettaglio.TabellaDB.Editabile) Then
                        Dim menuPopRipristina As New List(Of DevExpress.XtraBars.BarItem)

                        ' RIPRISTINA takes no argument beyond the detail; the restore group is
                        ' added only when TabellaDB.Editabile passes NT.NPER.
                        bi = FM.AggiungiVocePopMenu(TR("ICONFIRM"), New Object() {Dettaglio, "RIPRISTINA"}, My.Resources.Resources.checkmark32, False)
                        AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                        menuPopRipristina.Add(bi)
                        FM.AggiungiMenuPopMenu(TR("RESET"), My.Resources.Resources.reply32, menuPopRipristina, True)

                    End If


                End If


                '' ********************************************
                '' ***   ARCHIVE RECORD
                ''
                If NT.VersioneStandard Or NT.SuperU Or NT.Sistema.Cloud Then
                    debugSezioni.Add(Now.ToString + " - archivi")

                    ' Archive entries need eli = 0 as well as the edit check, so records in the
                    ' other state get no archive group even on editions that allow archives.
                    If Dettaglio.ElencoCampi("eli").ValoreCampo = 0 AndAlso NT.NPER(Dettaglio.TabellaDB.Editabile) Then

                        Dim elencoArchivi = DB.ElencoArchivi(NT.Sistema, Dettaglio.NomeTabella)


                        Dim menupop As New List(Of DevExpress.XtraBars.BarItem)
                        bi = FM.AggiungiVocePopMenu(TR("NEWARC"), New Object() {Dettaglio, "NUOVOARCHIVIO"}, My.Resources.Resources.add32, False)
                        AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                        menupop.Add(bi)

                        ' The remove-from-archive entry appears only when the arc field is not 0,
                        ' and passes the string "0" as its archive argument.
                        If Dettaglio.ElencoCampi("arc").ValoreCampo <> 0 Then
                            bi = FM.AggiungiVocePopMenu(TR("REMOVETOARC"), New Object() {Dettaglio, "ARCHIVIO", "0"}, My.Resources.Resources.outbox32, False)
                            AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                            menupop.Add(bi)
                        End If

                        ' The keys are copied to a list first, and the loop then reads the values
                        ' back from elencoArchivi by key.
                        Dim lista = New List(Of String)(elencoArchivi.Keys)
                        For Each chiave In lista
                            ' Only the part of the key before the first "|" is shown. For example,
                            ' the key "Old|3" gives the label "Old", while the dictionary value,
                            ' turned into a string, is what the entry passes.
                            Dim parti = Split(chiave, "|")
                            bi = FM.AggiungiVocePopMenu(parti(0), New Object() {Dettaglio, "ARCHIVIO", elencoArchivi(chiave).ToString}, My.Resources.Resources.folder232, False)
                            AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                            menupop.Add(bi)
                        Next

                        FM.AggiungiMenuPopMenu(TR("ARCHIVE1"), My.Resources.Resources.folder24, menupop, True)

                    End If

                Else
                    Dim menupopArchivio As New List(Of DevExpress.XtraBars.BarItem)
                    bi = FM.AggiungiVocePopMenu(TR("UPGRADETOSTANDARD"), New Object() {Dettaglio, "PASSSAABASIC"}, My.Resources.Resources.populate_database32, False)
                    ' On editions without archives, the group holds a single upgrade entry drawn
                    ' in bold Calibri 10. It carries the PASSSAABASIC keyword instead of archive
                    ' actions.
                    bi.ItemAppearance.Normal.Font = New Font("Calibri", 10, FontStyle.Bold)
                    AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                    menupopArchivio.Add(bi)
                    FM.AggiungiMenuPopMenu(TR("ARCHIVE"), My.Resources.Resources.folder24, menupopArchivio, True)

                End If

            End If


            ''  ***************************************
            ''  ***   STAMPE
            debugSezioni.Add(Now.ToString + " - stampe")

            Dim elencoStampe = DB.ElencoStampe(NT.Sistema, Dettaglio.NomeTabella)

            '' Questo Menu Pop lo devo fare solo quando ci sono stampe, altrimenti resta una voce a vuoto
            Dim menuPopStampe As New List(Of DevExpress.XtraBars.BarItem)
            ' The flag is set either by stored prints or by a matching LUA print script, so a
            ' table with only LUA print scripts still gets the PRINTER group.
            Dim menuPopStampeValido As Boolean = False

            If elencoStampe.Count > 0 Then
                menuPopStampeValido = True
                ' *** dettagli
                Dim menuPopStampeDettaglio As New List(Of DevExpress.XtraBars.BarItem)
                Dim lista = New List(Of String)(elencoStampe.Keys)
                For Each chiave In lista
                    ' Stored print items go into the list first and LUA print scripts are appended
                    ' after them, so the LUA entries always come last in the group.
                    If elencoStampe(chiave)(1) = 0 Then
                        bi = FM.AggiungiVocePopMenu(elencoStampe(chiave)(0), New Object() {Dettaglio, "STAMPA", chiave}, My.Resources.Resources.word_wrap232, False)
                    Else
                        bi = FM.AggiungiVocePopMenu(elencoStampe(chiave)(0), New Object() {Dettaglio, "STAMPA", chiave}, My.Resources.Resources.labels32, False)
                    End If
                    AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                    menuPopStampeDettaglio.Add(bi)
                Next

                menuPopStampe.AddRange(menuPopStampeDettaglio)

            End If

            '' LUA
            For Each scriptlua In NT.Sistema.ElencoScriptLUA
                ' Selects LUA scripts for this table whose type is AzioneStampaScheda. The And
                ' operator evaluates both comparisons, since it does not short-circuit.
                If scriptlua.NomeTabella = Dettaglio.NomeTabella And scriptlua.TipoScript = CEditorScript.TipoScript.AzioneStampaScheda Then
                    menuPopStampeValido = True
                    ' The script's dataview global has its Dettaglio set to this detail while the
                    ' menu is being built, before any click. A script shared by several details
                    ' holds whichever detail last opened the menu.
                    CType(scriptlua.Script.Globals("dataview"), CLUA.DataView).Dettaglio = Dettaglio
                    bi = FM.AggiungiVocePopMenu(scriptlua.NomeScript, New Object() {Dettaglio, "SCRIPTLUA", scriptlua}, My.Resources.Resources.script32, False)
                    AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                    menuPopStampe.Add(bi)

                End If
            Next

            ' Skipping the group when the flag is false keeps an empty PRINTER submenu out of the
            ' menu.
            If menuPopStampeValido Then
                FM.AggiungiMenuPopMenu(TR("PRINTER"), My.Resources.Resources.printer32, menuPopStampe, True)
            End If


            ''  ***************************************
            ''  **     PER FAR PARTIRE UNA MAIL
            ''
            debugSezioni.Add(Now.ToString + " - email")


            '' NON CI SONO TEMPLATE
            If Dettaglio.ElencoTemplateMail.Count = 0 Then
                ' ElencoMail holds field names, and the address is read from each named field.
                ' With no templates, each non-empty address becomes a direct INVIAMAIL entry.
                If Dettaglio.ElencoMail.Count > 0 Then
                    Dim menuPopEMail As New List(Of DevExpress.XtraBars.BarItem)

                    For Each Mail In Dettaglio.ElencoMail

                        ' Empty address fields are skipped, so SENDMAIL is added only when at
                        ' least one field holds a value.
                        If (Dettaglio.ElencoCampi(Mail).ValoreCampo <> "") Then
                            bi = FM.AggiungiVocePopMenu(NT.TR("SENDTO") + " " & Dettaglio.ElencoCampi(Mail).ValoreCampo, New Object() {Dettaglio, "INVIAMAIL", Dettaglio.ElencoCampi(Mail).ValoreCampo}, My.Resources.Resources.address32, False)
                            AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                            menuPopEMail.Add(bi)
                        End If
                    Next
                    If menuPopEMail.Count > 0 Then
                        FM.AggiungiMenuPopMenu(NT.TR("SENDMAIL"), My.Resources.Resources.address_book32, menuPopEMail, True)
                    End If
                End If
            Else
                If Dettaglio.ElencoMail.Count > 0 Then
                    Dim menuPopEMail As New List(Of DevExpress.XtraBars.BarItem)

                    For Each Mail In Dettaglio.ElencoMail
                        If (Dettaglio.ElencoCampi(Mail).ValoreCampo <> "") Then
                            Dim menuPopEMailTemplate As New List(Of DevExpress.XtraBars.BarItem)
                            ' With templates, each address gets its own submenu. The first entry
                            ' passes Nothing as the template, so a mail can still be sent without
                            ' one.
                            bi = FM.AggiungiVocePopMenu(NT.TR("EMPTY2"), New Object() {Dettaglio, "INVIAMAILTEMPLATE", Dettaglio.ElencoCampi(Mail).ValoreCampo, Nothing}, My.Resources.Resources.inbox32b, False)
                            AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                            menuPopEMailTemplate.Add(bi)
                            ' Each template is indexed by position: (0) is its label, and the
                            ' whole template array is passed. With two addresses and three
                            ' templates, this gives two submenus of four entries each.
                            For Each Template In Dettaglio.ElencoTemplateMail
                                bi = FM.AggiungiVocePopMenu(Template(0), New Object() {Dettaglio, "INVIAMAILTEMPLATE", Dettaglio.ElencoCampi(Mail).ValoreCampo, Template}, My.Resources.Resources.inbox32b, False)
                                AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                                menuPopEMailTemplate.Add(bi)
                            Next
                            ' The per-address submenu is added with False and collected, then
                            ' nested under SENDMAIL.
                            Dim menuPop = FM.AggiungiMenuPopMenu(NT.TR("SENDTO") + " " & Dettaglio.ElencoCampi(Mail).ValoreCampo, My.Resources.Resources.address32, menuPopEMailTemplate, False)
                            menuPopEMail.Add(menuPop)

                        End If
                    Next
                    If menuPopEMail.Count > 0 Then
                        FM.AggiungiMenuPopMenu(NT.TR("SENDMAIL"), My.Resources.Resources.address_book32, menuPopEMail, True)
                    End If
                End If
            End If


            '' *************************************************
            '' ***   DUPLICAZIONE
            If NT.NPER(Dettaglio.TabellaDB.Editabile) Then
                debugSezioni.Add(Now.ToString + " - duplicazione")

                If VersionePro Or NT.SuperU Or NT.Sistema.Cloud Then

                    ' When TabelleDuplicazioni has entries, each one names a target: (0) is the
                    ' label and (1) is the table name. Without entries, the else branch offers
                    ' duplication into the record's own table.
                    If Dettaglio.TabelleDuplicazioni.Count > 0 Then

                        Dim menuPopDuplicadettaglio As New List(Of DevExpress.XtraBars.BarItem)

                        ' Targets whose table name is missing from Sistema.ListaTabelle are
                        ' skipped without adding any entry.
                        For Each Tabella As Object() In Dettaglio.TabelleDuplicazioni
                            If NT.Sistema.ListaTabelle.Contains(Tabella(1)) Then
                                '' PROVO A VERIFICARE SE NON SONO IN SCHEMA AL CONTRARIO
                                Dim elencodup = NT.Sistema.ElencoSchemi(Tabella(1))
                                Dim elencodup2 As New List(Of Object())
                                For Each dup In elencodup
                                    ' Only schemes whose third element passes NT.NPER are kept.
                                    ' For the kept schemes, (0) is the value passed to DUPLICA and
                                    ' (1) is the label shown.
                                    If NT.NPER(dup(2)) Then
                                        elencodup2.Add(dup)
                                    End If
                                Next
                                ' With no usable scheme, the target is a direct entry with "" as
                                ' the scheme argument. Otherwise it becomes a submenu with one
                                ' entry per scheme under the target's label.
                                If elencodup2.Count = 0 Then
                                    bi = FM.AggiungiVocePopMenu(Tabella(0), New Object() {Dettaglio, "DUPLICA", Tabella, ""}, My.Resources.Resources.cms32, False)
                                    AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                                    menuPopDuplicadettaglio.Add(bi)
                                Else
                                    ' The nested submenu uses the table icon, while its leaf
                                    ' entries keep the cms icon used by direct duplicate entries.
                                    Dim menuPopDuplicadettaglioElencoDup As New List(Of DevExpress.XtraBars.BarItem)
                                    For Each duplicazione In elencodup2
                                        bi = FM.AggiungiVocePopMenu(duplicazione(1), New Object() {Dettaglio, "DUPLICA", Tabella, duplicazione(0)}, My.Resources.Resources.cms32, False)
                                        AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                                        menuPopDuplicadettaglioElencoDup.Add(bi)
                                    Next
                                    Dim nuovo = FM.AggiungiMenuPopMenu(Tabella(0), My.Resources.Resources.table32, menuPopDuplicadettaglioElencoDup, False)
                                    menuPopDuplicadettaglio.Add(nuovo)
                                End If
                            End If
                        Next

                        If menuPopDuplicadettaglio.Count > 0 Then
                            FM.AggiungiMenuPopMenu(TR("DUPLICATEIN"), My.Resources.Resources.pathfinder_substract32, menuPopDuplicadettaglio, True)
                        End If

                    Else

                        debugSezioni.Add(Now.ToString + " - duplicazione")
                        Dim menuPopDuplicadettaglio As New List(Of DevExpress.XtraBars.BarItem)

                        ' Self-duplication is offered only if the detail's own table is in
                        ' ListaTabelle; otherwise no DUPLICATEIN group is added.
                        If NT.Sistema.ListaTabelle.Contains(Dettaglio.NomeTabella) Then
                            '' PROVO A VERIFICARE SE NON SONO IN SCHEMA AL CONTRARIO
                            Dim elencodup = NT.Sistema.ElencoSchemi(Dettaglio.NomeTabella)
                            Dim elencodup2 As New List(Of Object())
                            For Each dup In elencodup
                                If NT.NPER(dup(2)) Then
                                    elencodup2.Add(dup)
                                End If
                            Next
                            If elencodup2.Count = 0 Then
                                ' Builds the same two-element {label, table} array that
                                ' TabelleDuplicazioni entries use, with EtichettaNuovo as the
                                ' label, so both kinds of DUPLICA entry carry the same argument
                                ' shape.
                                bi = FM.AggiungiVocePopMenu(Dettaglio.TabellaDB.EtichettaNuovo, New Object() {Dettaglio, "DUPLICA", New Object() {Dettaglio.TabellaDB.EtichettaNuovo, Dettaglio.NomeTabella}, ""}, My.Resources.Resources.cms32, False)
                                AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                                menuPopDuplicadettaglio.Add(bi)
                            Else
                                Dim menuPopDuplicadettaglioElencoDup As New List(Of DevExpress.XtraBars.BarItem)
                                For Each duplicazione In elencodup2
                                    bi = FM.AggiungiVocePopMenu(duplicazione(1), New Object() {Dettaglio, "DUPLICA", New Object() {Dettaglio.TabellaDB.EtichettaNuovo, Dettaglio.NomeTabella}, duplicazione(0)}, My.Resources.Resources.cms32, False)
                                    AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                                    menuPopDuplicadettaglioElencoDup.Add(bi)
                                Next
                                Dim nuovo = FM.AggiungiMenuPopMenu(Dettaglio.TabellaDB.EtichettaNuovo, My.Resources.Resources.table32, menuPopDuplicadettaglioElencoDup, False)
                                menuPopDuplicadettaglio.Add(nuovo)
                            End If

                            If menuPopDuplicadettaglio.Count > 0 Then
                                FM.AggiungiMenuPopMenu(TR("DUPLICATEIN"), My.Resources.Resources.pathfinder_substract32, menuPopDuplicadettaglio, True)
                            End If

                        End If

                    End If
                End If

                ' *********************************************
                '' ***   GESTIONE PROMEMORIA
                If NT.VersionePro Or NT.SuperU Or NT.Sistema.Cloud Then


                    debugSezioni.Add(Now.ToString + " - promemoria")
                    If (Dettaglio.ElencoCampi("gguid").ValoreCampo <> "") And Not (Dettaglio.BloccaPromemoria) Then
                        ' The reminder entry needs a "reminder" parameter whose "A" value converts
                        ' to 1. AndAlso skips the lookup when the key is absent, but a value CInt
                        ' cannot convert raises an exception.
                        If Dettaglio.TabellaDB.Parametri.ContainsKey("reminder") AndAlso CInt(Dettaglio.TabellaDB.Parametri("reminder")("A")) = 1 Then
                            bi = FM.AggiungiVocePopMenu(TR("REMINDER"), New Object() {Dettaglio, "PROMEMORIA"}, My.Resources.Resources.bell32, True)
                            AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                        End If
                    End If

                Else

                    Dim menupopPromemoria As New List(Of DevExpress.XtraBars.BarItem)
                    bi = FM.AggiungiVocePopMenu(TR("UPGRADETOPRO"), New Object() {Dettaglio, "PASSSAABASIC"}, My.Resources.Resources.populate_database32, False)
                    bi.ItemAppearance.Normal.Font = New Font("Calibri", 10, FontStyle.Bold)
                    AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                    menupopPromemoria.Add(bi)
                    FM.AggiungiMenuPopMenu(TR("REMINDER"), My.Resources.Resources.bell32, menupopPromemoria, True)

                End If

            End If

        End If

        ' *********************************************
        '' ***   SCRIPT AZIONI
        debugSezioni.Add(Now.ToString + " - script azioni")

        ' Rows from ElencoScript are indexed by position: (0) is the table name, (1) the script
        ' type and (2) the label. The whole row is passed with SCRIPT.
        Dim listaScriptFiltratiScheda As New List(Of Object())
        For Each script In NT.Sistema.ElencoScript
            If script(0) = Dettaglio.NomeTabella And script(1) = CEditorScript.TipoScript.AzioneScheda Then
                listaScriptFiltratiScheda.Add(script)
            End If
        Next

        Dim listaScriptFiltratiSchedaLUA As New List(Of CLUA.CScriptLUA)
        For Each script In NT.Sistema.ElencoScriptLUA
            If script.NomeTabella = Dettaglio.NomeTabella And script.TipoScript = CEditorScript.TipoScript.AzioneScheda Then
                ' As with the print scripts, each matching LUA action script gets this detail in
                ' its dataview global at build time.
                CType(script.Script.Globals("dataview"), CLUA.DataView).Dettaglio = Dettaglio
                listaScriptFiltratiSchedaLUA.Add(script)
            End If
        Next

        ' Both script kinds share one FUNCTIONS group, with the ElencoScript entries placed before
        ' the LUA ones. The group is skipped when both lists are empty.
        If listaScriptFiltratiScheda.Count > 0 Or listaScriptFiltratiSchedaLUA.Count > 0 Then
            Dim menuPopScript As New List(Of DevExpress.XtraBars.BarItem)
            For Each script In listaScriptFiltratiScheda
                bi = FM.AggiungiVocePopMenu(script(2), New Object() {Dettaglio, "SCRIPT", script}, My.Resources.Resources.script32, False)
                AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                menuPopScript.Add(bi)
            Next
            For Each script In listaScriptFiltratiSchedaLUA
                bi = FM.AggiungiVocePopMenu(script.NomeScript, New Object() {Dettaglio, "SCRIPTLUA", script}, My.Resources.Resources.script32, False)
                AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                menuPopScript.Add(bi)
            Next
            FM.AggiungiMenuPopMenu(TR("FUNCTIONS"), My.Resources.Resources.wizard32, menuPopScript, True)
        End If


        debugSezioni.Add(Now.ToString + " - tool dll esterne")
        ' Assigning a new list is required here. Reusing the old contents would mix the earlier
        ' script rows, which hold a label at index 2, into the tool entries, which read the name
        ' at index 0.
        listaScriptFiltratiScheda = New List(Of Object())
        Dim listaToolEsterni = New List(Of String)(NT.Sistema.ListaToolEsterni.Keys)
        For Each scriptEsterno In listaToolEsterni
            ' Only tools of type FormDetail bound to this table are kept. Each one is wrapped as
            ' {ToolName, tool}, so the label and the tool object travel together in the TOOL
            ' entry.
            If NT.Sistema.ListaToolEsterni(scriptEsterno).Type = IToolE.ToolType.FormDetail And NT.Sistema.ListaToolEsterni(scriptEsterno).TableName = Dettaglio.NomeTabella Then
                listaScriptFiltratiScheda.Add(New Object() {NT.Sistema.ListaToolEsterni(scriptEsterno).ToolName, NT.Sistema.ListaToolEsterni(scriptEsterno)})
            End If
        Next

        If listaScriptFiltratiScheda.Count > 0 Then
            Dim menuPopScript As New List(Of DevExpress.XtraBars.BarItem)
            For Each script In listaScriptFiltratiScheda
                bi = FM.AggiungiVocePopMenu(script(0), New Object() {Dettaglio, "TOOL", script}, My.Resources.Resources.technical_wrench24, False)
                AddHandler bi.ItemClick, AddressOf PremoBottonePOPDettaglio
                menuPopScript.Add(bi)
            Next
            FM.AggiungiMenuPopMenu(TR("TOOLS"), My.Resources.Resources.technical_wrench24, menuPopScript, True)
        End If

        debugSezioni.Add(Now.ToString + " - finito")


        If FM.BottoniMenuPop.Count > 0 Then
            FM.PM.AddItems(FM.BottoniMenuPop.ToArray())
            ' The anchor is the button's left edge, 5 pixels below its bottom, converted to screen
            ' coordinates. For example, a 30-pixel-high button gives (0, 35) in button coordinates
            ' before the conversion.
            Dim p = Bottone.PointToScreen(New System.Drawing.Point(0, Bottone.Height + 5))
            FM.PM.ShowPopup(p)
        Else
            ' When FM.BottoniMenuPop is empty, the menu is reset and shows only the SAVEFIRSTCARD
            ' text entry, at the same anchor point below the button.
            FM.ResettaPopMenu()
            FM.AggiungiTestoPopMenu(TR("SAVEFIRSTCARD"), My.Resources.Resources.chat_exclamation32, True)
            FM.PM.AddItems(FM.BottoniMenuPop.ToArray())
            Dim p = Bottone.PointToScreen(New System.Drawing.Point(0, Bottone.Height + 5))
            FM.PM.ShowPopup(p)
        End If
    End Sub

End Class
