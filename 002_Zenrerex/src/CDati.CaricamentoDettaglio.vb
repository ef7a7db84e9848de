' Loads one saved record into an open detail form, or prepares a blank form when the record has no
' identifier. It reads the main row by GGUID and copies each column into its field entry and
' on-screen control, including companion columns for files, images, positions and document states.
' It then rebinds the extra grids and splitters to their child rows and restores the stored
' expressions. Last, it hands the form to each plug-in panel. A shared step marker tracks how far
' loading got, so any exception is reported as an error code that names the failing stage.
Imports AxTXTextControl9
Imports DevExpress.XtraGauges.Base
Imports DevExpress.Export
Imports DevExpress.XtraPrintingLinks
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraEditors.ViewInfo
Imports System.Security.Cryptography
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraGrid.Views.Card
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraMap
Imports Microsoft.Office.Interop
Imports System.Runtime.CompilerServices
Imports System.Security.Permissions
Imports Microsoft.VisualBasic.ApplicationServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization
Imports DevExpress.XtraGrid
Imports DevExpress.XtraCharts
Imports System.Drawing.Imaging
Imports System.Globalization.CultureInfo
Imports System.IO
Imports DevExpress.XtraGauges.Win.Gauges.Digital
Imports DevExpress.XtraGauges.Core.Model
Imports DevExpress.XtraGauges.Win
Imports DevExpress.XtraGauges.Core.Base
Imports DevExpress.XtraEditors.Repository
Imports Zenrerex.CDati.CCampoControllo
Imports TXTextControl.Windows.Forms
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraLayout

