' Scales images into a fixed-size canvas without distorting them, picks a format to save them in,
' writes rewind packages and their JSON register to disk, and installs zip packages.
' InstallaFilePacchetto empties the temp folder, checks every zip entry stays inside it, extracts
' the archive and reads estrazione.txt. It then sends data packages to
' CSincro.InstallaPacchettoDati and template packages to the FStart dialog, and installs anything
' else as an update package. After an update, CaricaFileDaPacchetto loads the extracted files from
' the same temp folder into the database and rebuilds thumbnails with ScalaImmagine and
' TipoImmagine. SalvaPacchettoRewind then records the undo package. Each public routine that takes
' a CErrore resets it first, and on failure fills it with a code and the exception message.
Imports System.IO
Imports DevExpress.XtraEditors
Imports LAYOUTITEMEMUMODIFY
Imports Newtonsoft
Imports DevExpress.XtraCharts
Imports DevExpress.XtraReports.UI
Imports NCalc
Imports HDI
Imports System.Drawing.Drawing2D
Imports System.Data.OleDb
Imports FastColoredTextBoxNS
Imports DevExpress.XtraGauges.Core.Model
Imports DevExpress.XtraGauges.Core.Base
Imports DevExpress.XtraGauges.Win
Imports DevExpress.Charts.Native
Imports DevExpress.Pdf.Native.BouncyCastle.Asn1.Cms
Imports DevExpress.Diagram.Core
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.CodeParser
Imports DevExpress.XtraPrinting
Imports DevExpress.Pdf.Native.BouncyCastle.Asn1.X509
Imports System.Data.SqlTypes
Imports MoonSharp.Interpreter.Interop

