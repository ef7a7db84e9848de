Imports System.IO

Partial Class CDati

    ''' <summary>
    ''' Handles clicks on the grid's popup menu items and branches on the command string carried in
    ''' the clicked item's Tag: geocoding an address cell, attaching, deleting, opening or
    ''' downloading a file, and the same operations for images and signatures. File and image
    ''' changes are not written to the database at once. Instead they are queued as CTEMPFile
    ''' entries in the ElencoTEMPFile dictionary of the CTabella held in the view's Tag, keyed by a
    ''' file GUID, while the row keeps a JSON descriptor in the focused column. The handler also
    ''' subscribes itself to the popup items it builds in EDITAFILE and EDITAIM.
    ''' </summary>
    Public Sub PremoBottonePOPDaGriglia(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)

        Dim Vista As DevExpress.XtraGrid.Views.Grid.GridView
        Dim Riga As DataRow
        Dim CampoTestuale As CCampoControllo
        Dim Tabella As CTabella

        ' e.Item.Tag is an object array: element 0 is the command string tested below and element
        ' 1 is the GridView. The items built in EDITAFILE and EDITAIM use the same layout, as in
        ' New Object() {"SCARICAFILESI", Vista}.
        Vista = e.Item.Tag(1)
        Riga = Vista.GetDataRow(Vista.FocusedRowHandle)
        ' When the focused handle has no data row behind it, GetDataRow returns Nothing and every
        ' command is skipped.
        If IsNothing(Riga) Then Exit Sub
        ' The focused column's Tag must be a CCampoControllo. Its NomeCampo names the base column,
        ' and the companion columns below are built by prefixing it: for a NomeCampo of
        ' "indirizzo" they are "dat_indirizzo", "lat_indirizzo", "lng_indirizzo", "file_indirizzo"
        ' and "thumb_indirizzo".
        CampoTestuale = Vista.FocusedColumn.Tag

        Select Case e.Item.Tag(0)
            Case "VISMAP"


            ' Looks up the base column's text and branches on how many results come back: none
            ' clears the coordinates, one fills them in, and several open a picker under the cell.
            Case "PUNTOGPS"

                Dim sTipo As DevExpress.XtraEditors.Controls.TextEditStyles

                ' The editor style decides how the result is saved. With DisableTextEditor the row
                ' is written at once by an UPDATE; otherwise the DataRow is only marked through
                ' its NN column. The CType requires the column editor to be a
                ' RepositoryItemButtonEdit.
                sTipo = CType(Vista.FocusedColumn.ColumnEdit, DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit).TextEditStyle
                Dim Sincro As New CSincro

                Dim Punto As Newtonsoft.Json.Linq.JArray

                ' The current text of the base column is the query. A Nothing result means the
                ' call failed, and Errore holds the message shown next.
                Punto = Sincro.RecuperaGPS(NT.AccountMCP(NT.AccountAttuale), NT.Sistema, Riga.Item(CampoTestuale.NomeCampo), Errore)

                If IsNothing(Punto) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If

                ' With no match, dat_, lat_ and lng_ are reset, but the text in the base column is
                ' kept as it was.
                If Punto.Count = 0 Then
                    FM.VisualizzaErrore(NT.TR("ERRORGPS1"))
                    Riga.Item("dat_" & CampoTestuale.NomeCampo) = ""
                    Riga.Item("lat_" & CampoTestuale.NomeCampo) = 0
                    Riga.Item("lng_" & CampoTestuale.NomeCampo) = 0

                    If sTipo = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor Then
                        ' The row is located by its gguid, tid is refreshed with NT.NTID() and ut
                        ' with the user name. Text values go through NT.CONVAP inside quotes. Here
                        ' the base column is written back unchanged, next to zeroed coordinates.
                        Dim strSQL As String = "UPDATE " & CampoTestuale.NomeTabella & " SET tid=" & NT.NTID() & ","
                        strSQL = strSQL & "ut='" & NT.CONVAP(NT.Sistema.NomeUtente) & "',"
                        strSQL = strSQL & "lat_" & CampoTestuale.NomeCampo & "=0,"
                        strSQL = strSQL & "lng_" & CampoTestuale.NomeCampo & "=0,"
                        strSQL = strSQL & CampoTestuale.NomeCampo & "='" & NT.CONVAP(Riga.Item(CampoTestuale.NomeCampo)) & "',"
                        strSQL = strSQL & "dat_" & CampoTestuale.NomeCampo & "='" & NT.CONVAP(Riga.Item("dat_" & CampoTestuale.NomeCampo)) & "' WHERE gguid='" & NT.CONVAP(Riga.Item("gguid").ToString) & "'"

                        If Not NT.Sistema.EseguiSQL(strSQL, Errore, "113") Then
                            FM.VisualizzaErrore(Errore.MessaggioErrore)
                            Exit Sub
                        End If

                    Else
                        ' Without the immediate UPDATE the change lives only in the DataRow,
                        ' flagged through NN.
                        Riga.Item("NN") = True
                    End If

                    ' Returns here, so unlike the single-match branch no RefreshRow or
                    ' confirmation follows.
                    Exit Sub

                ElseIf Punto.Count = 1 Then

                    Dim DatiPunto As Dictionary(Of String, Object)
                    Dim strSQL As String

                    DatiPunto = New Dictionary(Of String, Object)

                    ' Each result is read as an object with a "formatted" string and a "location"
                    ' object holding "lat" and "lng". For a location with lat 45.46 and lng 9.19,
                    ' dat_ becomes {"lat":45.46,"lng":9.19}, lat_ and lng_ get the same two
                    ' numbers, and the base column gets the formatted text.
                    DatiPunto.Add("lat", Punto(0)("location")("lat"))
                    DatiPunto.Add("lng", Punto(0)("location")("lng"))

                    Riga.Item(CampoTestuale.NomeCampo) = Punto(0)("formatted").ToString
                    Riga.Item("lat_" & CampoTestuale.NomeCampo) = Punto(0)("location")("lat")
                    Riga.Item("lng_" & CampoTestuale.NomeCampo) = Punto(0)("location")("lng")
                    Riga.Item("dat_" & CampoTestuale.NomeCampo) = Newtonsoft.Json.JsonConvert.SerializeObject(DatiPunto)

                    If sTipo = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor Then
                        strSQL = "UPDATE " & CampoTestuale.NomeTabella & " SET tid=" & NT.NTID() & ","
                        strSQL = strSQL & "ut='" & NT.CONVAP(NT.Sistema.NomeUtente) & "',"
                        strSQL = strSQL & CampoTestuale.NomeCampo & "='" & NT.CONVAP(Riga.Item(CampoTestuale.NomeCampo)) & "',"
                        ' Coordinates are numeric, so they go through NT.CONVI without quotes,
                        ' unlike the text columns.
                        strSQL = strSQL & "lat_" & CampoTestuale.NomeCampo & "=" & NT.CONVI(Riga.Item("lat_" & CampoTestuale.NomeCampo)) & ","
                        strSQL = strSQL & "lng_" & CampoTestuale.NomeCampo & "=" & NT.CONVI(Riga.Item("lng_" & CampoTestuale.NomeCampo)) & ","
                        strSQL = strSQL & "dat_" & CampoTestuale.NomeCampo & "='" & NT.CONVAP(Riga.Item("dat_" & CampoTestuale.NomeCampo)) & "' WHERE gguid='" & NT.CONVAP(Riga.Item("gguid").ToString) & "'"

                        ' The third argument ("113" above, "112" here) is passed to EseguiSQL with
                        ' each statement. On failure Errore's message is shown, and the DataRow
                        ' keeps the values already assigned above.
                        If Not NT.Sistema.EseguiSQL(strSQL, Errore, "112") Then
                            FM.VisualizzaErrore(Errore.MessaggioErrore)
                            Exit Sub
                        End If

                    Else
                        Riga.Item("NN") = True
                    End If
                    ' Redraws the focused row so the new text and coordinates appear in the grid.
                    Vista.RefreshRow(Vista.FocusedRowHandle)
                    FM.VisualizzaConferma(NT.TR(""))

                Else

                    ' With several matches, a CBoxGPS receives the whole JArray, the dropdown
                    ' hosting it, the parent table from Vista.Tag and the view. Choosing among the
                    ' candidates is left to the box: this branch changes neither the row nor the
                    ' database.
                    Dim b As New CBoxGPS
                    Dim tsc As ToolStripDropDown = New ToolStripDropDown
                    b.Elenco = Punto
                    b.Contenitore = tsc
                    b.TabellaPadre = Vista.Tag
                    b.VistaGrigliaPadre = Vista
                    Dim cm As ToolStripControlHost = New ToolStripControlHost(b)

                    tsc.Items.Add(cm)
                    Dim EditControl As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
                    EditControl = Vista.FocusedColumn.ColumnEdit
                    Dim DimCella As Rectangle
                    ' The dropdown is anchored at the bottom-left corner of the focused cell,
                    ' converted from grid to screen coordinates, so it opens just below the cell.
                    DimCella = CType(Vista.GetViewInfo, DevExpress.XtraGrid.Views.Grid.ViewInfo.GridViewInfo).GetGridCellInfo(Vista.FocusedRowHandle, Vista.FocusedColumn).Bounds
                    b.Contenitore.Show(Vista.GridControl.PointToScreen(New Point(DimCella.Left, DimCella.Bottom)))
                End If

            ' Attaches a file from disk: its bytes are read into memory and queued as an
            ' insertion, and the base column is replaced by a JSON descriptor pointing at a new
            ' file GUID.
            Case "CARICAFILE"

                Dim OFD As New OpenFileDialog

                OFD.Filter = NT.TR("FILEOFLOAD")
                OFD.Title = NT.TR("SELECTFILEOFLOAD")
                OFD.FileName = ""

                ' Both an OK result and a non-empty name are required; cancelling leaves the row
                ' untouched.
                If OFD.ShowDialog = DialogResult.OK And OFD.FileName <> "" Then


                    Dim TEMPFile As CDati.CTEMPFile
                    Dim File() As Byte
                    Dim FileGUID As String
                    Dim gguidfileold As String = ""

                    Tabella = Vista.Tag
                    File = My.Computer.FileSystem.ReadAllBytes(OFD.FileName)
                    FileGUID = Guid.NewGuid.ToString

                    ' file_ gets the name part returned by NT.SmontaPercorso, while the descriptor
                    ' below keeps the full path under "nomefile".
                    Riga.Item("file_" & CampoTestuale.NomeCampo) = NT.SmontaPercorso(OFD.FileName).NomeFileCompleto

                    ' A non-empty base column is read as the JSON descriptor of a previous file.
                    ' Its "gguidfile" goes through TogliFileInSospeso together with the table's
                    ' pending list, and the returned id is kept as GGUIDRifOLD of the new entry.
                    If Riga.Item(CampoTestuale.NomeCampo) <> "" Then
                        gguidfileold = (Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Riga.Item(CampoTestuale.NomeCampo))).Item("gguidfile").ToString
                        gguidfileold = TogliFileInSospeso(Tabella.ElencoTEMPFile, gguidfileold)
                    End If

                    Dim ElencoFile As New Dictionary(Of String, String)

                    ' The descriptor is serialized with the keys gguidfile, nomefile and tid. The
                    ' commands below read only gguidfile and nomefile back from it.
                    ElencoFile.Add("gguidfile", FileGUID)
                    ElencoFile.Add("nomefile", OFD.FileName)
                    ElencoFile.Add("tid", NT.NTID())


                    Riga.Item(CampoTestuale.NomeCampo) = Newtonsoft.Json.JsonConvert.SerializeObject(ElencoFile)
                    Riga.Item("NN") = True

                    ' The pending entry keeps the raw bytes in File, and EDITAFILE reads them from
                    ' here while the database has none. Its key is the freshly generated GUID also
                    ' written into the descriptor, which is how the row finds it again.
                    TEMPFile = New CDati.CTEMPFile

                    TEMPFile.NomeFileIniziale = OFD.FileName
                    TEMPFile.Tipo = CTEMPFile.TipoFile.File

                    TEMPFile.GGUIDCampo = CampoTestuale.GGUID
                    TEMPFile.GGUIDRif = FileGUID
                    TEMPFile.Operazione = CTEMPFile.TipoOperazione.Inserimento
                    TEMPFile.GGUIDRifOLD = gguidfileold

                    TEMPFile.NomeCampo = CampoTestuale.NomeCampo
                    TEMPFile.NomeTabella = CampoTestuale.NomeTabella

                    TEMPFile.File = File
                    TEMPFile.NomeFile = Riga.Item("file_" & CampoTestuale.NomeCampo)
                    Tabella.ElencoTEMPFile.Add(FileGUID, TEMPFile)
                    Vista.RefreshRow(Vista.FocusedRowHandle)

                End If

            ' Deleting requires a descriptor in the base column; otherwise an error is shown and
            ' nothing changes.
            Case "CANCELLAFILE"

                If Riga.Item(CampoTestuale.NomeCampo) = "" Then
                    FM.VisualizzaErrore(NT.TR("NOFILETODELETE"))
                    Exit Sub
                End If

                ' A deletion is queued only when the row's gguid is non-empty and not exactly six
                ' characters long. In every other case the cell is just cleared below.
                If Riga.Item("gguid") <> "" And Not (Len(Riga.Item("gguid")) = 6) Then
                    Dim FileGUID As String = ""

                    If Riga.Item(CampoTestuale.NomeCampo) <> "" Then
                        Dim fileinfo As Dictionary(Of String, Object)
                        fileinfo = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Riga.Item(CampoTestuale.NomeCampo))
                        FileGUID = fileinfo.Item("gguidfile").ToString
                    End If

                    If FileGUID <> "" Then
                        Dim Tanella As CTabella
                        Dim TEMPFile As CDati.CTEMPFile

                        Tanella = Vista.Tag
                        ' TogliFileInSospeso receives the pending list and the file id. Its result
                        ' becomes both the dictionary key and GGUIDRif of the Eliminazione entry,
                        ' which, unlike insertions, also records the row's gguid in GGUIDRiga.
                        FileGUID = TogliFileInSospeso(Tanella.ElencoTEMPFile, FileGUID)
                        TEMPFile = New CDati.CTEMPFile

                        TEMPFile.NomeFileIniziale = ""
                        TEMPFile.Tipo = CTEMPFile.TipoFile.File

                        TEMPFile.GGUIDCampo = CampoTestuale.GGUID
                        TEMPFile.GGUIDRiga = Riga.Item("gguid")
                        TEMPFile.Operazione = CTEMPFile.TipoOperazione.Eliminazione
                        TEMPFile.GGUIDRif = FileGUID
                        TEMPFile.GGUIDRifOLD = ""

                        TEMPFile.NomeCampo = CampoTestuale.NomeCampo
                        TEMPFile.NomeTabella = CampoTestuale.NomeTabella

                        Tanella.ElencoTEMPFile.Add(FileGUID, TEMPFile)
                    End If

                End If
                ' Every path reaching here resets the file name, the descriptor and the NN flag
                ' the same way, whether or not a deletion was queued.
                Riga.Item("file_" & CampoTestuale.NomeCampo) = ""
                Riga.Item(CampoTestuale.NomeCampo) = ""
                Riga.Item("NN") = True
                Vista.RefreshRow(Vista.FocusedRowHandle)

            ' Opens the attached file. The bytes are looked up first through DB.RecuperaFile, then
            ' in the table's pending list, and only when both fail is a cloud download offered.
            Case "EDITAFILE"

                If Riga.Item(CampoTestuale.NomeCampo) = "" Then
                    FM.VisualizzaErrore(NT.TR("NOFILEUPLOAD"))
                    Exit Sub
                End If


                Dim Ridictonario As Dictionary(Of String, Object)
                Dim File() As Byte

                Ridictonario = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Riga.Item(CampoTestuale.NomeCampo))
                File = DB.RecuperaFile(NT.Sistema, CampoTestuale.NomeTabella, Ridictonario.Item("gguidfile").ToString)

                If IsNothing(File) Then
                    Tabella = Vista.Tag
                    ' A file attached with CARICAFILE but not yet saved is found here, keyed by
                    ' the descriptor's gguidfile.
                    If Tabella.ElencoTEMPFile.ContainsKey(Ridictonario.Item("gguidfile").ToString) Then
                        File = Tabella.ElencoTEMPFile.Item(Ridictonario.Item("gguidfile").ToString).File
                    End If
                End If

                If IsNothing(File) Then
                    ' When NT.Sistema.Cloud is set, a popup asks whether to download. Its YES item
                    ' carries "SCARICAFILESI" and the view and re-enters this handler, which reads
                    ' the row and column from the view's focus at that moment.
                    If NT.Sistema.Cloud Then
                        FM.ResettaPopMenu()

                        FM.AggiungiTestoPopMenu(NT.TR("FILECLOUD?"), My.Resources.Resources.download32)

                        AddHandler FM.AggiungiVocePopMenu(NT.TR("YES"), New Object() {"SCARICAFILESI", Vista}, My.Resources.Resources.checkmark32).ItemClick, AddressOf PremoBottonePOPDaGriglia
                        ' The NO item carries "SCARICANO", for which no Case exists, so choosing
                        ' it ends the call without any action.
                        AddHandler FM.AggiungiVocePopMenu(NT.TR("NO"), New Object() {"SCARICANO", Vista}, My.Resources.Resources.close32).ItemClick, AddressOf PremoBottonePOPDaGriglia

                        FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                        FM.PM.ShowPopup(Control.MousePosition)
                    Else
                        FM.VisualizzaErrore(NT.TR("NOFILEINDB"))
                    End If

                    Exit Sub
                End If

                Dim DatoPercorso As CPocketSell.DatPercorsoFile
                Dim Risultato As DialogResult
                Dim SFD As SaveFileDialog

                DatoPercorso = NT.SmontaPercorso(Ridictonario.Item("nomefile").ToString)
                SFD = New SaveFileDialog

                ' The filter offers only the stored file's extension. For a name ending in .pdf it
                ' is NT.TR("FILE") followed by " (*.pdf)|*.pdf".
                SFD.Filter = NT.TR("FILE") & " (*." & DatoPercorso.EstensioneFile & ")|*." & DatoPercorso.EstensioneFile
                SFD.Title = NT.TR("NAMEFILESAVE")
                SFD.CheckPathExists = True


                ' The dialog proposes the name part of the descriptor's "nomefile".
                SFD.FileName = DatoPercorso.NomeFileCompleto

                Risultato = SFD.ShowDialog
                If SFD.FileName = "" Or Risultato <> DialogResult.OK Then
                    Exit Sub
                End If

                If SFD.FileName <> "" Then
                    If SFD.FileName = "" Or Risultato <> DialogResult.OK Then Exit Sub
                    ' The bytes are written to the chosen path and then opened with Process.Start,
                    ' which hands the file to the program the shell associates with its extension.
                    System.IO.File.WriteAllBytes(SFD.FileName, File)
                    Process.Start(SFD.FileName)
                End If

            ' Reached from the YES item built in EDITAFILE: downloads the file, keeps it as a
            ' pending entry, then lets the user save and open it as EDITAFILE does.
            Case "SCARICAFILESI"

                Tabella = Vista.Tag

                Dim Ridictonario As Dictionary(Of String, Object)
                Dim File() As Byte

                Ridictonario = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Riga.Item(CampoTestuale.NomeCampo))
                Dim Sincro As New CSincro

                File = Sincro.ScaricaFile(NT.AccountMCP(NT.AccountAttuale), NT.Sistema, CampoTestuale.NomeTabella, Ridictonario.Item("gguidfile").ToString, False, Errore)

                ' A Nothing result is reported as an error only when Errore.CodiceErrore differs
                ' from "E000".
                If IsNothing(File) And Errore.CodiceErrore <> "E000" Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If

                ' The download is queued as an Inserimento only when the same gguidfile is not
                ' already pending, which also keeps Dictionary.Add from meeting a duplicate key.
                ' GGUIDRifOLD stays empty because nothing is replaced.
                If Not Tabella.ElencoTEMPFile.ContainsKey(Ridictonario.Item("gguidfile").ToString) Then
                    Dim TEMPFile As CDati.CTEMPFile = New CDati.CTEMPFile

                    TEMPFile.NomeFileIniziale = Ridictonario.Item("nomefile").ToString
                    TEMPFile.Tipo = CTEMPFile.TipoFile.File

                    TEMPFile.GGUIDCampo = CampoTestuale.GGUID
                    TEMPFile.GGUIDRif = Ridictonario.Item("gguidfile").ToString
                    TEMPFile.Operazione = CTEMPFile.TipoOperazione.Inserimento
                    TEMPFile.GGUIDRifOLD = ""

                    TEMPFile.NomeCampo = CampoTestuale.NomeCampo
                    TEMPFile.NomeTabella = CampoTestuale.NomeTabella

                    TEMPFile.File = File
                    TEMPFile.NomeFile = Riga.Item("file_" & CampoTestuale.NomeCampo)
                    Tabella.ElencoTEMPFile.Add(TEMPFile.GGUIDRif, TEMPFile)
                End If
                ' From here on, the save-and-open steps of EDITAFILE are repeated on the
                ' downloaded bytes.
                Vista.RefreshRow(Vista.FocusedRowHandle)

                Dim DatoPercorso As CPocketSell.DatPercorsoFile
                Dim Risultato As DialogResult
                Dim SFD As SaveFileDialog

                DatoPercorso = NT.SmontaPercorso(Ridictonario.Item("nomefile").ToString)
                SFD = New SaveFileDialog

                SFD.Filter = NT.TR("FILE") & " (*." & DatoPercorso.EstensioneFile & ")|*." & DatoPercorso.EstensioneFile
                SFD.Title = NT.TR("NAMEFILESAVE")
                SFD.CheckPathExists = True


                SFD.FileName = DatoPercorso.NomeFileCompleto

                Risultato = SFD.ShowDialog
                If SFD.FileName = "" Or Risultato <> DialogResult.OK Then
                    Exit Sub
                End If

                If SFD.FileName <> "" Then
                    If SFD.FileName = "" Or Risultato <> DialogResult.OK Then Exit Sub
                    System.IO.File.WriteAllBytes(SFD.FileName, File)
                    Process.Start(SFD.FileName)
                End If

            ' Attaches an image. Unlike CARICAFILE, the pending entry holds Image objects rather
            ' than bytes, and thumb_ receives an encoded thumbnail instead of file_ receiving a
            ' name.
            Case "CARICAIM"

                Dim OFD As New OpenFileDialog

                OFD.Filter = NT.TR("IMAGEFILELOAD")
                OFD.Title = NT.TR("SELECTIMAGEOFLOAD")
                OFD.FileName = ""

                If OFD.ShowDialog = DialogResult.OK And OFD.FileName <> "" Then


                    Dim TEMPFile As CDati.CTEMPFile
                    Dim ImgMem As Image
                    Dim ImgThumb As Image
                    Dim ImgFile As MemoryStream
                    Dim FileGUID As String
                    Dim gguidfileold As String = ""

                    Tabella = Vista.Tag
                    ImgMem = New Bitmap(OFD.FileName)
                    ' The thumbnail comes from NT.ScalaImmagine with 120 and 120 and is encoded in
                    ' the format NT.TipoImmagine returns. The resulting byte array is what thumb_
                    ' stores and what CANCELLAIM and EDITAIM test for DBNull.
                    ImgThumb = NT.ScalaImmagine(ImgMem, 120, 120)
                    ImgFile = New MemoryStream

                    ImgThumb.Save(ImgFile, NT.TipoImmagine(ImgThumb))
                    Riga.Item("thumb_" & CampoTestuale.NomeCampo) = ImgFile.ToArray

                    FileGUID = Guid.NewGuid.ToString

                    ' The previous image's id is handled exactly as in CARICAFILE.
                    If Riga.Item(CampoTestuale.NomeCampo) <> "" Then
                        gguidfileold = (Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Riga.Item(CampoTestuale.NomeCampo))).Item("gguidfile").ToString
                        gguidfileold = TogliFileInSospeso(Tabella.ElencoTEMPFile, gguidfileold)
                    End If

                    Dim ElencoFile As New Dictionary(Of String, String)

                    ElencoFile.Add("gguidfile", FileGUID)
                    ElencoFile.Add("nomefile", OFD.FileName)
                    ElencoFile.Add("tid", NT.NTID())

                    Riga.Item(CampoTestuale.NomeCampo) = Newtonsoft.Json.JsonConvert.SerializeObject(ElencoFile)


                    Riga.Item("NN") = True

                    TEMPFile = New CDati.CTEMPFile

                    TEMPFile.NomeFileIniziale = OFD.FileName
                    TEMPFile.Tipo = CTEMPFile.TipoFile.Immagine

                    TEMPFile.GGUIDCampo = CampoTestuale.GGUID
                    TEMPFile.GGUIDRif = FileGUID
                    TEMPFile.Operazione = CTEMPFile.TipoOperazione.Inserimento
                    TEMPFile.GGUIDRifOLD = gguidfileold

                    TEMPFile.NomeCampo = CampoTestuale.NomeCampo

                    TEMPFile.NomeTabella = CampoTestuale.NomeTabella

                    ' File holds the full-size Image and Thumb the scaled one. EDITAIM re-encodes
                    ' File into bytes when showing an image that is still pending.
                    TEMPFile.File = ImgMem
                    TEMPFile.Thumb = ImgThumb
                    Tabella.ElencoTEMPFile.Add(FileGUID, TEMPFile)
                    Vista.RefreshRow(Vista.FocusedRowHandle)

                End If

            ' Unlike CANCELLAFILE, the presence of an image is judged by thumb_ being non-null,
            ' not by the descriptor text.
            Case "CANCELLAIM"

                If IsDBNull(Riga.Item("thumb_" & CampoTestuale.NomeCampo)) Then
                    FM.VisualizzaErrore(NT.TR("NOIMAGETODELETE"))
                    Exit Sub
                End If

                ' The rest follows CANCELLAFILE, with TipoFile.Immagine in the queued deletion,
                ' and with thumb_ reset to DBNull instead of file_ cleared.
                If Riga.Item("gguid") <> "" And Not (Len(Riga.Item("gguid")) = 6) Then
                    Dim FileGUID As String = ""

                    If Riga.Item(CampoTestuale.NomeCampo) <> "" Then
                        Dim fileinfo As Dictionary(Of String, Object)
                        fileinfo = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Riga.Item(CampoTestuale.NomeCampo))
                        FileGUID = fileinfo.Item("gguidfile").ToString
                    End If

                    If FileGUID <> "" Then
                        Dim Tanella As CTabella
                        Dim TEMPFile As CDati.CTEMPFile

                        Tanella = Vista.Tag
                        FileGUID = TogliFileInSospeso(Tanella.ElencoTEMPFile, FileGUID)
                        TEMPFile = New CDati.CTEMPFile

                        TEMPFile.NomeFileIniziale = ""
                        TEMPFile.Tipo = CTEMPFile.TipoFile.Immagine

                        TEMPFile.GGUIDCampo = CampoTestuale.GGUID
                        TEMPFile.GGUIDRiga = Riga.Item("gguid")
                        TEMPFile.Operazione = CTEMPFile.TipoOperazione.Eliminazione
                        TEMPFile.GGUIDRif = FileGUID
                        TEMPFile.GGUIDRifOLD = ""

                        TEMPFile.NomeCampo = CampoTestuale.NomeCampo
                        TEMPFile.NomeTabella = CampoTestuale.NomeTabella

                        Tanella.ElencoTEMPFile.Add(FileGUID, TEMPFile)
                    End If
                End If

                Riga.Item("thumb_" & CampoTestuale.NomeCampo) = DBNull.Value
                Riga.Item(CampoTestuale.NomeCampo) = ""
                Riga.Item("NN") = True
                Vista.RefreshRow(Vista.FocusedRowHandle)

            ' Takes a signature drawn in FFirma and stores it like an uploaded image, except that
            ' it is not scaled and has no source file on disk.
            Case "INSERISCIFIRMA"

                Dim f As New FFirma
                f.Editabile = True
                f.ShowDialog()

                Dim ImgMem As Image
                Dim ImgFile As MemoryStream
                Dim TEMPFile As CDati.CTEMPFile
                Dim FileGUID As String
                Dim gguidfileold As String = ""

                ImgMem = f.ImmagineFirma
                ' When FFirma yields no image, the row is left untouched.
                If IsNothing(ImgMem) Then Exit Sub

                Tabella = Vista.Tag
                ImgFile = New MemoryStream
                ImgMem.Save(ImgFile, NT.TipoImmagine(ImgMem))
                ' The full signature image, not a scaled copy, is encoded into thumb_.
                Riga.Item("thumb_" & CampoTestuale.NomeCampo) = ImgFile.ToArray

                FileGUID = Guid.NewGuid.ToString

                If Riga.Item(CampoTestuale.NomeCampo) <> "" Then
                    gguidfileold = (Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Riga.Item(CampoTestuale.NomeCampo))).Item("gguidfile").ToString
                    gguidfileold = TogliFileInSospeso(Tabella.ElencoTEMPFile, gguidfileold)
                End If

                Dim ElencoFile As New Dictionary(Of String, String)

                ElencoFile.Add("gguidfile", FileGUID)
                ' With no source file, "nomefile" is another random GUID, distinct from gguidfile,
                ' and the same value becomes NomeFileIniziale.
                ElencoFile.Add("nomefile", Guid.NewGuid.ToString)
                ElencoFile.Add("tid", NT.NTID())

                Riga.Item(CampoTestuale.NomeCampo) = Newtonsoft.Json.JsonConvert.SerializeObject(ElencoFile)
                Riga.Item("NN") = True

                TEMPFile = New CDati.CTEMPFile
                TEMPFile.NomeFileIniziale = ElencoFile("nomefile").ToString
                TEMPFile.Tipo = CTEMPFile.TipoFile.Immagine

                TEMPFile.GGUIDCampo = CampoTestuale.GGUID
                TEMPFile.GGUIDRif = FileGUID
                TEMPFile.Operazione = CTEMPFile.TipoOperazione.Inserimento
                TEMPFile.GGUIDRifOLD = gguidfileold

                TEMPFile.NomeCampo = CampoTestuale.NomeCampo
                TEMPFile.NomeTabella = CampoTestuale.NomeTabella

                TEMPFile.File = ImgMem
                ' One Image instance serves as both File and Thumb.
                TEMPFile.Thumb = ImgMem
                Tabella.ElencoTEMPFile.Add(FileGUID, TEMPFile)
                Vista.RefreshRow(Vista.FocusedRowHandle)

            ' Mirrors EDITAFILE for images: the database first, then a pending Image re-encoded
            ' into bytes, then the cloud prompt leading to "SCARICAIMMAGINESI".
            Case "EDITAIM"
                If IsDBNull(Riga.Item("thumb_" & CampoTestuale.NomeCampo)) Then
                    FM.VisualizzaErrore(NT.TR("NOIMAGEUPLOAD"))
                    Exit Sub
                End If


                Dim Ridictonario As Dictionary(Of String, Object)
                Dim File() As Byte

                Ridictonario = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Riga.Item(CampoTestuale.NomeCampo))
                File = DB.RecuperaFile(NT.Sistema, CampoTestuale.NomeTabella, Ridictonario.Item("gguidfile").ToString)

                If IsNothing(File) Then
                    Tabella = Vista.Tag
                    If Tabella.ElencoTEMPFile.ContainsKey(Ridictonario.Item("gguidfile").ToString) Then
                        Dim stream As New MemoryStream

                        ' The pending File is cast to Image and saved to the stream in the format
                        ' NT.TipoImmagine gives for that same image.
                        CType(Tabella.ElencoTEMPFile.Item(Ridictonario.Item("gguidfile").ToString).File, Image).Save(stream, NT.TipoImmagine(CType(Tabella.ElencoTEMPFile.Item(Ridictonario.Item("gguidfile").ToString).File, Image)))
                        File = stream.ToArray
                    End If
                End If

                If IsNothing(File) Then
                    If NT.Sistema.Cloud Then
                        FM.ResettaPopMenu()

                        FM.AggiungiTestoPopMenu(NT.TR("IMAGECLOUD?"), My.Resources.Resources.download32)

                        AddHandler FM.AggiungiVocePopMenu(NT.TR("YES"), New Object() {"SCARICAIMMAGINESI", Vista}, My.Resources.Resources.checkmark32).ItemClick, AddressOf PremoBottonePOPDaGriglia
                        AddHandler FM.AggiungiVocePopMenu(NT.TR("NO"), New Object() {"SCARICANO", Vista}, My.Resources.Resources.close32).ItemClick, AddressOf PremoBottonePOPDaGriglia

                        FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
                        FM.PM.ShowPopup(Control.MousePosition)
                    Else
                        FM.VisualizzaErrore(NT.TR("NOIMAGEINDB"))
                    End If
                    Exit Sub
                End If

                Dim ImgMem As Image

                ' The bytes are decoded into an Image and shown modally in FImmagine, which is
                ' disposed once closed.
                ImgMem = Image.FromStream(New MemoryStream(File))
                Dim f As New FImmagine
                f.PictureEdit1.Image = ImgMem
                f.ShowDialog()
                f.Dispose()

            ' Reached from the YES item built in EDITAIM: downloads the image, stores it through
            ' DB.InserisciFile, rebuilds the thumbnail and shows the image.
            Case "SCARICAIMMAGINESI"

                Dim Ridictonario As Dictionary(Of String, Object)
                Dim File() As Byte

                Ridictonario = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Riga.Item(CampoTestuale.NomeCampo))
                Dim Sincro As New CSincro

                File = Sincro.ScaricaFile(NT.AccountMCP(NT.AccountAttuale), NT.Sistema, CampoTestuale.NomeTabella, Ridictonario.Item("gguidfile").ToString, False, Errore)

                If IsNothing(File) And Errore.CodiceErrore <> "E000" Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If

                Dim ImgMem As Image
                Dim ImgStream As MemoryStream

                ImgStream = New MemoryStream(File)
                ' ImgStream is left open, since an Image created by Image.FromStream needs its
                ' stream for as long as the image is used.
                ImgMem = Image.FromStream(ImgStream)

                ' The image is stored under the descriptor's own gguidfile and nomefile. If
                ' storing fails, the row is not changed.
                If Not DB.InserisciFile(NT.Sistema, CampoTestuale.NomeTabella, Ridictonario.Item("gguidfile").ToString, Ridictonario.Item("nomefile").ToString, ImgMem, CTEMPFile.TipoFile.Immagine, Errore) Then
                    FM.VisualizzaErrore(Errore.MessaggioErrore)
                    Exit Sub
                End If

                Tabella = Vista.Tag
                Dim ImgThumb As Image
                Dim ImgThumbStream As MemoryStream

                ' The thumbnail is rebuilt at 120 by 120 as in CARICAIM and written to thumb_, and
                ' the row is flagged through NN.
                ImgThumb = NT.ScalaImmagine(ImgMem, 120, 120)
                ImgThumbStream = New MemoryStream
                ImgThumb.Save(ImgThumbStream, NT.TipoImmagine(ImgThumb))

                Riga.Item("thumb_" & CampoTestuale.NomeCampo) = ImgThumbStream.ToArray
                Riga.Item("NN") = True

                ' As in SCARICAFILESI, the entry is added only when not already pending, but here
                ' it also records the row's gguid in GGUIDRiga.
                If Not Tabella.ElencoTEMPFile.ContainsKey(Ridictonario.Item("gguidfile").ToString) Then
                    Dim TEMPFile As CDati.CTEMPFile = New CDati.CTEMPFile

                    TEMPFile.NomeFileIniziale = Ridictonario.Item("nomefile").ToString
                    TEMPFile.Tipo = CTEMPFile.TipoFile.Immagine

                    TEMPFile.GGUIDCampo = CampoTestuale.GGUID
                    TEMPFile.GGUIDRif = Ridictonario.Item("gguidfile").ToString


                    TEMPFile.GGUIDRiga = Riga.Item("gguid")
                    TEMPFile.Operazione = CTEMPFile.TipoOperazione.Inserimento
                    TEMPFile.GGUIDRifOLD = ""

                    TEMPFile.NomeCampo = CampoTestuale.NomeCampo

                    TEMPFile.NomeTabella = CampoTestuale.NomeTabella

                    TEMPFile.File = ImgMem
                    TEMPFile.Thumb = ImgThumb
                    Tabella.ElencoTEMPFile.Add(TEMPFile.GGUIDRif, TEMPFile)

                End If
                Vista.RefreshRow(Vista.FocusedRowHandle)

                ' The downloaded image is shown in FImmagine, the same viewer EDITAIM uses.
                Dim f As New FImmagine

                f.PictureEdit1.Image = ImgMem
                f.ShowDialog()
                f.Dispose()

        End Select

    End Sub

End Class