Partial Friend Class CDati

    ''' <summary>
    ''' Returns False only when an exception is caught, with errore holding "E033-" plus the last
    ''' step reached. A missing main row or a failing panel still returns True, though a panel
    ''' failure also fills errore.
    ''' </summary>
    Public Function CaricaDettaglio(Sistema As CSistema, Dettaglio As IDettaglio, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        ' The step marker is advanced through the method so the catch block can report it. For
        ' example, an exception while loading the extra tables yields "E033-6".
        Dim stepp As String = "0"
        If IsNothing(Dettaglio.TabellaDB) Then
        End If

        ' An empty GGUID means a new record. The label comes from the table's EtichettaNuovo, or
        ' from the translated "NEWCARD" when that is empty. No query runs, and the method returns
        ' True at once.
        If Dettaglio.GGUID = "" Then
            If Dettaglio.TabellaDB.EtichettaNuovo <> "" Then
                Dettaglio.Etichetta = Dettaglio.TabellaDB.EtichettaNuovo
            Else
                Dettaglio.Etichetta = MMain.NT.TR("NEWCARD")
            End If
            If Not IsNothing(Dettaglio.VoceMenu) Then Dettaglio.VoceMenu.Text = Dettaglio.Etichetta
            If Not IsNothing(Dettaglio.ControlloUTA) Then Dettaglio.ControlloUTA.ImpostaValoreIniziale()
            Return True
        End If


        stepp = "1"
        Try
            ' BLOCCAMODATT stays True while values are pushed into fields and controls. It is
            ' cleared only just before the panels are loaded.
            Dettaglio.BLOCCAMODATT = True
            ' Any single quote in GGUID is doubled so it stays inside the SQL string literal. Only
            ' the first returned row is used.
            Dim dtx As DataTable = Sistema.Tabella("Select * FROM " & Dettaglio.TabellaDB.NomeTabella & " WHERE GGUID='" & Replace(Dettaglio.GGUID, "'", "''") & "'")
            If dtx.Rows.Count > 0 Then
                ' The keys are copied into a list before the loop, so the dictionary is never
                ' enumerated directly while entries are assigned.
                Dim Chiavi As List(Of String) = New List(Of String)(Dettaglio.ElencoCampi.Keys)
                For Each nomecampo As String In Chiavi
                    Dim campo As CDati.CCampoControllo = Dettaglio.ElencoCampi(nomecampo)
                    ' Separators and buttons hold no stored value, so they are skipped.
                    If campo.TipoCampo = CDati.TipoCampo.Separatore Or campo.TipoCampo = CDati.TipoCampo.Pulsante Then
                        Continue For
                    End If

                    ' Image and signature columns hold JSON whose "gguidfile" key identifies the
                    ' stored file.
                    If campo.TipoCampo = CDati.TipoCampo.Immagine Or campo.TipoCampo = CDati.TipoCampo.Firma Then
                        campo.ValoreCampo = ControllaNull(campo.TipoCampo, dtx.Rows(0).Item(campo.NomeCampo))
                        campo.ValoreCampoOLD = campo.ValoreCampo

                        If Not IsNothing(campo.Controllo) Then
                            campo.Controllo(True) = campo.ValoreCampo
                            If campo.ValoreCampo <> "" Then
                                Dim v As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(campo.ValoreCampo)
                                ' When RecuperaFile gives Nothing, the fallback is the thumbnail
                                ' stored in the "thumb_" column of the same row.
                                Dim ritorno As Byte() = RecuperaFile(Sistema, Dettaglio.TabellaDB.NomeTabella, v("gguidfile").ToString())
                                If IsNothing(ritorno) Then
                                    'VEDO SE HO IL THUMB NEL RECORDSET
                                    If Not IsDBNull(dtx.Rows(0).Item("thumb_" & campo.NomeCampo)) Then
                                        Dim buffer As Byte() = dtx.Rows(0).Item("thumb_" & campo.NomeCampo)
                                        Dim ms As MemoryStream = New MemoryStream(buffer)
                                        ' A thumbnail that cannot be decoded is ignored, and the
                                        ' control keeps whatever image it had.
                                        Try
                                            Dim currentImage As Image = New Bitmap(ms)
                                            If campo.TipoCampo = CDati.TipoCampo.Immagine Then
                                                Dim Cimmagine As CImmagine = campo.Controllo
                                                Cimmagine.TextEdit1.Image = currentImage
                                            End If
                                            If campo.TipoCampo = CDati.TipoCampo.Firma Then
                                                Dim Cfirma As CFirma = campo.Controllo
                                                Cfirma.TextEdit1.Image = currentImage
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    End If
                                Else
                                    ' Unlike the thumbnail path, a full file that fails to decode
                                    ' is not caught here. It reaches the outer handler as
                                    ' "E033-1".
                                    Dim ms As MemoryStream = New MemoryStream(ritorno)
                                    Dim currentImage As Image = New Bitmap(ms)
                                    If campo.TipoCampo = CDati.TipoCampo.Immagine Then
                                        Dim Cimmagine As CImmagine = campo.Controllo
                                        Cimmagine.TextEdit1.Image = currentImage
                                    End If
                                    If campo.TipoCampo = CDati.TipoCampo.Firma Then
                                        Dim Cfirma As CFirma = campo.Controllo
                                        Cfirma.TextEdit1.Image = currentImage
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' A file field has a companion entry "file_" plus its name, holding the
                        ' file name. That entry must exist in ElencoCampi, or the lookup throws.
                        If campo.TipoCampo = CDati.TipoCampo.File Then
                            campo.ValoreCampo = ControllaNull(campo.TipoCampo, dtx.Rows(0).Item(campo.NomeCampo))
                            campo.ValoreCampoOLD = campo.ValoreCampo
                            If Not IsNothing(campo.Controllo) Then
                                campo.Controllo(True) = campo.ValoreCampo
                                Dim Cfile As CFile = campo.Controllo
                                If Not IsDBNull(dtx.Rows(0).Item("file_" & campo.NomeCampo)) Then
                                    Cfile.TextEdit1.Text = dtx.Rows(0).Item("file_" & campo.NomeCampo)
                                End If
                            End If
                            ' The companion's value and old value are set even when the field has
                            ' no control.
                            Dettaglio.ElencoCampi("file_" & campo.NomeCampo).ValoreCampo = ControllaNull(CDati.TipoCampo.Testo, dtx.Rows(0).Item("file_" & campo.NomeCampo))
                            Dettaglio.ElencoCampi("file_" & campo.NomeCampo).ValoreCampoOLD = Dettaglio.ElencoCampi("file_" & campo.NomeCampo).ValoreCampo
                        Else
                            ' A position field has three companion entries: "dat_" read as text,
                            ' and "lat_" and "lng_" read as decimal numbers. Only the main value
                            ' is pushed into a control.
                            If campo.TipoCampo = CDati.TipoCampo.PosizioneGeografica Then
                                campo.ValoreCampo = ControllaNull(campo.TipoCampo, dtx.Rows(0).Item(campo.NomeCampo))
                                campo.ValoreCampoOLD = campo.ValoreCampo
                                If Not IsNothing(campo.Controllo) Then campo.Controllo(True) = campo.ValoreCampo
                                Dettaglio.ElencoCampi("dat_" & campo.NomeCampo).ValoreCampo = ControllaNull(CDati.TipoCampo.Testo, dtx.Rows(0).Item("dat_" & campo.NomeCampo))
                                Dettaglio.ElencoCampi("lat_" & campo.NomeCampo).ValoreCampo = ControllaNull(CDati.TipoCampo.NumeroVirgola, dtx.Rows(0).Item("lat_" & campo.NomeCampo))
                                Dettaglio.ElencoCampi("lng_" & campo.NomeCampo).ValoreCampo = ControllaNull(CDati.TipoCampo.NumeroVirgola, dtx.Rows(0).Item("lng_" & campo.NomeCampo))
                                Dettaglio.ElencoCampi("dat_" & campo.NomeCampo).ValoreCampoOLD = Dettaglio.ElencoCampi("dat_" & campo.NomeCampo).ValoreCampo
                                Dettaglio.ElencoCampi("lat_" & campo.NomeCampo).ValoreCampoOLD = Dettaglio.ElencoCampi("lat_" & campo.NomeCampo).ValoreCampo
                                Dettaglio.ElencoCampi("lng_" & campo.NomeCampo).ValoreCampoOLD = Dettaglio.ElencoCampi("lng_" & campo.NomeCampo).ValoreCampo
                            Else
                                ' For a document state, the control's text or value is taken from
                                ' the main column. This happens only when the "dat_" column is not
                                ' null.
                                If campo.TipoCampo = CDati.TipoCampo.StatoDocumento Then
                                    campo.ValoreCampo = ControllaNull(campo.TipoCampo, dtx.Rows(0).Item(campo.NomeCampo))
                                    campo.ValoreCampoOLD = campo.ValoreCampo
                                    If Not IsNothing(campo.Controllo) Then
                                        campo.Controllo(True) = campo.ValoreCampo
                                        If Not IsDBNull(dtx.Rows(0).Item("dat_" & campo.NomeCampo)) Then
                                            If TypeOf campo.Controllo Is CStatoDocumento Then
                                                Dim Cstato As CStatoDocumento = campo.Controllo
                                                Cstato.TextEdit1.Text = dtx.Rows(0).Item(campo.NomeCampo)
                                            Else
                                                ' Any control that is not a CStatoDocumento is
                                                ' assumed to be a CRigaVerticale.
                                                Dim Ccampo As CRigaVerticale = campo.Controllo
                                                Ccampo.Riga.Properties.Value = dtx.Rows(0).Item(campo.NomeCampo)
                                            End If
                                        End If
                                    End If

                                    Dettaglio.ElencoCampi("dat_" & campo.NomeCampo).ValoreCampo = ControllaNull(CDati.TipoCampo.Testo, dtx.Rows(0).Item("dat_" & campo.NomeCampo))
                                    Dettaglio.ElencoCampi("dat_" & campo.NomeCampo).ValoreCampoOLD = Dettaglio.ElencoCampi("dat_" & campo.NomeCampo).ValoreCampo
                                Else
                                    ' All remaining field types just copy the column into the
                                    ' value, the old value and the control.
                                    campo.ValoreCampo = ControllaNull(campo.TipoCampo, dtx.Rows(0).Item(campo.NomeCampo))
                                    campo.ValoreCampoOLD = campo.ValoreCampo
                                    If Not IsNothing(campo.Controllo) Then
                                        campo.Controllo(True) = campo.ValoreCampo


                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                stepp = "2"
                ' The title is built after the loop, once every field value from the row has been
                ' set.
                Dettaglio.Etichetta = MMain.DB.CreaTitolo(MMain.NT.Sistema, Dettaglio)
                If Not IsNothing(Dettaglio.VoceMenu) Then Dettaglio.VoceMenu.Text = Dettaglio.Etichetta

                stepp = "3"
                ' The gguid entry is filled from the form's GGUID instead of from the row.
                Dettaglio.ElencoCampi("gguid").ValoreCampo = Dettaglio.GGUID
                Dettaglio.ElencoCampi("gguid").ValoreCampoOLD = Dettaglio.ElencoCampi("gguid").ValoreCampo
                stepp = "4"
                If Not IsNothing(Dettaglio.ControlloUTA) Then Dettaglio.ControlloUTA.ValoreCampo = dtx.Rows(0).Item("uta")
                stepp = "5"
                ' Every field's current value is reset to its old value. This leaves each value
                ' and old value pair equal, so the freshly loaded record starts unchanged.
                For Each nomecampo As String In Chiavi
                    Dettaglio.ElencoCampi(nomecampo).ValoreCampo = Dettaglio.ElencoCampi(nomecampo).ValoreCampoOLD
                Next

                stepp = "6"
                Dim Chiavi1 As List(Of String) = New List(Of String)(Dettaglio.TabelleAggiuntive.Keys)
                Dim errata As Boolean = False
                For Each tabella As String In Chiavi1
                    errata = False
                    Dim dt As DataTable = Nothing
                    ' Child rows are found by gguidp and by the "eli" value loaded above, and are
                    ' sorted by ind.
                    dt = Sistema.Tabella("SELECT * FROM " & Dettaglio.TabelleAggiuntive(tabella).NomeTabella & " WHERE gguidp='" & Replace(Dettaglio.GGUID, "'", "''") & "' AND eli=" & Dettaglio.ElencoCampi("eli").ValoreCampo.ToString() & " ORDER BY ind")
                    MMain.DB.CreaColonneBase(dt)

                    ' A view with no columns before binding is flagged. After binding, the columns
                    ' the grid generated are cleared again, so the view goes back to having none.
                    If CType(Dettaglio.TabelleAggiuntive(tabella).VistaGriglia, DevExpress.XtraGrid.Views.Base.ColumnView).Columns.Count = 0 Then
                        errata = True
                    End If
                    ' BeginDataUpdate and EndDataUpdate bracket the swap of the data table, so the
                    ' view refreshes once.
                    CType(Dettaglio.TabelleAggiuntive(tabella).VistaGriglia, DevExpress.XtraGrid.Views.Base.ColumnView).BeginDataUpdate()
                    Dettaglio.TabelleAggiuntive(tabella).TabellaDati = dt
                    CType(Dettaglio.TabelleAggiuntive(tabella).VistaGriglia, DevExpress.XtraGrid.Views.Base.BaseView).EndDataUpdate()
                    ' The changed flag is cleared before CreaCopiaTabella, so the copy and the
                    ' flag both describe the data as just loaded.
                    Dettaglio.TabelleAggiuntive(tabella).DatiModificati = False

                    Dettaglio.TabelleAggiuntive(tabella).CreaCopiaTabella()
                    If errata Then
                        CType(Dettaglio.TabelleAggiuntive(tabella).VistaGriglia, DevExpress.XtraGrid.Views.Base.ColumnView).Columns.Clear()
                    End If
                Next

                stepp = "7"
                ' Each splitter's grid is loaded the same way as the extra tables. Its grid is
                ' shown, and its label hidden, only when child rows exist. With no rows,
                ' visibility is left as it was.
                For Each ripartitore As CLRipartitore In Dettaglio.Ripartitori
                    errata = False
                    Dim dt1 As DataTable = Sistema.Tabella("SELECT * FROM " & ripartitore.CTabella1.NomeTabella & " WHERE gguidp='" & Replace(Dettaglio.GGUID, "'", "''") & "' AND eli=" & Dettaglio.ElencoCampi("eli").ValoreCampo.ToString() & " ORDER BY ind")
                    MMain.DB.CreaColonneBase(dt1)

                    If CType(ripartitore.CTabella1.VistaGriglia, DevExpress.XtraGrid.Views.Base.ColumnView).Columns.Count = 0 Then
                        errata = True
                    End If
                    CType(ripartitore.CTabella1.VistaGriglia, DevExpress.XtraGrid.Views.Base.ColumnView).BeginDataUpdate()
                    ripartitore.CTabella1.TabellaDati = dt1
                    CType(ripartitore.CTabella1.VistaGriglia, DevExpress.XtraGrid.Views.Base.BaseView).EndDataUpdate()
                    If dt1.Rows.Count > 0 Then
                        ripartitore.CTabella1.Visible = True
                        ripartitore.Label1.Visible = False
                    End If

                    ripartitore.CTabella1.DatiModificati = False

                    ripartitore.CTabella1.CreaCopiaTabella()
                    If errata Then
                        CType(ripartitore.CTabella1.VistaGriglia, DevExpress.XtraGrid.Views.Base.ColumnView).Columns.Clear()
                    End If
                Next
            Else
                ' When no row matches, the label shows the translated "ERRORREAD". Loading still
                ' goes on, and the method returns True.
                Dettaglio.Etichetta = MMain.NT.TR("ERRORREAD")
                If Not IsNothing(Dettaglio.VoceMenu) Then Dettaglio.VoceMenu.Text = Dettaglio.Etichetta
                stepp = "8"
            End If


            Dettaglio.MODATT = False
            ' This runs whether or not the row was found. It reads each grid's DataSource as a
            ' DataTable.
            Dim Chiavi2 As List(Of String) = New List(Of String)(Dettaglio.TabelleAggiuntive.Keys)
            For Each tabella As String In Chiavi2
                Dim dt1 As DataTable = Dettaglio.TabelleAggiuntive(tabella).Griglia.DataSource
                For Each r As DataRow In dt1.Rows
                    ' Deleted rows are skipped because reading or writing a column of a deleted
                    ' DataRow throws. Every other row gets NN set to False and CC set to 0.
                    If r.RowState <> DataRowState.Deleted Then
                        r("NN") = False
                        r("CC") = 0
                    End If
                Next
            Next

            stepp = "9"
            Dim bexp As Boolean = True
            ' Setting the table parameter "SEXP" to 1 turns off loading the saved expressions.
            If Dettaglio.TabellaDB.Parametri.ContainsKey("SEXP") Then
                If Dettaglio.TabellaDB.Parametri("SEXP") = 1 Then
                    bexp = False
                End If
            End If
            ' The "exp" column holds a JSON object keyed by table name, and each value is an array
            ' of expressions.
            If dtx.Rows.Count > 0 AndAlso dtx.Rows(0).RowState <> DataRowState.Deleted AndAlso (MMain.NT.CheckStringDBNull(dtx.Rows(0).Item("exp")) <> "" And bexp) Then
                'DESERIAALIZZO ESPRESSIONI
                Dim v As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(dtx.Rows(0).Item("exp"))
                ' The array under the main table's name is serialized again and compared as text
                ' with StringaEspressioni. Any difference shows a warning and sets
                ' EspressioniDiverse. If that key is missing, the lookup throws, giving "E033-9".
                If Newtonsoft.Json.JsonConvert.SerializeObject(CType(v(Dettaglio.TabellaDB.NomeTabella), Newtonsoft.Json.Linq.JArray)) <> Dettaglio.TabellaDB.StringaEspressioni Then
                    MMain.FM.VisualizzaWarning(MMain.NT.TR("EXPRESSIONDIFFERENT") & " " & Dettaglio.NomeTabella)
                    Dettaglio.EspressioniDiverse = True
                End If

                'CONTROLLO NOME TABELLA
                Dim Chiavi As List(Of String) = New List(Of String)(v.Keys)
                For Each nometabella As String In Chiavi
                    ' The main form's expressions are replaced when a key matches its name,
                    ' ignoring case.
                    If LCase(nometabella) = LCase(Dettaglio.NomeTabella) Then
                        Dettaglio.Espressioni.Clear()
                        For Each elemento As Object In v(nometabella)
                            Dettaglio.Espressioni.Add(elemento)
                        Next
                    End If
                    ' Extra tables are matched by the lowercased key, so this works only for table
                    ' keys stored in lower case.
                    If Chiavi2.Contains(LCase(nometabella)) Then
                        Dettaglio.TabelleAggiuntive(LCase(nometabella)).Espressioni.Clear()
                        For Each elemento As Object In v(nometabella)
                            Dettaglio.TabelleAggiuntive(LCase(nometabella)).Espressioni.Add(elemento)
                        Next
                    End If
                Next
            End If

            stepp = "10"
            ' DatiCaricati is cleared so the pending-documents view knows its data must be loaded
            ' again for this record.
            If Not IsNothing(Dettaglio.DocumentiInSospeso) Then
                Dettaglio.DocumentiInSospeso.DatiCaricati = False
            End If
            ' Superusers see the GGUID appended to the label, such as "Card (abc)". The menu item
            ' text set earlier is not updated with it.
            If MMain.NT.SuperU Then
                Dettaglio.Etichetta = Dettaglio.Etichetta & " (" & Dettaglio.GGUID & ")"
            End If

            Dettaglio.BLOCCAMODATT = False
            ' Each panel gets a new CDetail wrapping this form before Load is called. A failing
            ' panel sets code "P-EX-SAVE" with its message, but the loop continues. A later
            ' failure overwrites the earlier message.
            For Each pannello As IPanelE In Dettaglio.ListaPannelli
                Dim Cd As New CZenrerex.CDetail
                Cd.Dettaglio = Dettaglio
                pannello.Detail = Cd
                Dim Ce As New CZenrerex.CError
                If Not pannello.Load(Ce) Then
                    errore.CodiceErrore = "P-EX-SAVE"
                    errore.MessaggioErrore = Ce.Message
                End If
            Next
            stepp = "11"
        Catch ex As Exception
            ' The message is copied from the exception, and the code carries the step marker so
            ' the failing stage can be told apart.
            errore.CodiceErrore = "E033-" & stepp
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True

    End Function

End Class