Friend Partial Class CPocketSell


    Public MailEsterna As IMailE

    'se è azzerato non metto suffisso alle colonne delle righe dei blocchi, diversamente metto quello che c'è salvato
    Public Sistema As CSistema
    Public CNMCP As OleDbConnection
    Public CNPRINTER As OleDbConnection


    'variabili per le connessioni a più sistemi

    Public Property SINCRONIZZO As Boolean
        Get
            Return _SINCRONIZZO
        End Get
        Set(value As Boolean)
            _SINCRONIZZO = value
        End Set
    End Property

    ''' <summary>
    ''' Copies the image into a Bitmap, which is disposed once the call returns, and hands the copy
    ''' to the Bitmap overload. The result is a separate bitmap that the caller owns.
    ''' </summary>
    Public Function ScalaImmagine(ImmagineIniziale As Image, Larghezza As Integer, Altezza As Integer, Optional SfondoBianco As Boolean = False) As Bitmap

        Using Img As New Bitmap(ImmagineIniziale)

            ' The Bitmap overload takes height before width, so the arguments are swapped here on
            ' purpose; passing them in this method's order would transpose the canvas.
            ScalaImmagine = ScalaImmagine(Img, Altezza, Larghezza, SfondoBianco)

        End Using

    End Function

    ''' <summary>
    ''' Fits the whole source inside a TargetWidth x TargetHeight canvas and keeps its proportions.
    ''' The unused strip is split evenly on both sides and left transparent, or painted white when
    ''' SfondoBianco is set.
    ''' </summary>
    Public Function ScalaImmagine(ImmagineIniziale As Bitmap, TargetHeight As Integer, TargetWidth As Integer, Optional SfondoBianco As Boolean = False) As Bitmap

        Dim target As Image


        'generiamo un bitmap che abbia le nostre dimensioni
        If Not SfondoBianco Then
            ' A new 32bpp ARGB bitmap starts fully transparent, so the margins around the drawn
            ' image stay transparent.
            target = New Bitmap(TargetWidth, TargetHeight, Imaging.PixelFormat.Format32bppArgb)
        Else
            ' This bitmap is filled with white by the Clear call in the drawing block below, so
            ' the margins come out white instead of transparent.
            target = New Bitmap(TargetWidth, TargetHeight)
        End If


        'creiamo un oggetto Graphics partendo dal nostro oggetto Image
        'per disegnare sulla nostra bitmap abbiamo bisogno di questo oggetto
        'l'utilizzo di using non è obbligatorio, serve per assicurare il free delle risorse non gestite
        'inoltre l'oggetto Graphics va tenuto stretto fin quando il bitmap "target" è disponibile (altrimenti GDI+ va in exception..). Quindi la riduzione e il salvataggio vanno fatti tutto all'interno di (using) 


        'il ramo dell'aspect ratio può essere tralasciato se non ti serve di mantenere le proporzioni
        'alla fine delle fine basta cambiare i parametri si source e destination in DrawImage

        Dim dblTargetImageRatio As Double = Convert.ToDouble(ImmagineIniziale.Width) / Convert.ToDouble(ImmagineIniziale.Height)
        ' The two ratios decide which side of the canvas the image fills completely. If the source
        ' has the wider ratio it fills the width; otherwise it fills the height.
        Dim dblTargetCanvasRatio As Double = Convert.ToDouble(target.Width) / Convert.ToDouble(target.Height)

        Dim aX, aY, aWidth, aHeight As Int32
        aX = 0
        aY = 0
        aWidth = target.Width
        aHeight = target.Height


        ' Example: a 400x200 source (ratio 2) on a 120x120 canvas (ratio 1) takes the Else branch.
        ' aHeight = floor(0.5*120) = 60 and aY = floor((120-60)/2) = 30, so the image is drawn at
        ' 0,30 with size 120x60.
        If Not dblTargetCanvasRatio = dblTargetImageRatio Then
            If dblTargetCanvasRatio > dblTargetImageRatio Then
                'metto quello piccolo a grande base
                aWidth = Convert.ToInt32(Math.Floor(dblTargetImageRatio * aHeight))
                ' Centres the narrower image horizontally. A 200x400 source on a 120x120 canvas
                ' gives aWidth 60 and aX 30.
                aX = Convert.ToInt32(Math.Floor((target.Width - aWidth) / 2.0))
            Else
                'metto quello piccolo a grande altezza
                aHeight = Convert.ToInt32(Math.Floor((1.0 / dblTargetImageRatio) * aWidth))
                ' The odd leftover pixel goes to the bottom margin because of Floor. For example,
                ' a height of 61 on a 120 canvas gives aY 29, leaving 30 pixels below.
                aY = Convert.ToInt32(Math.Floor((target.Height - aHeight) / 2.0))
            End If
        End If


        'settando la qualità allo standard e abbassando il fattore di scala tra Img ed oggetto gfx
        'il risultato diventa ottimo


        Using gfx As Graphics = graphics.FromImage(target)
            With gfx
                If SfondoBianco Then
                    .Clear(Color.White)
                End If
                .CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
                .InterpolationMode = InterpolationMode.HighQualityBicubic
                .PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
                .SmoothingMode = SmoothingMode.AntiAlias
                .CompositingMode = CompositingMode.SourceOver
                ' DrawImage with a destination rectangle scales the whole source into aWidth x
                ' aHeight at aX,aY, so the high-quality settings above decide how it is resampled.
                .DrawImage(ImmagineIniziale, aX, aY, aWidth, aHeight)
            End With
        End Using


        ' The Graphics object has already been disposed, but the bitmap it drew on stays valid and
        ' is returned to the caller.
        ScalaImmagine = target


    End Function

    ''' <summary>
    ''' Maps the image's RawFormat to a format for saving. A MemoryBmp (an in-memory bitmap, such as
    ''' one built by ScalaImmagine) becomes PNG when it is 32bpp ARGB, which keeps its alpha
    ''' channel, and JPEG otherwise. Any format not listed here also falls back to JPEG.
    ''' </summary>
    Public Function TipoImmagine(Immagine As Image) As Imaging.ImageFormat
        Dim TipoImg As Imaging.ImageFormat

        If Imaging.ImageFormat.Jpeg.Equals(Immagine.RawFormat) Then
            TipoImg = Imaging.ImageFormat.Jpeg
        ElseIf Imaging.ImageFormat.Gif.Equals(Immagine.RawFormat) Then
            TipoImg = Imaging.ImageFormat.Gif
        ElseIf Imaging.ImageFormat.Tiff.Equals(Immagine.RawFormat) Then
            TipoImg = Imaging.ImageFormat.Tiff
        ElseIf Imaging.ImageFormat.Png.Equals(Immagine.RawFormat) Then
            TipoImg = Imaging.ImageFormat.Png
        ElseIf Imaging.ImageFormat.Bmp.Equals(Immagine.RawFormat) Then
            TipoImg = Imaging.ImageFormat.Bmp
        ElseIf Imaging.ImageFormat.MemoryBmp.Equals(Immagine.RawFormat) Then
            If (Immagine.PixelFormat = Imaging.PixelFormat.Format32bppArgb) Then
                TipoImg = Imaging.ImageFormat.Png
            Else
                TipoImg = Imaging.ImageFormat.Jpeg
            End If
        Else
            TipoImg = Imaging.ImageFormat.Jpeg
        End If

        Return TipoImg
    End Function


    ''' <summary>
    ''' Snapshots the so_fields rows for one table and field before they change, and stores them as
    ''' a rewind package with a "fields" list holding one column-name-to-value dictionary per row.
    ''' If no row matches, an empty list is still saved. Any exception is swallowed, so a failed
    ''' snapshot never stops the caller.
    ''' </summary>
    Public Sub SalvaPreAntipacchettoCampo(Sistema As CSistema, Campo As CDati.CCampo)
        Try

            Dim PacchettoRewind As New Dictionary(Of String, Object)
            PacchettoRewind.Add("fields", New List(Of Object))

            ' Single quotes in the table and field names are doubled so the values stay inside the
            ' SQL string literals.
            Dim TabellaAttributoModificato As DataTable = Sistema.Tabella("SELECT * FROM so_fields where tablename='" & Replace(Campo.NomeTabella, "'", "''") & "' and fieldname='" & Replace(Campo.NomeCampo, "'", "''") & "'")

            For Each RAtt As DataRow In TabellaAttributoModificato.Rows


                Dim PacchettoCampo As New Dictionary(Of String, Object)

                For Each Colonna As DataColumn In TabellaAttributoModificato.Columns
                    ' Every column of the row is copied under its own name, with the value passed
                    ' through ControllaNull, so the package can later restore the row as it was.
                    PacchettoCampo.Add(Colonna.ColumnName, MMain.DB.ControllaNull(Colonna, RAtt(Colonna.ColumnName)))
                Next
                PacchettoRewind("fields").Add(PacchettoCampo)
            Next

            ' The outcome goes into MMain.Errore, and the Boolean result is not checked here.
            MMain.NT.SalvaPacchettoRewind(Sistema, PacchettoRewind, TR("MODIFYFIELD2") & " (" & Campo.NomeTabella & "-" & Campo.NomeCampo & ")", MMain.Errore)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes the package to &lt;PercorsoRewind&gt;&lt;NomeSistema&gt;\&lt;NTID&gt;.zenrerex and then
    ''' appends TID, DES and NF to register.json in the same folder. The package is written first so
    ''' the register never lists an unsaved file. If the register step fails, the package file stays
    ''' without an entry. PercorsoRewind must end with a separator, because the database name is
    ''' appended directly.
    ''' </summary>
    Public Function SalvaPacchettoRewind(Sistema As CSistema, Pacchetto As Dictionary(Of String, Object), Descrizione As String, ByRef errore As CErrore) As Boolean
        Dim pCorrente As String

        errore.Reset()

        Try

            If Not IO.Directory.Exists(PercorsoRewind & Sistema.NomeSistema) Then
                IO.Directory.CreateDirectory(PercorsoRewind & Sistema.NomeSistema)
            End If

            ' The package file is named after the current NTID, and the same path is stored as NF
            ' in the register entry.
            pCorrente = PercorsoRewind & Sistema.NomeSistema & "\" & MMain.NT.NTID.ToString & ".zenrerex"

            If Not SalvaPacchetto(pCorrente, Pacchetto, errore, Nothing) Then

                Return False

            End If

            Dim DatiRegister As List(Of Object)

            If IO.File.Exists(PercorsoRewind & Sistema.NomeSistema & "\register.json") Then

                ' An existing register is read back as a list, so earlier entries are kept and the
                ' new one is appended at the end, in save order.
                DatiRegister = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Object))(IO.File.ReadAllText(PercorsoRewind & Sistema.NomeSistema & "\register.json"))

            Else

                DatiRegister = New List(Of Object)

            End If

            Dim riga As New Dictionary(Of String, Object)

            riga.Add("TID", MMain.NT.NTID)
            riga.Add("DES", Descrizione)
            riga.Add("NF", pCorrente)

            DatiRegister.Add(riga)

            Dim ser As String = Newtonsoft.Json.JsonConvert.SerializeObject(DatiRegister)

            ' The whole register is rewritten on every save, not appended to.
            IO.File.WriteAllText(PercorsoRewind & Sistema.NomeSistema & "\register.json", ser)

            Return True

        Catch ex As Exception
            ' Any failure in directory creation, package writing or register handling ends here
            ' with a code and the exception message.
            errore.CodiceErrore = "E365D"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Loads the files listed in the package's "file" array from the temp folder into the database,
    ''' then rebuilds 120x120 thumbnails for the image columns of every table that received an
    ''' image. The first failed insert stops the process and returns False. A thumbnail failure only
    ''' skips that row.
    ''' </summary>
    Public Function CaricaFileDaPacchetto(Settaggi As CSettaggi, Sistema As CSistema, Lista As Newtonsoft.Json.Linq.JArray, errore As CErrore) As Boolean
        errore.Reset()


        Try

            'carichiamo file che erano presenti nel template
            Dim ListaFiles As String() = IO.Directory.GetFiles(PercorsoTemp)
            ' Indexes the extracted files by the NomeFile part of SmontaPercorso, mapped to the
            ' full file name. If two files share that key, the first one found wins.
            Dim ElencoCompleto As New Dictionary(Of String, String)

            For Each Fl As String In ListaFiles

                Dim tmp As DatPercorsoFile = SmontaPercorso(Fl)

                If Not ElencoCompleto.ContainsKey(tmp.NomeFile) Then
                    ElencoCompleto.Add(tmp.NomeFile, tmp.NomeFileCompleto)
                End If

            Next

            Dim ListaTabelleAggiornate As New List(Of String)
            Dim ListaGuidFileAggiornate As New List(Of String)

            For Each el As Newtonsoft.Json.Linq.JObject In Lista

                ' A list entry is used only when a temp file carries its gguidrif as name. Entries
                ' without a matching file are skipped silently.
                If ElencoCompleto.ContainsKey(el("gguidrif").ToString) Then
                    If IO.File.Exists(PercorsoTemp & ElencoCompleto(el("gguidrif").ToString)) Then
                        Dim bytes As Byte() = System.IO.File.ReadAllBytes(PercorsoTemp & ElencoCompleto(el("gguidrif").ToString))

                        ' Type 1 entries are decoded as images and inserted through the Image
                        ' overload. All other types are inserted as raw bytes, and their tables do
                        ' not trigger thumbnail rebuilding.
                        If CInt(el("type")) = 1 Then
                            Dim Img As Image = Image.FromStream(New MemoryStream(bytes))

                            If Not DB.InserisciFile(Sistema, el("tablename").ToString, el("gguidrif").ToString, el("filename").ToString, Img, CInt(el("type")), errore) Then

                                Return False

                            Else
                                ' Each table is recorded once, even if many images went into it,
                                ' so the thumbnail pass scans it a single time.
                                If Not ListaTabelleAggiornate.Contains(el("tablename").ToString) Then
                                    ListaTabelleAggiornate.Add(el("tablename").ToString)
                                End If
                                ListaGuidFileAggiornate.Add(el("gguidrif").ToString)
                            End If
                        Else
                            If Not DB.InserisciFile(Sistema, el("tablename").ToString, el("gguidrif").ToString, el("filename").ToString, bytes, CInt(el("type")), errore) Then

                                Return False

                            End If
                        End If

                    End If
                End If
            Next

            'qui carichiamo file di immagine che erano presenti nei template
            If ListaTabelleAggiornate.Count > 0 Then

                ' Keys have the form table|column, and the value tells what kind of column it is.
                ' Only columns whose kind is not plain File get thumbnails.
                Dim ListaImmagini As Dictionary(Of String, CDati.TipoCampo) = MMain.NT.Sistema.ElencoCampiFileImmagini

                ' Loops over a copy of the keys, so the loop does not depend on the live key
                ' collection.
                For Each Imm As String In New List(Of String)(ListaImmagini.Keys)

                    If Not ListaImmagini(Imm) = CDati.TipoCampo.File Then

                        Dim el As String() = Split(Imm, "|")
                        If ListaTabelleAggiornate.Contains(el(0)) Then

                            ' Reads only rows with eli=0, in IND order, taking the row gguid and
                            ' the image column.
                            Dim tabImg As DataTable = MMain.NT.Sistema.Tabella("SELECT gguid," & el(1) & " FROM " & el(0) & " WHERE eli=0 ORDER BY IND")

                            For Each RigaImg As DataRow In tabImg.Rows

                                ' Rows with an empty image column have no file to thumbnail and
                                ' are skipped.
                                If Not RigaImg(el(1)).ToString = "" Then


                                    Try
                                        ' The column holds a JSON object, and its trimmed
                                        ' gguidfile value is the id used to fetch the stored file.
                                        Dim id As String = Trim(Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(RigaImg(el(1)))("gguidfile"))

                                        Dim Immaginebyte As Byte() = DB.RecuperaFile(Sistema, el(0), id)

                                        If Not IsNothing(Immaginebyte) Then
                                            ' Both images are decoded from the same stream. The
                                            ' one built with New Bitmap is the one that gets
                                            ' scaled.
                                            Using ms As New IO.MemoryStream(Immaginebyte), img1 As Image = Image.FromStream(ms), img As Image = New Bitmap(ms)

                                            ' Letterboxes the image into a 120x120 canvas with a
                                            ' transparent margin.
                                            Using NewImg As Image = ScalaImmagine(img, 120, 120)

                                            Using MemImg As New IO.MemoryStream()

                                            ' The scaled bitmap is in-memory and 32bpp ARGB, so
                                            ' TipoImmagine picks PNG and the transparent margins
                                            ' survive.
                                            NewImg.Save(MemImg, TipoImmagine(NewImg))

                                            ' The thumbnail goes into the column named thumb_ plus
                                            ' the image column, on the row with the same gguid.
                                            Dim sql As String = "UPDATE " & el(0) & " SET thumb_" & el(1) & "=@immagine WHERE GGUID='" & Replace(RigaImg("gguid").ToString, "'", "''") & "'"

                                            Using SqlImg As New OleDbCommand(sql, Sistema.CN)

                                            Dim img2 As Byte() = MemImg.ToArray

                                            ' The bytes are bound as a binary parameter, not
                                            ' concatenated into the SQL text.
                                            Dim ParImg As New OleDbParameter("@immagine", SqlDbType.Image)
                                            ParImg.Value = img2
                                            SqlImg.Parameters.Add(ParImg)

                                            SqlImg.ExecuteNonQuery()

                                            End Using
                                            End Using
                                            End Using
                                            End Using

                                        End If

                                    Catch ex As Exception

                                    End Try

                                End If

                            Next

                        End If

                    End If

                Next


            End If

        Catch ex As Exception
            ' Covers failures outside the per-row thumbnail block, such as reading the temp folder
            ' or a file.
            errore.CodiceErrore = "E365DD"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        ' True is also returned when no list entry matched a file.
        Return True

    End Function

    ''' <summary>
    ''' Installs a package file. It extracts the zip into the temp folder, reads estrazione.txt as a
    ''' dictionary and picks one of three paths: data import, template or application update. Each
    ''' path returns its own result, and the update path also refreshes settings, table caches and
    ''' the open pages.
    ''' </summary>
    Public Function InstallaFilePacchetto(Settaggi As CSettaggi, Sistema As CSistema, PercorsoFile As String, ByRef errore As CErrore) As Boolean

        errore.Reset()

        Try
            'recuperiamo i dati di percorso
            Dim PercorsoScomposto As DatPercorsoFile = SmontaPercorso(PercorsoFile)


            'Creiamo la strutture dati che conterrà il pacchetto allo stato JSON
            Dim Stringa As Newtonsoft.Json.Linq.JToken
            Dim PacchettoImportazione As New Dictionary(Of String, Object)


            ' Emptying the temp folder first keeps files from an earlier package from being
            ' matched by CaricaFileDaPacchetto.
            MMain.NT.SvuotaTEMP()
            ' Apre il file all'interno dello ZIP.
            Using zip1 As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(PercorsoFile)

                ' Estrae tutti i file presenti nell'archivio
                For Each Voce As Ionic.Zip.ZipEntry In zip1.Entries
                    ' Every entry name is checked before anything is written. One entry that
                    ' resolves outside the temp folder aborts the whole extraction.
                    If Not VoceZipInterna(PercorsoTemp, Voce.FileName) Then
                        Throw New IO.IOException("invalid entry name: " & Voce.FileName)
                    End If
                Next
                zip1.ExtractAll(PercorsoTemp)

            End Using

            Try
                'recuperiamo il pacchetto
                PacchettoImportazione = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(IO.File.ReadAllText(PercorsoTemp & "estrazione.txt"))
            Catch ex As Exception
                errore.CodiceErrore = "E365DA"
                errore.MessaggioErrore = ex.Message

                Return False
            End Try

            ' Deserializing the JSON literal null gives Nothing rather than an exception, so that
            ' case is checked separately.
            If IsNothing(PacchettoImportazione) Then
                errore.CodiceErrore = "E365DE"
                errore.MessaggioErrore = "error packet"
                Return False
            End If

            'verifiche preventive sul pacchetto
            'Tipo 0 pacchetto di dati , 1 template , 2 aggiornamento application

            Dim TipoPacchetto As Integer = 2

            If PacchettoImportazione.ContainsKey("data") Then
                Dim PacchettoDati As Newtonsoft.Json.Linq.JObject = CType(PacchettoImportazione("data"), Newtonsoft.Json.Linq.JObject)
                ' The flag is read only when the "data" object actually contains TEMPLATE, so
                ' older packages without it are not rejected.
                If PacchettoDati.TryGetValue("TEMPLATE", Stringa) Then
                    If CInt(PacchettoDati("TEMPLATE")) = 1 Then
                        TipoPacchetto = 1
                    End If
                End If
            End If

            ' import_data wins over the template flag, because this branch returns before the type
            ' is looked at again. The seed check must pass first.
            If PacchettoImportazione.ContainsKey("import_data") Then
                'verifichiamo che il pacchetto sia retrocompatibile con la versione attuale di ixrirex
                If Not ControllaSeme(Sistema, PacchettoImportazione("seed").ToString, errore) Then
                    Return False
                End If

                'caso di dati aggiuntivi
                TipoPacchetto = 0

                Dim sincro2 As New CSincro
                'installiamo i file contenuti nel pacchetto

                If Not sincro2.InstallaPacchettoDati(Settaggi, Sistema, PacchettoImportazione, errore) Then

                    Return False

                End If

                Return True

            End If

            If TipoPacchetto = 1 Then



                ' Template packages are handed to the start dialog, which gets the file path and
                ' the mode for adding a template from a file.
                Dim start As New FStart
                start.FileTemplate = PercorsoFile
                start.Storia = FStart.TipoStoria.AggiungiTemplateDAFile

                start.ShowDialog()


                ' NuovoDatabase is read after the dialog closes and is later passed to
                ' ApriDatabase.
                Dim NuovoDB As Boolean = start.NuovoDatabase
                If Not IsNothing(FM.PaginaOpzioni) Then
                    ' The options page is open, so its database list is reloaded to show the
                    ' database the dialog may have added.
                    If Not FM.PaginaOpzioni.CEditorDataBase1.CaricaDataBase(errore) Then
                        FM.VisualizzaErrore(errore.MessaggioErrore)
                    End If
                End If

                ' SSistema is set only when the dialog produced a system. The user may still
                ' decline to switch to it.
                If Not IsNothing(start.SSistema) Then
                    If NT.CBOX(NT.TR("OPENDATABASE"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.No Then
                        Return False
                    End If

                    For Each pagina As DevExpress.XtraTab.XtraTabPage In FM.ContenitoreTAB.TabPages
                        If TypeOf pagina.Controls(0) Is CDashBoard Then
                            ' Open dashboards are saved before the current connection is closed,
                            ' so their layout is not lost when the other database opens.
                            DirectCast(pagina.Controls(0), CDashBoard).SalvaDashBoard(Sistema.NomeUtente, True)
                        End If
                    Next


                    Sistema.SalvaSettaggiSO(errore)
                    Sistema.SalvaSettaggi(errore)

                    ' Settings are saved first because they go through this connection, which is
                    ' closed here before the other database opens.
                    Sistema.CN.Close()

                    FM.ApriDatabase(start.SSistema.NomeSistema, MMain.NT.AccountAttuale, NuovoDB)

                    Sistema = start.SSistema

                End If
                Return True


            ElseIf TipoPacchetto = 2 Then


                'verifichiamo che seed sia compatibile con le versioni del sistema attuale
                If Not NT.ControllaSuperSeme(PacchettoImportazione, errore) Then
                    'non sono istallabili pacchetti con super seme maggiore
                    errore.CodiceErrore = "E365E"
                    errore.MessaggioErrore = NT.TR("PACKNOCOMPATIBLE")
                    Return False
                End If

                ' On a cloud system the package's user list is dropped before installation.
                If NT.Sistema.Cloud AndAlso PacchettoImportazione.ContainsKey("users") Then
                    PacchettoImportazione.Remove("users")
                End If

                Dim ncmd As Integer
                Dim ncmd2 As Integer

                If PacchettoImportazione.ContainsKey("tables") Then
                    ncmd = CType(PacchettoImportazione("tables"), Newtonsoft.Json.Linq.JArray).Count
                End If

                If PacchettoImportazione.ContainsKey("fields") Then
                    ncmd2 = CType(PacchettoImportazione("fields"), Newtonsoft.Json.Linq.JArray).Count
                End If

                ' The user can still cancel here, before any change is made.
                If NT.CBOX(NT.TR("ALLERTPACKET"), FMessaggio.TipoPulsanti.SINO, FMessaggio.TipoIcona.Domanda) = FMessaggio.TipoMessaggio.No Then
                    Return False
                End If

                FM.VisualizzaWarning(NT.TR("INSTALLPACK"))


                Dim sincro As New CSincro

                If Not sincro.InstallaPacchetto(Settaggi, Sistema, True, PacchettoImportazione, False, True, False, False, errore, FM.NavButton2, FM.TileNavPane1, True) Then

                    Return False

                End If

                ' Runs after the package install and uses the files already extracted to the temp
                ' folder. A failure here returns False before settings are saved.
                If PacchettoImportazione.ContainsKey("file") Then
                    If Not CaricaFileDaPacchetto(Settaggi, Sistema, CType(PacchettoImportazione("file"), Newtonsoft.Json.Linq.JArray), errore) Then

                        Return False


                    End If
                End If

                'salviamo antipacchetto
                If sincro.AntiPacchettoCreato Then
                    ' The undo package is written only when CSincro built one. It is described
                    ' with the package file name, and its result is not checked.
                    NT.SalvaPacchettoRewind(Sistema, sincro.AntiPacchetto, NT.TR("PACKAGE") & " (" & PercorsoScomposto.NomeFile & ")", errore)
                End If


                If Not Sistema.SalvaSettaggi(errore) Then

                    Return False

                End If

                If Not Sistema.SalvaSettaggiSO(errore) Then

                    Return False
                End If

                Sistema.RicaricaUtenteCorrente(errore)
                Sistema.ProcedureInizio(NT.SuperU, errore)

                ' The table cache is cleared and loaded again so it reflects the tables the
                ' package may have added or changed.
                DB.ElencoTabelleDB.Clear()
                DB.CaricaTabelleBase(NT.Sistema, errore)

                Dim AggiornaMenu As Boolean = False
                Dim ListaTabelleAggiornate As New List(Of String)

                ' Collects the tables that need refreshing, starting with those that received
                ' files.
                If PacchettoImportazione.ContainsKey("file") Then
                    For Each el As Newtonsoft.Json.Linq.JObject In CType(PacchettoImportazione("file"), Newtonsoft.Json.Linq.JArray)
                        If Not ListaTabelleAggiornate.Contains(el("tablename").ToString) Then
                            ListaTabelleAggiornate.Add(el("tablename").ToString)
                        End If
                    Next
                End If

                ' The same test runs over updated, new and deleted records: a change to so_forms
                ' forces a menu rebuild, and every table without the so_ prefix is added once to
                ' the refresh list.
                For Each el As List(Of String) In sincro.ListaAggiornamentiDati
                    If el(0) = "so_forms" Then
                        AggiornaMenu = True
                    End If
                    ' Mid(…, 1, 3) takes the first three characters, so system tables starting
                    ' with so_ are left out of the refresh list.
                    If Not Mid(el(0), 1, 3) = "so_" Then
                        If Not ListaTabelleAggiornate.Contains(el(0)) Then
                            ListaTabelleAggiornate.Add(el(0))
                        End If
                    End If
                Next
                For Each el As List(Of String) In sincro.ListaNuoviDati
                    If el(0) = "so_forms" Then
                        AggiornaMenu = True
                    End If
                    If Not Mid(el(0), 1, 3) = "so_" Then
                        If Not ListaTabelleAggiornate.Contains(el(0)) Then
                            ListaTabelleAggiornate.Add(el(0))
                        End If
                    End If
                Next
                For Each el As List(Of String) In sincro.ListaEliminatiDati
                    If el(0) = "so_forms" Then
                        AggiornaMenu = True
                    End If
                    If Not Mid(el(0), 1, 3) = "so_" Then
                        If Not ListaTabelleAggiornate.Contains(el(0)) Then
                            ListaTabelleAggiornate.Add(el(0))
                        End If
                    End If
                Next


                ' Rebuilding the menu covers every page, so the refresh of each table and of the
                ' option and report pages runs only when so_forms did not change.
                If AggiornaMenu Then
                    FM.GeneraMenu(True, errore)
                Else
                    For Each el As String In ListaTabelleAggiornate
                        FM.ForzaAggiornaAnagrafica(el, errore)
                    Next


                    If Not IsNothing(FM.PaginaOpzioni) Then
                        FM.PaginaOpzioni.CaricaOpzioni(errore)
                    End If

                    If Not IsNothing(FM.PaginaReport) Then
                        FM.PaginaReport.CaricaReport(errore)
                    End If

                End If

                Return True

            End If

            Return True

        Catch ex As Exception
            errore.CodiceErrore = "E365D"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Returns True only when the entry, resolved against Base, stays inside it. Example: with base
    ''' C:\tmp, "a/b.txt" resolves to C:\tmp\a\b.txt and passes, while "../x.txt" resolves to
    ''' C:\x.txt and fails. An empty Base means the current folder.
    ''' </summary>
    Private Function VoceZipInterna(Base As String, NomeVoce As String) As Boolean
        Dim Radice As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(Base), ".", Base))
        If Not Radice.EndsWith(IO.Path.DirectorySeparatorChar.ToString) Then
            ' The trailing separator stops a sibling folder such as C:\tmp2 from passing the
            ' prefix test for C:\tmp.
            Radice &= IO.Path.DirectorySeparatorChar
        End If
        ' Forward slashes are turned into the platform separator before GetFullPath removes any .
        ' and .. segments.
        Dim Destinazione As String = IO.Path.GetFullPath(IO.Path.Combine(Radice, NomeVoce.Replace("/"c, IO.Path.DirectorySeparatorChar)))
        ' The comparison ignores case, matching how Windows compares paths.
        Return Destinazione.StartsWith(Radice, StringComparison.OrdinalIgnoreCase)
    End Function


End Class
