' Builds one DevExpress grid column from a field description, adds it to a GridView and attaches a
' cell editor chosen by the field's type. The column first gets its binding name, caption,
' tooltip, width, position and colours, and is added to the view. A Select Case then picks the
' editor. Most branches first search the grid's shared RepositoryItems for an editor of the same
' class with an identifying Tag string and reuse it; otherwise they build one, register it and
' wire its events to ControlloTabella handlers when a table control is given. State shared across
' calls includes the RepositoryItems collection, the keyed images in FM.ElencoImmagini, and the
' BoxAlbero, BoxData and SottoTabelle dictionaries. Failures come back through errore, with
' Nothing as the return value.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors.TextEdit
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraEditors.Controls
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports DevExpress.XtraEditors.CheckedComboBoxEdit
Imports DevExpress.XtraPrinting

Imports DevExpress.XtraReports.UI
Imports System.Drawing.Printing
Imports DevExpress.XtraEditors.Container
Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Columns

Imports Ionic.Zip

Imports DevExpress.Office.Utils
Imports DevExpress.XtraGrid.Menu
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.Utils.DragDrop
Imports System.ComponentModel


Partial Friend Class CDati

    ''' <summary>
    ''' Returns the configured GridColumn, which is already in VistaGriglia.Columns, or Nothing when
    ''' an exception is caught or the field type has no branch. Callers need to check both the
    ''' return value and errore. Editabile sets the column's AllowEdit and, for several types, the
    ''' text-entry style of a newly created editor. ControlloTabella may be Nothing; its editors
    ''' then get no table-level handlers. ImpilaColonne switches positioning from
    ''' Campo.IndiceColonna to appending after the existing columns.
    ''' </summary>
    Public Function AggiungiColonnaGriglia(ByVal Sistema As CSistema, ByVal VistaGriglia As GridView, ByVal ControlloTabella As CTabella, ByVal Campo As CDati.CCampo, ByVal Editabile As Boolean, ByRef errore As CPocketSell.CErrore, Optional ByVal ImpilaColonne As Boolean = False) As GridColumn
        ' Clearing errore first means a message left by an earlier call does not leak into this
        ' one. Afterwards only the catch block, the Case Else branch and the list loads that
        ' receive errore write into it.
        errore.Reset()
        Try

            Dim ColonnaGrigliaAggiunta As New GridColumn
            ' Both names are lowercased before any use because they feed the FieldName, the
            ' tooltip, the image keys and the per-table editor tags. Mixed casing would otherwise
            ' produce separate keys and duplicate editors. For example, table "Ordini" and field
            ' "Stato" become "ordini" and "stato".
            Campo.NomeTabella = LCase(Campo.NomeTabella)
            Campo.NomeCampo = LCase(Campo.NomeCampo)

            ' The caption comes from EtichettaCampo2. The tooltip shows the lowercase field name
            ' in brackets, e.g. "[importo]", the same bracket form the field-list editors further
            ' down offer as items.
            ColonnaGrigliaAggiunta.Caption = Campo.EtichettaCampo2
            ColonnaGrigliaAggiunta.FieldName = Campo.NomeCampo
            ColonnaGrigliaAggiunta.ToolTip = "[" & Campo.NomeCampo & "]"
            ' Image and signature columns bind to a data column named with a "thumb_" prefix, e.g.
            ' "thumb_foto" for field "foto", so the grid's data source has to expose that column.
            ' File columns use "file_" the same way, and every other type binds to the plain
            ' lowercase name.
            If (Campo.TipoCampo = CDati.TipoCampo.Immagine Or Campo.TipoCampo = CDati.TipoCampo.Firma) Then
                ColonnaGrigliaAggiunta.FieldName = "thumb_" & Campo.NomeCampo
            End If

            If (Campo.TipoCampo = CDati.TipoCampo.File) Then ColonnaGrigliaAggiunta.FieldName = "file_" & Campo.NomeCampo

            ' The column's Tag holds what DB.CreaCCampoControllo returns for this field. The tree,
            ' date and sub-table boxes further down get their own Campo from separate calls to the
            ' same method.
            ColonnaGrigliaAggiunta.Tag = DB.CreaCCampoControllo(Campo)
            ColonnaGrigliaAggiunta.Width = Campo.LarghezzaColonna

            ' Header text wraps, so a caption longer than the column Width makes the header taller
            ' instead of being cut off.
            ColonnaGrigliaAggiunta.AppearanceHeader.Options.UseTextOptions = True
            ColonnaGrigliaAggiunta.AppearanceHeader.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap

            ' Without ImpilaColonne the stored IndiceColonna decides the position. With it, the
            ' column goes after the ones already present: Columns.Count is read before the Add
            ' further down, so a view holding 4 columns gives VisibleIndex 4.
            If (Not ImpilaColonne) Then
                ColonnaGrigliaAggiunta.VisibleIndex = Campo.IndiceColonna
            Else
                ColonnaGrigliaAggiunta.VisibleIndex = VistaGriglia.Columns.Count
            End If



            ' The UseForeColor and UseBackColor options have to be on, or the AppearanceCell
            ' colours set next would not override the view's own cell appearance.
            ColonnaGrigliaAggiunta.AppearanceCell.Options.UseForeColor = True
            ColonnaGrigliaAggiunta.AppearanceCell.Options.UseBackColor = True
            ' A "CCS" entry in the field's style is converted to Integer and passed to NT.COLORE
            ' for the cell background; without it the background is NT.ColoreSfondoColonna. A
            ' value that CType cannot convert raises an exception that ends in the E026 catch.
            If Campo.Stile.ContainsKey("CCS") Then


                ColonnaGrigliaAggiunta.AppearanceCell.BackColor = NT.COLORE(CType(Campo.Stile("CCS"), Integer))
            Else
                ColonnaGrigliaAggiunta.AppearanceCell.BackColor = NT.ColoreSfondoColonna
            End If

            ' The "CCT" style entry sets the text colour the same way, falling back to
            ' NT.ColoreTestoColonna when absent.
            If Campo.Stile.ContainsKey("CCT") Then
                ColonnaGrigliaAggiunta.AppearanceCell.ForeColor = NT.COLORE(CType(Campo.Stile("CCT"), Integer))
            Else
                ColonnaGrigliaAggiunta.AppearanceCell.ForeColor = NT.ColoreTestoColonna
            End If

            ' Header text is centred vertically; the WordWrap value set again just after is the
            ' same as the one set earlier.
            ColonnaGrigliaAggiunta.AppearanceHeader.Options.UseTextOptions = True
            ColonnaGrigliaAggiunta.AppearanceHeader.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center

            ColonnaGrigliaAggiunta.AppearanceHeader.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap

            ' AllowEdit starts from Editabile, but several branches below set it to True whatever
            ' Editabile is. Those columns still open their editor, and their button and click
            ' handlers still run, on read-only grids; where those branches build a new button
            ' editor, Editabile instead decides whether text can be typed.
            ColonnaGrigliaAggiunta.OptionsColumn.AllowEdit = Editabile

            ' Read-only columns that still carry the default background switch to the disabled
            ' colour. A column whose "CCS" style maps to a different colour keeps it; one whose
            ' "CCS" maps to exactly NT.ColoreSfondoColonna is treated as default and is recoloured
            ' too.
            If Not Editabile And ColonnaGrigliaAggiunta.AppearanceCell.BackColor = NT.ColoreSfondoColonna Then
                ColonnaGrigliaAggiunta.AppearanceCell.BackColor = NT.ColoreDisattivatoCampo
            End If

            ' The column joins the view here, before the editor is chosen. Every later exit,
            ' including the early Returns, Case Else and the catch, leaves it in
            ' VistaGriglia.Columns.
            VistaGriglia.Columns.Add(ColonnaGrigliaAggiunta)
            ' The sort order is applied once the column belongs to the view.
            ColonnaGrigliaAggiunta.SortOrder = Campo.Ordinamento
            ' Set to True by a lookup loop when an existing repository item of the same class and
            ' Tag is found, so the branch skips building a new one. A reused editor keeps the
            ' settings and handlers from when it was first built. That includes a TextEditStyle
            ' chosen from the first column's Editabile, and ControlloTabella handlers present only
            ' if that first call had a table control.
            Dim RepositoryItemJaggiunto As Boolean = False

            ' Each branch follows the same pattern: scan VistaGriglia.GridControl.RepositoryItems
            ' for a matching editor, reuse it, or create, configure, register and assign a new
            ' one. A few branches (Albero, Data, SottoTabella, LinkImpostazioni) always build a
            ' fresh editor.
            Select Case Campo.TipoCampo
                Case TipoCampo.Nota
                    ' With RowHeight at -1, the grid's automatic row height, notes get an inline
                    ' memo with AutoHeight and wrapping, so rows grow to fit the text. With a
                    ' fixed row height they get a MemoExEdit, which shows the text in a drop-down
                    ' window. The tags "##nota##" and "##notaa##" keep the two variants apart in
                    ' the shared collection.
                    If VistaGriglia.RowHeight = -1 Then

                        RepositoryItemJaggiunto = False


                        ' Looks for an inline memo built earlier for another note column of the
                        ' same grid; only items of type RepositoryItemMemoEdit carrying the
                        ' "##nota##" tag qualify.
                        For Each riga In VistaGriglia.GridControl.RepositoryItems
                            If TypeOf riga Is DevExpress.XtraEditors.Repository.RepositoryItemMemoEdit Then
                                Dim ritmemo As DevExpress.XtraEditors.Repository.RepositoryItemMemoEdit
                                ritmemo = riga
                                If ritmemo.Tag = "##nota##" Then
                                    ColonnaGrigliaAggiunta.ColumnEdit = ritmemo
                                    RepositoryItemJaggiunto = True
                                    Exit For
                                End If
                            End If
                        Next
                        If (Not RepositoryItemJaggiunto) Then
                            ' The memo is built once per grid. DoubleClick and EditValueChanged
                            ' are routed to the table control when one was given, so later note
                            ' columns inherit those handlers through reuse.
                            Dim RepositoryItemMemo As New DevExpress.XtraEditors.Repository.RepositoryItemMemoEdit
                            RepositoryItemMemo.Tag = "##nota##"
                            RepositoryItemMemo.AutoHeight = True
                            RepositoryItemMemo.Appearance.Options.UseTextOptions = True
                            RepositoryItemMemo.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
                            If Not IsNothing(ControlloTabella) Then
                                AddHandler RepositoryItemMemo.DoubleClick, AddressOf ControlloTabella.BottoneMemo
                                AddHandler RepositoryItemMemo.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                            End If

                            ' Registering the memo in RepositoryItems is what lets the lookup
                            ' above find and share it for the next note column of this grid.
                            VistaGriglia.GridControl.RepositoryItems.Add(RepositoryItemMemo)
                            ColonnaGrigliaAggiunta.ColumnEdit = RepositoryItemMemo

                        End If

                        ' Note columns stay editable even when Editabile is False, overriding the
                        ' earlier AllowEdit setting.
                        ColonnaGrigliaAggiunta.OptionsColumn.AllowEdit = True
                    Else
                        RepositoryItemJaggiunto = False


                        For Each riga In VistaGriglia.GridControl.RepositoryItems
                            If TypeOf riga Is DevExpress.XtraEditors.Repository.RepositoryItemMemoExEdit Then
                                Dim ritmemo As DevExpress.XtraEditors.Repository.RepositoryItemMemoExEdit
                                ritmemo = riga
                                If ritmemo.Tag = "##notaa##" Then
                                    ColonnaGrigliaAggiunta.ColumnEdit = ritmemo
                                    RepositoryItemJaggiunto = True
                                    Exit For
                                End If
                            End If
                        Next
                        If (Not RepositoryItemJaggiunto) Then
                            ' The popup variant is created with its icon hidden, auto height and
                            ' wrapped text, and is tagged "##notaa##" for reuse by other
                            ' fixed-height note grids' columns in this control.
                            Dim RepositoryItemMemo As New DevExpress.XtraEditors.Repository.RepositoryItemMemoExEdit
                            RepositoryItemMemo.Tag = "##notaa##"
                            RepositoryItemMemo.ShowIcon = False
                            RepositoryItemMemo.AutoHeight = True
                            RepositoryItemMemo.Appearance.Options.UseTextOptions = True
                            RepositoryItemMemo.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
                            If Not IsNothing(ControlloTabella) Then
                                AddHandler RepositoryItemMemo.DoubleClick, AddressOf ControlloTabella.BottoneMemo
                                AddHandler RepositoryItemMemo.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                            End If

                            VistaGriglia.GridControl.RepositoryItems.Add(RepositoryItemMemo)
                            ColonnaGrigliaAggiunta.ColumnEdit = RepositoryItemMemo

                        End If

                        ColonnaGrigliaAggiunta.OptionsColumn.AllowEdit = True
                    End If


                ' File columns get a button editor shared under "##file##". Its Click always goes
                ' to ClickFile in this class, while DoubleClick and EditValueChanged go to the
                ' table control when present.
                Case TipoCampo.File
                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit Then
                            Dim RepositoryItemButtonEdit As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit = RepositoryItem

                            If RepositoryItemButtonEdit.Tag = "##file##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryItemButtonEdit
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next

                    If Not (RepositoryItemJaggiunto) Then
                        ' Clearing Buttons removes the default button the new editor comes with,
                        ' and DisableTextEditor stops typing. The cell then only reacts to clicks.
                        Dim RepositoryButtonItem As New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
                        RepositoryButtonItem.Buttons.Clear()
                        RepositoryButtonItem.TextEditStyle = TextEditStyles.DisableTextEditor

                        RepositoryButtonItem.Tag = "##file##"
                        AddHandler RepositoryButtonItem.Click, AddressOf ClickFile
                        If Not IsNothing(ControlloTabella) Then
                            AddHandler RepositoryButtonItem.DoubleClick, AddressOf ControlloTabella.BottoneFile
                            AddHandler RepositoryButtonItem.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                        End If

                        VistaGriglia.GridControl.RepositoryItems.Add(RepositoryButtonItem)
                        ColonnaGrigliaAggiunta.ColumnEdit = RepositoryButtonItem


                    End If
                    ColonnaGrigliaAggiunta.OptionsColumn.AllowEdit = True

                ' Signatures and images both use picture editors, but with different tags
                ' ("##firma##" and "##immagine##"), so each kind keeps its own click handlers even
                ' though the lookup tests the same class.
                Case TipoCampo.Firma
                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemPictureEdit Then
                            Dim RepositoryPictureItem As DevExpress.XtraEditors.Repository.RepositoryItemPictureEdit = RepositoryItem
                            If RepositoryPictureItem.Tag = "##firma##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryPictureItem
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not (RepositoryItemJaggiunto) Then
                        Dim RepositoryPictureItem As New DevExpress.XtraEditors.Repository.RepositoryItemPictureEdit
                        RepositoryPictureItem.Tag = "##firma##"
                        ' The context menu is hidden. NullText " " makes an empty cell show blank
                        ' instead of the default null text, and Squeeze shrinks larger images to
                        ' fit the cell while smaller ones keep their size.
                        RepositoryPictureItem.ShowMenu = False

                        RepositoryPictureItem.NullText = " "
                        RepositoryPictureItem.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Squeeze

                        AddHandler RepositoryPictureItem.Click, AddressOf ClickFirma
                        If Not IsNothing(ControlloTabella) Then
                            AddHandler RepositoryPictureItem.DoubleClick, AddressOf ControlloTabella.BottoneFirma
                            AddHandler RepositoryPictureItem.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                        End If

                        VistaGriglia.GridControl.RepositoryItems.Add(RepositoryPictureItem)
                        ColonnaGrigliaAggiunta.ColumnEdit = RepositoryPictureItem

                    End If

                    ColonnaGrigliaAggiunta.OptionsColumn.AllowEdit = True

                ' Image columns mirror the signature branch under the "##immagine##" tag, with
                ' ClickImmagine and BottoneImmagine as handlers.
                Case TipoCampo.Immagine
                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemPictureEdit Then
                            Dim RepositoryPictureItem As DevExpress.XtraEditors.Repository.RepositoryItemPictureEdit = RepositoryItem
                            If RepositoryPictureItem.Tag = "##immagine##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryPictureItem
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not (RepositoryItemJaggiunto) Then
                        Dim RepositoryPictureItem As New DevExpress.XtraEditors.Repository.RepositoryItemPictureEdit
                        RepositoryPictureItem.Tag = "##immagine##"
                        RepositoryPictureItem.ShowMenu = False

                        RepositoryPictureItem.NullText = " "
                        RepositoryPictureItem.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Squeeze


                        AddHandler RepositoryPictureItem.Click, AddressOf ClickImmagine

                        If Not IsNothing(ControlloTabella) Then
                            AddHandler RepositoryPictureItem.DoubleClick, AddressOf ControlloTabella.BottoneImmagine
                            AddHandler RepositoryPictureItem.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                        End If

                        VistaGriglia.GridControl.RepositoryItems.Add(RepositoryPictureItem)
                        ColonnaGrigliaAggiunta.ColumnEdit = RepositoryPictureItem

                    End If

                    ColonnaGrigliaAggiunta.OptionsColumn.AllowEdit = True

                ' Phone columns are always editable and share a button editor under
                ' "##telefono##". Unlike the memo and file editors, no EditValueChanged handler is
                ' wired to the table control here.
                Case TipoCampo.Telefono

                    ColonnaGrigliaAggiunta.OptionsColumn.AllowEdit = True

                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit Then
                            Dim RepositoryButtonItem As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit = RepositoryItem
                            If RepositoryButtonItem.Tag = "##telefono##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryButtonItem
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not (RepositoryItemJaggiunto) Then
                        ' A new button editor comes with one default button, so Buttons(0) is
                        ' turned into a glyph showing the telefono10 resource. The text-entry
                        ' style follows the Editabile value of whichever column creates the editor
                        ' first; later phone columns share that choice.
                        Dim RepositoryButtonItem As New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
                        RepositoryButtonItem.Tag = "##telefono##"
                        RepositoryButtonItem.Buttons(0).Kind = ButtonPredefines.Glyph
                        RepositoryButtonItem.Buttons(0).Image = My.Resources.telefono10
                        If (Editabile) Then
                            RepositoryButtonItem.TextEditStyle = TextEditStyles.Standard
                        Else
                            RepositoryButtonItem.TextEditStyle = TextEditStyles.DisableTextEditor
                        End If
                        ' Pressing the glyph button runs BottoneInvioTelefono in this class,
                        ' independently of whether a table control was supplied.
                        AddHandler RepositoryButtonItem.ButtonClick, AddressOf BottoneInvioTelefono
                        If Not IsNothing(ControlloTabella) Then
                            AddHandler RepositoryButtonItem.DoubleClick, AddressOf ControlloTabella.BottoneTelefono
                        End If
                        VistaGriglia.GridControl.RepositoryItems.Add(RepositoryButtonItem)

                        ColonnaGrigliaAggiunta.ColumnEdit = RepositoryButtonItem


                    End If

                ' Status lists need Parametri. When it is Nothing, the column, already in the
                ' view, is returned without a custom editor and errore stays clear.
                Case TipoCampo.ElencoStati
                    If IsNothing(Campo.Parametri) Then
                        Return ColonnaGrigliaAggiunta
                    End If


                    ' The "glist" value is both the Tag used for sharing and the list identifier
                    ' loaded further down, so every column pointing at the same list shares one
                    ' image combo.
                    Dim GuidElenco As String = CType(Campo.Parametri("glist"), String)
                    RepositoryItemJaggiunto = False
                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox = RepositoryItem
                            If RepositoryBoxString.Tag = GuidElenco Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    ' A reused combo already holds its items and images, so nothing is loaded
                    ' again.
                    If RepositoryItemJaggiunto Then Exit Select
                    ''crea nuovo
                    Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
                    RepositoryBoxString2.Tag = GuidElenco


                    'definizione pulsantiera
                    Dim BoxStringButton As Controls.EditorButton
                    'imposta sorgente combo

                    Dim ElencoElementi As List(Of Dictionary(Of String, Object))

                    ' Editable columns get an extra Combo-kind button. Because sharing is keyed by
                    ' "glist" alone, an editable and a read-only column on the same list end up
                    ' with the button set of whichever was built first.
                    If Editabile Then
                        BoxStringButton = New EditorButton
                        BoxStringButton.Kind = ButtonPredefines.Combo


                        RepositoryBoxString2.Buttons.Add(BoxStringButton)

                    End If


                    ' Registration makes the combo findable by later columns. DoubleClick and
                    ' ButtonPressed both call the table control's BottoneElenco, and
                    ' EditValueChanged goes to CambioValoreRepository.
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)
                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryBoxString2.DoubleClick, AddressOf ControlloTabella.BottoneElenco
                        AddHandler RepositoryBoxString2.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                        AddHandler RepositoryBoxString2.ButtonPressed, AddressOf ControlloTabella.BottoneElenco
                    End If

                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2
                    ' Both image lists point at FM.ElencoImmagini, so the ImageIndex values
                    ' computed below are positions in that collection.
                    RepositoryBoxString2.LargeImages = FM.ElencoImmagini
                    RepositoryBoxString2.SmallImages = FM.ElencoImmagini
                    ' Typing is disabled, so the cell value can only come from the list items.
                    RepositoryBoxString2.TextEditStyle = TextEditStyles.DisableTextEditor
                    ' Each element is a dictionary read through two keys: "v" gives the item's
                    ' value and description, "c" is passed to NT.COLORE for its swatch. The errore
                    ' object is passed through.
                    ElencoElementi = DB.RecuperaElenco(CType(Campo.Parametri("glist"), String), NT.Sistema, errore)

                    For Each DATELE In ElencoElementi
                        ''un elemento per ogni riga della tabella

                        'controlla se esiste giù una immagine dell'elemento
                        'se esiste prende l'indice dell'immagine associata
                        'altrimenti crea una immagine associata all'elemento
                        Dim IndiceImmagine As Integer
                        ' Image keys combine lowercase table, lowercase field and the value as
                        ' stored, e.g. table "ordini", field "stato", value "Chiuso" gives
                        ' "ordini|stato|Chiuso". Swatches are therefore shared across grids for
                        ' the same field and value.
                        Dim ChiaveImmagine As String = Campo.NomeTabella & "|" & Campo.NomeCampo & "|" & DATELE.Item("v").ToString
                        ' The scan leaves IndiceImmagine at the position of the last matching key,
                        ' or -1 if none matches, and leaves i equal to the number of keys. With 5
                        ' keys and no match, i ends at 5.
                        IndiceImmagine = -1
                        Dim i As Integer = 0
                        For Each gg In FM.ElencoImmagini.Images.Keys
                            If gg = ChiaveImmagine Then IndiceImmagine = i
                            i += 1
                        Next

                        Dim ImageComboBoxItem As New DevExpress.XtraEditors.Controls.ImageComboBoxItem
                        ImageComboBoxItem.Description = DATELE.Item("v").ToString

                        ' The colour comes from NT.COLORE applied to the element's "c" entry.
                        Dim ColoreDato As Color = NT.COLORE(DATELE.Item("c"))
                        If IndiceImmagine = -1 Then

                            ' A 16 by 16 swatch is drawn only when no image exists for the key.
                            ' Filling from (1,1) with size 16 covers pixels 1 to 15 inside the
                            ' bitmap, so the top row and left column stay unfilled.
                            Dim Bmp As New Bitmap(16, 16)
                            Using g As Graphics = Graphics.FromImage(Bmp)
                            Using brush As SolidBrush = New SolidBrush(ColoreDato)
                                g.FillRectangle(brush, 1, 1, 16, 16)
                            End Using
                            End Using
                            ' AddImage appends the swatch under its key, so it lands at position
                            ' i, the count before the add; that is why the item gets ImageIndex i.
                            ' With 5 existing images the new one is index 5, and the next element
                            ' with the same key finds it in the scan.
                            FM.ElencoImmagini.AddImage(Bmp, ChiaveImmagine)


                            ImageComboBoxItem.ImageIndex = i
                        Else
                            ImageComboBoxItem.ImageIndex = IndiceImmagine
                        End If
                        ' Value and Description are the same "v" text, so the cell stores that
                        ' text and the drop-down shows it beside the swatch.
                        ImageComboBoxItem.Value = DATELE.Item("v").ToString
                        RepositoryBoxString2.Items.Add(ImageComboBoxItem)

                    Next


                ' Text columns get a custom editor only when editable and when "NCAR" is greater
                ' than zero; otherwise the grid's default editor stays. The lookup matches any
                ' RepositoryItemTextEdit with the same MaxLength, ignoring Tag. Derived editors
                ' such as button or memo items keep MaxLength at its default 0 here, so with NCAR
                ' above zero only editors built by this branch match. For example, every
                ' 30-character column shares one editor with MaxLength 30.
                Case TipoCampo.Testo
                    'cerca se il campo testo deve avere una lunghezza di massimo numero di caratteri specificato
                    If Editabile AndAlso Campo.Parametri.ContainsKey("NCAR") AndAlso Campo.Parametri("NCAR") > 0 Then

                        'cerca noomitem già predisposto per un campo testo di lunghezza specificata
                        RepositoryItemJaggiunto = False

                        For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                            If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemTextEdit Then
                                Dim RepositoryTextEdit As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit = RepositoryItem
                                If RepositoryTextEdit.MaxLength = Campo.Parametri("NCAR") Then
                                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryTextEdit
                                    RepositoryItemJaggiunto = True
                                    Exit For
                                End If
                            End If
                        Next
                        If RepositoryItemJaggiunto Then Exit Select
                        Dim RepositoryItemSelezionato As New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit

                        ' The limit is converted with CType before assignment; a value that does
                        ' not convert ends in the E026 catch.
                        RepositoryItemSelezionato.MaxLength = CType(Campo.Parametri("NCAR"), Integer)

                        VistaGriglia.GridControl.RepositoryItems.Add(RepositoryItemSelezionato)

                        ColonnaGrigliaAggiunta.ColumnEdit = RepositoryItemSelezionato

                    End If
                ' Geographic position columns are always editable and share a button editor under
                ' "##posizionegeografica##".
                Case TipoCampo.PosizioneGeografica


                    ColonnaGrigliaAggiunta.OptionsColumn.AllowEdit = True
                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit Then
                            Dim RepositoryButtonItem As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit = RepositoryItem
                            If RepositoryButtonItem.Tag = "##posizionegeografica##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryButtonItem
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not (RepositoryItemJaggiunto) Then
                        Dim RepositoryButtonItem As New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit

                        RepositoryButtonItem.Tag = "##posizionegeografica##"
                        ' The default button becomes a glyph with the mondo10 resource. Pressing
                        ' it runs BottonePosizioneGeografica in this class, and a double-click
                        ' goes to the table control's method of the same name.
                        RepositoryButtonItem.Buttons(0).Kind = ButtonPredefines.Glyph
                        RepositoryButtonItem.Buttons(0).Image = My.Resources.mondo10

                        If (Editabile) Then
                            RepositoryButtonItem.TextEditStyle = TextEditStyles.Standard
                        Else
                            RepositoryButtonItem.TextEditStyle = TextEditStyles.DisableTextEditor
                        End If
                        AddHandler RepositoryButtonItem.ButtonClick, AddressOf BottonePosizioneGeografica
                        If Not IsNothing(ControlloTabella) Then
                            AddHandler RepositoryButtonItem.DoubleClick, AddressOf ControlloTabella.BottonePosizioneGeografica
                        End If
                        VistaGriglia.GridControl.RepositoryItems.Add(RepositoryButtonItem)

                        ColonnaGrigliaAggiunta.ColumnEdit = RepositoryButtonItem


                    End If

                ' Allocator columns share a read-only combo under "##ripartitori##". It gets no
                ' table-control handlers, and its items are loaded only when it is first built, so
                ' later columns see the list as it was then.
                Case TipoCampo.RipartitoreValore
                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemComboBox Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemComboBox = RepositoryItem
                            If RepositoryBoxString.Tag = "##ripartitori##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If RepositoryItemJaggiunto Then Exit Select

                    Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
                    RepositoryBoxString2.Tag = "##ripartitori##"

                    RepositoryBoxString2.TextEditStyle = TextEditStyles.DisableTextEditor
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2

                    ' Names come from so_allocators rows with eli = 0, sorted by name. Rows marked
                    ' Deleted in the returned DataTable are skipped.
                    Dim tab As DataTable = Sistema.Tabella("SELECT allocatorname FROM so_allocators WHERE eli=0 ORDER BY allocatorname")

                    For Each riga As DataRow In tab.Rows
                        If riga.RowState = DataRowState.Deleted Then Continue For
                        RepositoryBoxString2.Items.Add(riga("allocatorname"))
                    Next

                ' Field-type columns list the keys of ElencoTipoCampi(False), sorted
                ' alphabetically. An empty key list leaves the editor registered and assigned but
                ' with no items.
                Case TipoCampo.ElencoTipiCampi

                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemComboBox Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemComboBox = RepositoryItem
                            If RepositoryBoxString.Tag = "##tipicampi##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not (RepositoryItemJaggiunto) Then
                        Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
                        RepositoryBoxString2.Tag = "##tipicampi##"

                        RepositoryBoxString2.TextEditStyle = TextEditStyles.DisableTextEditor
                        If Not IsNothing(ControlloTabella) Then
                            AddHandler RepositoryBoxString2.DoubleClick, AddressOf ControlloTabella.BottoneTipiCampi
                            AddHandler RepositoryBoxString2.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                        End If
                        VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)


                        ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2
                        'popola elenco
                        Dim elencovoci As New List(Of String)(ElencoTipoCampi(False).Keys)
                        elencovoci.Sort()
                        If elencovoci.Count <= 0 Then Exit Select
                        For Each voce In elencovoci
                            RepositoryBoxString2.Items.Add(voce)
                        Next
                    End If

                ' No lookup is made: every settings-link column registers its own hyperlink
                ' editor, and its Tag is only a label. No handlers are attached.
                Case TipoCampo.LinkImpostazioni
                    'crea repositoryitem
                    Dim RepositoryHyperlinkItem As New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
                    RepositoryHyperlinkItem.Tag = "##linkimpostazione##"


                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryHyperlinkItem)

                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryHyperlinkItem


                ' Link columns are always editable and share "##link##". The glyph uses the rete16
                ' resource, BottoneURL handles the button, and the table control gets only
                ' DoubleClick.
                Case TipoCampo.Link

                    ColonnaGrigliaAggiunta.OptionsColumn.AllowEdit = True

                    RepositoryItemJaggiunto = False
                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit Then
                            Dim RepositoryButtonItem As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit = RepositoryItem
                            If RepositoryButtonItem.Tag = "##link##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryButtonItem
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If RepositoryItemJaggiunto Then Exit Select

                    Dim RepositoryButtonItem2 As New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
                    RepositoryButtonItem2.Tag = "##link##"
                    RepositoryButtonItem2.Buttons(0).Kind = ButtonPredefines.Glyph
                    RepositoryButtonItem2.Buttons(0).Image = My.Resources.rete16
                    If (Editabile) Then
                        RepositoryButtonItem2.TextEditStyle = TextEditStyles.Standard
                    Else
                        RepositoryButtonItem2.TextEditStyle = TextEditStyles.DisableTextEditor
                    End If
                    AddHandler RepositoryButtonItem2.ButtonClick, AddressOf BottoneURL
                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryButtonItem2.DoubleClick, AddressOf ControlloTabella.BottoneLink
                    End If
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryButtonItem2)

                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryButtonItem2

                ' Email columns follow the link pattern under "##email##", with the mail10 glyph,
                ' BottoneInvioMail on the button and BottoneEmail on double-click.
                Case TipoCampo.Email
                    ColonnaGrigliaAggiunta.OptionsColumn.AllowEdit = True

                    RepositoryItemJaggiunto = False
                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit Then
                            Dim RepositoryButtonItem As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit = RepositoryItem
                            If RepositoryButtonItem.Tag = "##email##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryButtonItem
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If RepositoryItemJaggiunto Then Exit Select

                    Dim RepositoryButtonItem2 As New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit

                    RepositoryButtonItem2.Tag = "##email##"
                    RepositoryButtonItem2.Buttons(0).Kind = ButtonPredefines.Glyph
                    RepositoryButtonItem2.Buttons(0).Image = My.Resources.mail10
                    If (Editabile) Then
                        RepositoryButtonItem2.TextEditStyle = TextEditStyles.Standard
                    Else
                        RepositoryButtonItem2.TextEditStyle = TextEditStyles.DisableTextEditor
                    End If
                    AddHandler RepositoryButtonItem2.ButtonClick, AddressOf BottoneInvioMail
                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryButtonItem2.DoubleClick, AddressOf ControlloTabella.BottoneEmail
                    End If
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryButtonItem2)

                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryButtonItem2


                ' A tree column always gets a new button editor. Its Tag, the field's GGUID plus
                ' "G", keys the shared BoxAlbero dictionary, so columns for the same field share
                ' one tree box while each has its own editor.
                Case TipoCampo.Albero


                    Dim RepositoryButtonItem As New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit


                    RepositoryButtonItem.Tag = Campo.GGUID & "G"
                    ' The default button is removed and a Clear button tagged "0" becomes the only
                    ' button. Typing is disabled, so values arrive only through the tree box or
                    ' clearing.
                    RepositoryButtonItem.Buttons.Clear()
                    RepositoryButtonItem.TextEditStyle = TextEditStyles.DisableTextEditor

                    ''crea il bottone pulisci albero
                    Dim bottonepulisci As New DevExpress.XtraEditors.Controls.EditorButton
                    bottonepulisci.Kind = ButtonPredefines.Clear
                    bottonepulisci.Tag = "0"
                    RepositoryButtonItem.Buttons.Add(bottonepulisci)

                    ' The tree box is built once per tag. It loads its tree from the "TREE"
                    ' parameter when present and is hosted in a ToolStripDropDown through a
                    ' ToolStripControlHost. The parent control, parent table and current row start
                    ' as Nothing.
                    If Not BoxAlbero.ContainsKey(RepositoryButtonItem.Tag) Then
                        ''crea il box Albero e lo aggiunge al gruppo

                        Dim BAlberoQUI As New CBoxAlbero

                        If Campo.Parametri.ContainsKey("TREE") Then
                            BAlberoQUI.CaricaAlbero(CType(Campo.Parametri("TREE"), String), errore)

                        End If

                        BAlberoQUI.Campo = DB.CreaCCampoControllo(Campo)

                        Dim Contenitore As New System.Windows.Forms.ToolStripDropDown
                        BAlberoQUI.Contenitore = Contenitore
                        BAlberoQUI.ControlloPadre = Nothing
                        BAlberoQUI.TabellaPadre = Nothing
                        BAlberoQUI.RigaAttuale = Nothing
                        Dim ccc As New ToolStripControlHost(BAlberoQUI)

                        Contenitore.Items.Add(ccc)
                        BoxAlbero.Add(RepositoryButtonItem.Tag, BAlberoQUI)
                    End If


                    ' Button clicks, including the Clear button, go to BottoneSceltaAlbero in this
                    ' class. DoubleClick and EditValueChanged reach the table control when given.
                    AddHandler RepositoryButtonItem.ButtonClick, AddressOf BottoneSceltaAlbero
                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryButtonItem.DoubleClick, AddressOf ControlloTabella.BottoneAlbero
                        AddHandler RepositoryButtonItem.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                    End If
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryButtonItem)
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryButtonItem


                ' Document-state columns need Parametri; without it the column returns with no
                ' custom editor. Sharing is keyed by the field's GGUID rather than a list id, so
                ' the states are per field.
                Case TipoCampo.StatoDocumento

                    If IsNothing(Campo.Parametri) Then
                        Return ColonnaGrigliaAggiunta
                    End If

                    Dim GuidElenco As String = Campo.GGUID
                    RepositoryItemJaggiunto = False
                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox = RepositoryItem
                            If RepositoryBoxString.Tag = GuidElenco Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If RepositoryItemJaggiunto Then Exit Select
                    ''crea nuovo
                    Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
                    ' The new combo is registered and assigned before its items exist, and it uses
                    ' the same FM.ElencoImmagini lists as the status-list branch.
                    RepositoryBoxString2.Tag = Campo.GGUID
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)
                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryBoxString2.DoubleClick, AddressOf ControlloTabella.BottoneElenco
                        AddHandler RepositoryBoxString2.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                    End If
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2
                    RepositoryBoxString2.LargeImages = FM.ElencoImmagini
                    RepositoryBoxString2.SmallImages = FM.ElencoImmagini

                    ' An empty Parametri leaves the combo with no states. Otherwise "state" has to
                    ' hold a JArray whose objects carry "statename" and "statecolor".
                    If Campo.Parametri.Count() <= 0 Then Exit Select
                    ''carica stati
                    Dim state As JArray = CType(Campo.Parametri("state"), JArray)

                    Dim i As Integer = 0
                    Dim IndiceImmagine As Integer = -1
                    For Each statein As JObject In state

                        ''controlla se esiste giù una immagine dell'elemento
                        'se esiste prende l'indice dell'immagine associata
                        'altrimenti crea una immagine associata all'elemento


                        Dim ChiaveImmagine As String = Campo.NomeTabella & "|" & Campo.NomeCampo & "|" & statein("statename").ToString
                        ' Both counters are declared outside the loop, so they are reset for every
                        ' state. Without the reset, i would keep counting from the previous state
                        ' and a new swatch would get a wrong index.
                        i = 0
                        IndiceImmagine = -1
                        For Each gg In FM.ElencoImmagini.Images.Keys
                            If gg = ChiaveImmagine Then IndiceImmagine = i
                            i += 1
                        Next

                        Dim ImageComboBoxItem As New DevExpress.XtraEditors.Controls.ImageComboBoxItem
                        ImageComboBoxItem.Description = statein("statename").ToString

                        ' The swatch colour comes from NT.COLORE applied to the state's
                        ' "statecolor" token, and the same swatch-drawing and index rules as the
                        ' status list apply.
                        Dim ColoreDato = NT.COLORE(statein("statecolor"))
                        If IndiceImmagine = -1 Then

                            Dim Bmp As New Bitmap(16, 16)
                            Using g As Graphics = Graphics.FromImage(Bmp)
                            Using brush As SolidBrush = New SolidBrush(ColoreDato)
                                g.FillRectangle(brush, 1, 1, 16, 16)
                            End Using
                            End Using
                            FM.ElencoImmagini.AddImage(Bmp, ChiaveImmagine)


                            ImageComboBoxItem.ImageIndex = i
                        Else
                            ImageComboBoxItem.ImageIndex = IndiceImmagine
                        End If
                        ' The state name is both the stored value and the displayed description.
                        ImageComboBoxItem.Value = statein("statename").ToString
                        RepositoryBoxString2.Items.Add(ImageComboBoxItem)

                    Next

                ' A "dtype" style value is mapped to a standard .NET date-time format letter:
                ' "data" or "date" gives "d" (short date), "ora" or "time" gives "t" (short time),
                ' "dataora" gives "g" (short date and time), and any other text, e.g. "mese",
                ' gives "t". The letter then drives the edit mask, the column's display format and
                ' the calendar box's type.
                Case TipoCampo.Data
                    Dim tipodata As String = "data"
                    If Campo.Stile.ContainsKey("dtype") Then
                        tipodata = CType(Campo.Stile("dtype"), String)
                        Select Case tipodata
                            Case "data", "date"
                                tipodata = "d"
                            Case "ora", "time"
                                tipodata = "t"
                            Case "dataora"
                                tipodata = "g"
                            Case Else
                                tipodata = "t"

                        End Select
                    End If

                    ' A date editor is never shared: its Tag is a fresh GUID on every call, so
                    ' each date column has its own editor and its own CBoxData. The Clear button
                    ' tagged "0" is its only button.
                    Dim RepositoryButtonItem As New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
                    RepositoryButtonItem.Tag = Guid.NewGuid.ToString
                    RepositoryButtonItem.Buttons.Clear()

                    Dim bottonepulisci As New DevExpress.XtraEditors.Controls.EditorButton
                    bottonepulisci.Kind = ButtonPredefines.Clear
                    bottonepulisci.Tag = "0"
                    RepositoryButtonItem.Buttons.Add(bottonepulisci)
                    ' The DateTime mask uses the same format letter as the display format, so
                    ' editing and display show the same pattern.
                    RepositoryButtonItem.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.DateTime
                    RepositoryButtonItem.Mask.EditMask = tipodata

                    ' Each date column gets a CBoxData hosted in its own ToolStripDropDown, with
                    ' the calendar type taken from the mapped letter and no parent control, table
                    ' or row yet.
                    Dim Bcalendario As New CBoxData
                    Bcalendario.Campo = DB.CreaCCampoControllo(Campo)
                    Dim Contenitore As New System.Windows.Forms.ToolStripDropDown
                    Bcalendario.Contenitore = Contenitore
                    Bcalendario.TipoCalendario = tipodata
                    Bcalendario.ControlloPadre = Nothing
                    Bcalendario.TabellaPadre = Nothing
                    Bcalendario.RigaAttuale = Nothing

                    Dim ccc As New ToolStripControlHost(Bcalendario)

                    Contenitore.Items.Add(ccc)


                    ' BottoneSceltaData handles the Clear button. The table control, if any,
                    ' receives only DoubleClick.
                    AddHandler RepositoryButtonItem.ButtonClick, AddressOf BottoneSceltaData
                    If Not IsNothing(ControlloTabella) Then AddHandler RepositoryButtonItem.DoubleClick, AddressOf ControlloTabella.BottoneData
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryButtonItem)
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryButtonItem
                    ColonnaGrigliaAggiunta.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
                    ColonnaGrigliaAggiunta.DisplayFormat.FormatString = tipodata
                    ' The calendar box is stored in BoxData under the editor's GUID Tag; because
                    ' that GUID is new on every call, the key does not collide with earlier
                    ' entries.
                    BoxData.Add(RepositoryButtonItem.Tag, Bcalendario)

                ' Read-only sub-table columns keep the default editor. Editable ones get three
                ' buttons in a fixed order: index 0 Clear (Tag "0"), 1 Combo (Tag "1"), 2
                ' SpinRight (Tag "2"). The visibility code below hides buttons by index, so that
                ' order has to stay.
                Case TipoCampo.SottoTabella
                    If Not Editabile Then Exit Select
                    Dim RepositoryButtonItem As New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit

                    'crea bottone elimina
                    RepositoryButtonItem.Buttons.Clear()
                    Dim bottonepulisci As New DevExpress.XtraEditors.Controls.EditorButton
                    bottonepulisci.Kind = ButtonPredefines.Clear
                    bottonepulisci.Tag = "0"
                    RepositoryButtonItem.Buttons.Add(bottonepulisci)

                    'crea bottone editor
                    Dim bottoneEditor As New DevExpress.XtraEditors.Controls.EditorButton
                    bottoneEditor.Kind = ButtonPredefines.Combo
                    bottoneEditor.Tag = "1"
                    RepositoryButtonItem.Buttons.Add(bottoneEditor)

                    'crea bottone file
                    Dim bottoneEditorFile As New DevExpress.XtraEditors.Controls.EditorButton
                    bottoneEditorFile.Kind = ButtonPredefines.SpinRight
                    bottoneEditorFile.Tag = "2"
                    RepositoryButtonItem.Buttons.Add(bottoneEditorFile)

                    ' As for trees, the Tag is the field's GGUID plus "G". It keys one shared
                    ' CBOXSottoTabella in SottoTabelle, while every column gets its own button
                    ' editor.
                    RepositoryButtonItem.Tag = Campo.GGUID & "G"

                    ''crea nuovo box SottoTabella se non già presente nel gruppo
                    If Not SottoTabelle.ContainsKey(CType(RepositoryButtonItem.Tag, String)) Then
                        Dim BoxST As New CBOXSottoTabella

                        ''carica gui
                        BoxST.Campo = DB.CreaCCampoControllo(Campo)
                        Dim Contenitore As New System.Windows.Forms.ToolStripDropDown
                        BoxST.Contenitore = Contenitore

                        BoxST.ControlloPadre = Nothing
                        BoxST.TabellaPadre = Nothing
                        Dim ccc As New ToolStripControlHost(BoxST)

                        Contenitore.Items.Add(ccc)

                        'aggiunge a gruppo
                        SottoTabelle.Add(RepositoryButtonItem.Tag, BoxST)
                    End If

                    ' Value changes pass through CambiamentoRigaSottoTabella before they are
                    ' accepted, and every button press goes to BottoneRigaSottoTabella, which
                    ' receives the pressed button and its Tag.
                    AddHandler RepositoryButtonItem.EditValueChanging, AddressOf CambiamentoRigaSottoTabella
                    AddHandler RepositoryButtonItem.ButtonClick, AddressOf BottoneRigaSottoTabella

                    If Not IsNothing(ControlloTabella) Then AddHandler RepositoryButtonItem.DoubleClick, AddressOf ControlloTabella.BottoneSottoTabella
                    ' Typing is off by default and is enabled only when Parametri has "txt" equal
                    ' to 1.
                    RepositoryButtonItem.TextEditStyle = TextEditStyles.DisableTextEditor
                    If Not IsNothing(Campo.Parametri) Then
                        If Campo.Parametri.ContainsKey("txt") AndAlso Campo.Parametri("txt") = 1 Then
                            RepositoryButtonItem.TextEditStyle = TextEditStyles.Standard
                        End If

                        ' When Parametri exists, "ntab" names the linked table. A missing key, or
                        ' a table that DB.EsisteTabella does not find, hides all three buttons.
                        ' When the table exists, NT.NPER applied to ct.Editabile returning False
                        ' hides button 2, and NT.NPER applied to ct.Visualizzabile returning False
                        ' hides all three. With Parametri Nothing, all buttons stay visible.
                        If Campo.Parametri.ContainsKey("ntab") Then

                            If DB.EsisteTabella(CType(Campo.Parametri("ntab"), String), Sistema) Then
                                Dim ct As CTabellaDB = DB.CreaCTabellaDB(NT.Sistema, CType(Campo.Parametri("ntab"), String))


                                If Not NT.NPER(ct.Editabile) Then RepositoryButtonItem.Buttons(2).Visible = False
                                ''visibilità del bottone dettaglio sottotabella

                                If Not NT.NPER(ct.Visualizzabile) Then
                                    RepositoryButtonItem.Buttons(0).Visible = False
                                    RepositoryButtonItem.Buttons(1).Visible = False
                                    RepositoryButtonItem.Buttons(2).Visible = False
                                End If
                            Else
                                RepositoryButtonItem.Buttons(0).Visible = False
                                RepositoryButtonItem.Buttons(1).Visible = False
                                RepositoryButtonItem.Buttons(2).Visible = False
                            End If

                        Else
                            RepositoryButtonItem.Buttons(0).Visible = False
                            RepositoryButtonItem.Buttons(1).Visible = False
                            RepositoryButtonItem.Buttons(2).Visible = False

                        End If
                    End If

                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryButtonItem)
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryButtonItem




                ' User columns share a read-only combo under "#elencoutenti#". Keys of
                ' Sistema.ListaUtenti are sorted, but the items added are the values for those
                ' keys. Keys "b" and "a" therefore add the value of "a" first. Only
                ' EditValueChanged goes to the table control.
                Case TipoCampo.ElencoUtenti

                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemComboBox Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemComboBox = RepositoryItem
                            If RepositoryBoxString.Tag = "#elencoutenti#" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not (RepositoryItemJaggiunto) Then
                        Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
                        RepositoryBoxString2.Tag = "#elencoutenti#"

                        RepositoryBoxString2.TextEditStyle = TextEditStyles.DisableTextEditor
                        VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)
                        If Not IsNothing(ControlloTabella) Then
                            AddHandler RepositoryBoxString2.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository

                        End If
                        ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2
                        'popola elenco
                        Dim elencovoci As New List(Of String)(Sistema.ListaUtenti.Keys)
                        elencovoci.Sort()
                        For Each voce In elencovoci
                            RepositoryBoxString2.Items.Add(Sistema.ListaUtenti(voce))
                        Next
                    End If

                ' Multi-choice list columns need Parametri, otherwise the column returns at once.
                ' A missing "glist" leaves the default editor but still returns the column. The
                ' checked combo is shared by "glist" and is a different class from the
                ' single-choice combo, so both kinds can exist for the same list.
                Case TipoCampo.ElencoCheck
                    If IsNothing(Campo.Parametri) Then
                        Return ColonnaGrigliaAggiunta
                    End If
                    If Not Campo.Parametri.ContainsKey("glist") Then Exit Select
                    Dim GuidElenco As String = CType(Campo.Parametri("glist"), String)
                    RepositoryItemJaggiunto = False
                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit = RepositoryItem
                            If RepositoryBoxString.Tag = GuidElenco Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If RepositoryItemJaggiunto Then Exit Select
                    ''crea nuovo
                    Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit
                    RepositoryBoxString2.Tag = GuidElenco


                    'definizione pulsantiera
                    Dim BoxStringButton As Controls.EditorButton
                    'imposta sorgente combo

                    Dim ElencoElementi As List(Of Dictionary(Of String, Object))

                    ' As with status lists, the extra Combo button depends on the Editabile value
                    ' of the column that first builds the editor.
                    If Editabile Then
                        BoxStringButton = New EditorButton
                        BoxStringButton.Kind = ButtonPredefines.Combo
                        RepositoryBoxString2.Buttons.Add(BoxStringButton)
                    End If


                    RepositoryBoxString2.TextEditStyle = TextEditStyles.DisableTextEditor
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)
                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryBoxString2.DoubleClick, AddressOf ControlloTabella.BottoneElenco
                        AddHandler RepositoryBoxString2.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                        AddHandler RepositoryBoxString2.ButtonPressed, AddressOf ControlloTabella.BottoneElenco
                    End If
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2

                    ' Only the "v" entry of each list element is used; no colours or images are
                    ' attached.
                    ElencoElementi = DB.RecuperaElenco(CType(Campo.Parametri("glist"), String), NT.Sistema, errore)
                    For Each DATELE In ElencoElementi

                        RepositoryBoxString2.Items.Add(DATELE.Item("v").ToString)

                    Next
                ' Single-choice list columns repeat the checked-list rules with a plain combo box,
                ' sharing by "glist", and the same handlers and item loading.
                Case TipoCampo.Elenco
                    If IsNothing(Campo.Parametri) Then
                        Return ColonnaGrigliaAggiunta
                    End If
                    If Not Campo.Parametri.ContainsKey("glist") Then Exit Select
                    Dim GuidElenco As String = CType(Campo.Parametri("glist"), String)
                    RepositoryItemJaggiunto = False
                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemComboBox Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemComboBox = RepositoryItem
                            If RepositoryBoxString.Tag = GuidElenco Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If RepositoryItemJaggiunto Then Exit Select
                    ''crea nuovo
                    Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
                    RepositoryBoxString2.Tag = GuidElenco


                    'definizione pulsantiera
                    Dim BoxStringButton As Controls.EditorButton
                    'imposta sorgente combo

                    Dim ElencoElementi As List(Of Dictionary(Of String, Object))

                    If Editabile Then
                        BoxStringButton = New EditorButton
                        BoxStringButton.Kind = ButtonPredefines.Combo
                        RepositoryBoxString2.Buttons.Add(BoxStringButton)
                    End If


                    RepositoryBoxString2.TextEditStyle = TextEditStyles.DisableTextEditor
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)
                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryBoxString2.DoubleClick, AddressOf ControlloTabella.BottoneElenco
                        AddHandler RepositoryBoxString2.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                        AddHandler RepositoryBoxString2.ButtonPressed, AddressOf ControlloTabella.BottoneElenco
                    End If
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2

                    ElencoElementi = DB.RecuperaElenco(CType(Campo.Parametri("glist"), String), NT.Sistema, errore)
                    For Each DATELE In ElencoElementi

                        RepositoryBoxString2.Items.Add(DATELE.Item("v").ToString)

                    Next


                ' Any existing colour editor is reused, with no Tag comparison, so every colour
                ' column in a grid shares one.
                Case TipoCampo.Colore
                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemColorEdit Then
                            Dim itemcoloreEdit As DevExpress.XtraEditors.Repository.RepositoryItemColorEdit = RepositoryItem

                            ColonnaGrigliaAggiunta.ColumnEdit = itemcoloreEdit
                            RepositoryItemJaggiunto = True
                            Exit For

                        End If
                    Next

                    If (RepositoryItemJaggiunto) Then Exit Select

                    Dim RepositoryItemNuovo As New DevExpress.XtraEditors.Repository.RepositoryItemColorEdit
                    ' StoreColorAsInteger makes the edit value an integer instead of a Color, so
                    ' it can go straight into a numeric data column.
                    RepositoryItemNuovo.StoreColorAsInteger = True
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryItemNuovo)

                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryItemNuovo.DoubleClick, AddressOf ControlloTabella.BottoneColore
                        AddHandler RepositoryItemNuovo.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                    End If
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryItemNuovo

                ' Check columns centre the header text and reuse any existing check editor,
                ' whatever its Tag.
                Case TipoCampo.Check
                    'imposta allineamento
                    ColonnaGrigliaAggiunta.AppearanceHeader.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit Then
                            Dim itemcoloreEdit As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit = RepositoryItem

                            ColonnaGrigliaAggiunta.ColumnEdit = itemcoloreEdit
                            RepositoryItemJaggiunto = True
                            Exit For

                        End If
                    Next

                    If (RepositoryItemJaggiunto) Then Exit Select


                    Dim RepositoryItemSelezionato As New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
                    RepositoryItemSelezionato.NullStyle = DevExpress.XtraEditors.Controls.StyleIndeterminate.Grayed
                    ' Checked and unchecked are stored as 1 and 0, and a null value is drawn as a
                    ' grayed indeterminate box. The table control, when present, gets DoubleClick,
                    ' EditValueChanged and CheckStateChanged.
                    RepositoryItemSelezionato.ValueChecked = 1
                    RepositoryItemSelezionato.ValueUnchecked = 0
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryItemSelezionato)

                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryItemSelezionato.DoubleClick, AddressOf ControlloTabella.BottoneCheck
                        AddHandler RepositoryItemSelezionato.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                        AddHandler RepositoryItemSelezionato.CheckStateChanged, AddressOf ControlloTabella.CambioValoreCheck
                    End If


                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryItemSelezionato
                ' The tag includes the lowercase table name, so each table gets its own field
                ' list. Every field appears as "[name]", with extra tokens by type: "[gguid_x]"
                ' for sub-tables and trees, "[dat_x]" for document states, "[file_x]" for files.
                ' Field "pos" of type PosizioneGeografica adds "[pos]", "[dat_pos]", "[lat_pos]",
                ' "[lng_pos]". Items follow the dictionary's enumeration order, unsorted.
                Case TipoCampo.ElencoCampiTotali
                    'crea repositoryitem
                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemComboBox Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemComboBox = RepositoryItem
                            If RepositoryBoxString.Tag = "##elencocampitotali" & Campo.NomeTabella & "##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not (RepositoryItemJaggiunto) Then
                        Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
                        RepositoryBoxString2.Tag = "##elencocampitotali" & Campo.NomeTabella & "##"

                        RepositoryBoxString2.TextEditStyle = TextEditStyles.DisableTextEditor
                        VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)
                        If Not IsNothing(ControlloTabella) Then
                            AddHandler RepositoryBoxString2.DoubleClick, AddressOf ControlloTabella.BottoneCampiTotali
                            AddHandler RepositoryBoxString2.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                        End If
                        ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2
                        'popola elenco
                        Dim campi As Dictionary(Of String, TipoCampo) = Sistema.ElencoTipoCampi(Campo.NomeTabella)
                        Dim elencovoci As New List(Of String)(campi.Keys)


                        For Each voce In elencovoci
                            RepositoryBoxString2.Items.Add("[" & voce & "]")

                            If campi(voce) = TipoCampo.SottoTabella Or campi(voce) = TipoCampo.Albero Then
                                ''aggiunge altro
                                RepositoryBoxString2.Items.Add("[gguid_" & voce & "]")
                            End If
                            If campi(voce) = TipoCampo.StatoDocumento Then
                                ''aggiunge altro
                                RepositoryBoxString2.Items.Add("[dat_" & voce & "]")
                            End If
                            If campi(voce) = TipoCampo.File Then
                                RepositoryBoxString2.Items.Add("[file_" & voce & "]")
                            End If
                            If campi(voce) = TipoCampo.PosizioneGeografica Then
                                'aggiunge latitudine
                                RepositoryBoxString2.Items.Add("[dat_" & voce & "]")
                                RepositoryBoxString2.Items.Add("[lat_" & voce & "]")
                                RepositoryBoxString2.Items.Add("[lng_" & voce & "]")
                            End If
                        Next
                    End If

                ' This list leaves out Separatore and Pulsante fields and is tagged per table.
                ' Trees add no "[gguid_x]" here, unlike the totals list. Position fields add
                ' "[lat_x]", "[lng_x]" and then "[dat_x]".
                Case TipoCampo.ElencoCampi
                    'crea repositoryitem
                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemComboBox Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemComboBox = RepositoryItem
                            If RepositoryBoxString.Tag = "##elencocampi" & Campo.NomeTabella & "##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not (RepositoryItemJaggiunto) Then
                        Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
                        RepositoryBoxString2.Tag = "##elencocampi" & Campo.NomeTabella & "##"

                        RepositoryBoxString2.TextEditStyle = TextEditStyles.DisableTextEditor
                        VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)

                        ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2
                        'popola elenco
                        Dim campi As Dictionary(Of String, TipoCampo) = Sistema.ElencoTipoCampi(Campo.NomeTabella)
                        Dim elencovoci As New List(Of String)(campi.Keys)


                        For Each voce In elencovoci
                            Dim aggiunge As Boolean = True
                            If campi(voce) = TipoCampo.Separatore Then
                                aggiunge = False
                            End If
                            If campi(voce) = TipoCampo.Pulsante Then
                                aggiunge = False
                            End If

                            If aggiunge Then

                                RepositoryBoxString2.Items.Add("[" & voce & "]")
                                If campi(voce) = TipoCampo.SottoTabella Then
                                    ''aggiunge altro
                                    RepositoryBoxString2.Items.Add("[gguid_" & voce & "]")
                                End If
                                If campi(voce) = TipoCampo.File Then
                                    ''aggiunge altro
                                    RepositoryBoxString2.Items.Add("[file_" & voce & "]")
                                End If
                                If campi(voce) = TipoCampo.StatoDocumento Then
                                    ''aggiunge altro
                                    RepositoryBoxString2.Items.Add("[dat_" & voce & "]")
                                End If
                                If campi(voce) = TipoCampo.PosizioneGeografica Then
                                    'aggiunge latitudine
                                    RepositoryBoxString2.Items.Add("[lat_" & voce & "]")
                                    RepositoryBoxString2.Items.Add("[lng_" & voce & "]")

                                    RepositoryBoxString2.Items.Add("[dat_" & voce & "]")
                                End If

                            End If
                        Next
                    End If

                ' The numeric list holds only fields of type NumeroIntero, NumeroVirgola, Valuta
                ' or Percentuale, each as "[name]" with no extra tokens, in dictionary order.
                Case TipoCampo.ElencoCampiNumero

                    'crea repositoryitem
                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemComboBox Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemComboBox = RepositoryItem
                            If RepositoryBoxString.Tag = "##elencocampin" & Campo.NomeTabella & "##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not (RepositoryItemJaggiunto) Then
                        Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
                        RepositoryBoxString2.Tag = "##elencocampin" & Campo.NomeTabella & "##"

                        RepositoryBoxString2.TextEditStyle = TextEditStyles.DisableTextEditor
                        VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)

                        ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2
                        'popola elenco
                        Dim campi As Dictionary(Of String, TipoCampo) = Sistema.ElencoTipoCampi(Campo.NomeTabella)
                        Dim elencovoci As New List(Of String)(campi.Keys)


                        For Each voce In elencovoci
                            If campi(voce) = TipoCampo.NumeroIntero Or campi(voce) = TipoCampo.NumeroVirgola Or campi(voce) = TipoCampo.Valuta Or campi(voce) = TipoCampo.Percentuale Then

                                RepositoryBoxString2.Items.Add("[" & voce & "]")
                            End If

                        Next
                    End If

                ' This checked list lets several fields be ticked at once. Each field appears as
                ' "[name]", sub-tables add "[gguid_x]", and image, file, signature and
                ' document-state fields add "[dat_x]". No table-control handlers are wired.
                Case TipoCampo.ElencoCampiCheck
                    'crea repositoryitem
                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit = RepositoryItem
                            If RepositoryBoxString.Tag = "##elencocampic" & Campo.NomeTabella & "##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not (RepositoryItemJaggiunto) Then
                        Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit
                        RepositoryBoxString2.Tag = "##elencocampic" & Campo.NomeTabella & "##"

                        RepositoryBoxString2.TextEditStyle = TextEditStyles.DisableTextEditor
                        VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)

                        ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2
                        'popola elenco
                        Dim campi As Dictionary(Of String, TipoCampo) = Sistema.ElencoTipoCampi(Campo.NomeTabella)
                        Dim elencovoci As New List(Of String)(campi.Keys)


                        For Each voce In elencovoci

                            RepositoryBoxString2.Items.Add("[" & voce & "]")
                            If campi(voce) = TipoCampo.SottoTabella Then
                                ''aggiunge altro
                                RepositoryBoxString2.Items.Add("[gguid_" & voce & "]")
                            End If


                            If campi(voce) = TipoCampo.Immagine Or campi(voce) = TipoCampo.File Or campi(voce) = TipoCampo.Firma Or campi(voce) = TipoCampo.StatoDocumento Then

                                RepositoryBoxString2.Items.Add("[dat_" & voce & "]")

                            End If

                        Next

                    End If

                ' The table list starts with an empty item so a column can be set to no table.
                Case TipoCampo.ElencoTabelle
                    'crea repositoryitem
                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemComboBox Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemComboBox = RepositoryItem
                            If RepositoryBoxString.Tag = "##elencotabelle##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not (RepositoryItemJaggiunto) Then
                        Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
                        RepositoryBoxString2.Tag = "##elencotabelle##"

                        RepositoryBoxString2.TextEditStyle = TextEditStyles.DisableTextEditor
                        VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)
                        If Not IsNothing(ControlloTabella) Then
                            AddHandler RepositoryBoxString2.DoubleClick, AddressOf ControlloTabella.BottoneElencoTabelle
                            AddHandler RepositoryBoxString2.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                        End If
                        ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2
                        'popola elenco
                        Dim tabelle As Dictionary(Of String, Double) = Sistema.ElencoTabelle()
                        Dim elencovoci As New List(Of String)(tabelle.Keys)

                        RepositoryBoxString2.Items.Add("")
                        Dim aggiunge As Boolean = False

                        For Each voce In elencovoci
                            aggiunge = True


                            ' Mid takes the first three characters, which are lowercased, so
                            ' "SO_Articoli" and "lo_log" are both hidden. "info" is hidden only on
                            ' an exact, case-sensitive match. When NT.SuperU is True every name is
                            ' shown regardless.
                            If LCase(Mid(voce, 1, 3)) = "so_" Or LCase(Mid(voce, 1, 3)) = "lo_" Then
                                aggiunge = False
                            End If

                            If (voce = "info") Then
                                aggiunge = False
                            End If
                            If (NT.SuperU) Then aggiunge = True
                            If aggiunge Then RepositoryBoxString2.Items.Add(voce)
                        Next
                    End If

                ' Weekday columns share a read-only combo and list the first element of each
                ' GiorniSettimana entry.
                Case TipoCampo.ElencoGiorniSettimana
                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemComboBox Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemComboBox = RepositoryItem
                            If RepositoryBoxString.Tag = "##giornisettiman##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not (RepositoryItemJaggiunto) Then
                        Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
                        RepositoryBoxString2.Tag = "##giornisettiman##"

                        RepositoryBoxString2.TextEditStyle = TextEditStyles.DisableTextEditor

                        If Not IsNothing(ControlloTabella) Then
                            AddHandler RepositoryBoxString2.DoubleClick, AddressOf ControlloTabella.BottoneGiorniSettimana
                            AddHandler RepositoryBoxString2.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository

                        End If
                        VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)
                        ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2
                        For Each Voce In GiorniSettimana
                            RepositoryBoxString2.Items.Add(Voce(0))
                        Next
                    End If

                ' Menu-icon items draw from FM.ElencoIcone. Each key of TipiIconeMenu is turned
                ' into an image index with Val, so "3" gives index 3 and a key with no leading
                ' digits gives 0. The first element of the entry is both description and value.
                Case TipoCampo.ElencoTipiIconeMenu

                    RepositoryItemJaggiunto = False
                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox = RepositoryItem
                            If RepositoryBoxString.Tag = "##tipiiconemenu##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If RepositoryItemJaggiunto Then Exit Select
                    Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox
                    RepositoryBoxString2.Tag = "##tipiiconemenu##"
                    RepositoryBoxString2.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor

                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2
                    RepositoryBoxString2.LargeImages = FM.ElencoIcone
                    RepositoryBoxString2.SmallImages = FM.ElencoIcone


                    Dim elencotipiicone As List(Of String) = New List(Of String)(Me.TipiIconeMenu.Keys)
                    For Each Voce In elencotipiicone
                        Dim ImageComboBoxItem As New DevExpress.XtraEditors.Controls.ImageComboBoxItem
                        ImageComboBoxItem.Description = TipiIconeMenu(Voce)(0)
                        ImageComboBoxItem.Value = TipiIconeMenu(Voce)(0)
                        ImageComboBoxItem.ImageIndex = Val(Voce)
                        RepositoryBoxString2.Items.Add(ImageComboBoxItem)

                    Next




                ' Table-type columns show the first element of each TipiTabelle entry in a shared
                ' read-only combo.
                Case TipoCampo.ElencoTipiTabelle

                    RepositoryItemJaggiunto = False
                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemComboBox Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemComboBox = RepositoryItem
                            If RepositoryBoxString.Tag = "##tipitabelle##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If RepositoryItemJaggiunto Then Exit Select
                    Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
                    RepositoryBoxString2.Tag = "##tipitabelle##"
                    RepositoryBoxString2.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryBoxString2.DoubleClick, AddressOf ControlloTabella.BottoneTipiTabelle
                        AddHandler RepositoryBoxString2.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                    End If
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2

                    For Each Voce In TipiTabelle
                        RepositoryBoxString2.Items.Add(Voce(0))
                    Next

                ' Report-type columns follow the same pattern with TipiReport and the
                ' "##tipireport##" tag.
                Case TipoCampo.ElencoTipiReport

                    RepositoryItemJaggiunto = False
                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemComboBox Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemComboBox = RepositoryItem
                            If RepositoryBoxString.Tag = "##tipireport##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If RepositoryItemJaggiunto Then Exit Select
                    Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
                    RepositoryBoxString2.Tag = "##tipireport##"
                    RepositoryBoxString2.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor

                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryBoxString2.DoubleClick, AddressOf ControlloTabella.BottoneTipiReport
                        AddHandler RepositoryBoxString2.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                    End If
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2

                    For Each Voce In TipiReport
                        RepositoryBoxString2.Items.Add(Voce(0))
                    Next

                ' Module-type columns use TipiModuli under "##tipimodulo##", with the table
                ' control's BottoneTipiModulo on double-click.
                Case TipoCampo.ElencoTipiModulo

                    RepositoryItemJaggiunto = False
                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemComboBox Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemComboBox = RepositoryItem
                            If RepositoryBoxString.Tag = "##tipimodulo##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If RepositoryItemJaggiunto Then Exit Select
                    Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
                    RepositoryBoxString2.Tag = "##tipimodulo##"
                    RepositoryBoxString2.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor

                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryBoxString2.DoubleClick, AddressOf ControlloTabella.BottoneTipiModulo
                        AddHandler RepositoryBoxString2.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                    End If
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2


                    For Each Voce In TipiModuli
                        RepositoryBoxString2.Items.Add(Voce(0))
                    Next

                ' User categories use a checked combo filled with the NomeCategoria of each entry
                ' in Sistema.CategorieUtenti. Items are added before the combo is registered, so a
                ' reused combo already holds them.
                Case TipoCampo.CategorieUtenti


                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit = RepositoryItem
                            If RepositoryBoxString.Tag = "##categorieutenti##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If RepositoryItemJaggiunto Then Exit Select
                    Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit
                    RepositoryBoxString2.Tag = "##categorieutenti##"

                    For Each Categoria As DatCategoriaBitWise In Sistema.CategorieUtenti
                        RepositoryBoxString2.Items.Add(Categoria.NomeCategoria)
                    Next
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)
                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryBoxString2.DoubleClick, AddressOf ControlloTabella.BottoneCategorieUtenti
                        AddHandler RepositoryBoxString2.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                    End If
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2


                ' Same as user categories, but the names come from the CategorieSO member of this
                ' class, under the "##categorieclientos##" tag.
                Case TipoCampo.CategorieClientOS


                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit = RepositoryItem
                            If RepositoryBoxString.Tag = "##categorieclientos##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If RepositoryItemJaggiunto Then Exit Select
                    Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit
                    RepositoryBoxString2.Tag = "##categorieclientos##"

                    For Each Categoria As DatCategoriaBitWise In CategorieSO
                        RepositoryBoxString2.Items.Add(Categoria.NomeCategoria)
                    Next
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)
                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryBoxString2.DoubleClick, AddressOf ControlloTabella.BottoneCategorieClientOS
                        AddHandler RepositoryBoxString2.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                    End If
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2

                ' Same again, using the CategorieClient member and the "##categorieclient##" tag.
                Case TipoCampo.CategorieClient

                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit Then
                            Dim RepositoryBoxString As DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit = RepositoryItem
                            If RepositoryBoxString.Tag = "##categorieclient##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next
                    If RepositoryItemJaggiunto Then Exit Select
                    Dim RepositoryBoxString2 As New DevExpress.XtraEditors.Repository.RepositoryItemCheckedComboBoxEdit
                    RepositoryBoxString2.Tag = "##categorieclient##"

                    For Each Categoria As DatCategoriaBitWise In CategorieClient
                        RepositoryBoxString2.Items.Add(Categoria.NomeCategoria)
                    Next
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryBoxString2)
                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryBoxString2.DoubleClick, AddressOf ControlloTabella.BottoneCategorieClient
                        AddHandler RepositoryBoxString2.EditValueChanged, AddressOf ControlloTabella.CambioValoreRepository
                    End If
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryBoxString2

                Case TipoCampo.NumeroIntero

                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit Then
                            Dim itemnumerointero As DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit = RepositoryItem
                            If itemnumerointero.Tag = "##numerointero##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = itemnumerointero
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If

                        End If
                    Next

                    If RepositoryItemJaggiunto Then Exit Select

                    Dim RepositoryItemNuovo As New DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit
                    RepositoryItemNuovo.Tag = "###numerointero##"
                    ' Integer columns use a spin editor limited to -32768 through 32767, the
                    ' signed 16-bit range, with no fractional part.
                    RepositoryItemNuovo.IsFloatValue = False
                    RepositoryItemNuovo.MinValue = -32768
                    RepositoryItemNuovo.MaxValue = 32767

                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryItemNuovo.DoubleClick, AddressOf ControlloTabella.BottoneNumeroIntero
                    End If

                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryItemNuovo)

                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryItemNuovo

                Case TipoCampo.NumeroInteroBIG

                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit Then
                            Dim itemnumerointero As DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit = RepositoryItem
                            If itemnumerointero.Tag = "##numerointerob##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = itemnumerointero
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If

                        End If
                    Next

                    If RepositoryItemJaggiunto Then Exit Select

                    Dim RepositoryItemNuovo As New DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit
                    RepositoryItemNuovo.Tag = "###numerointerob##"
                    ' The big-integer variant accepts 0 through 65535, the unsigned 16-bit range.
                    RepositoryItemNuovo.IsFloatValue = False
                    RepositoryItemNuovo.MinValue = 0
                    RepositoryItemNuovo.MaxValue = 65535
                    If Not IsNothing(ControlloTabella) Then

                        AddHandler RepositoryItemNuovo.DoubleClick, AddressOf ControlloTabella.BottoneNumeroInteroBIG
                    End If
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryItemNuovo)

                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryItemNuovo

                ' The mask starts as "P" with 2 decimals. A "ND" parameter sets both: ND 3 gives
                ' mask "P3" and tag "##P3##", while ND 0 gives tag "##P0##" but mask "P". Without
                ' ND the tag is "##P2##" with mask "P".
                Case TipoCampo.Percentuale
                    ' "PC0" in cui 0 valore del parametro nd con valore pari a 0
                    Dim stringamaschera As String = "P"
                    Dim numerodecimali As Integer = 2
                    If Campo.Parametri.ContainsKey("ND") Then
                        numerodecimali = CType(Campo.Parametri("ND"), Integer)
                        stringamaschera = String.Concat("P", Campo.Parametri("ND").ToString)
                        If stringamaschera = "P0" Then stringamaschera = "P"
                    End If
                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemCalcEdit Then
                            Dim itemnumerointero As DevExpress.XtraEditors.Repository.RepositoryItemCalcEdit = RepositoryItem
                            ' The loop switches off mouse-wheel changes on every calc editor it
                            ' visits before stopping, matching or not, so calc editors from the
                            ' decimal and currency branches are touched here as well.
                            itemnumerointero.AllowMouseWheel = False
                            If itemnumerointero.Tag = "##P" & numerodecimali & "##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = itemnumerointero
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If

                        End If
                    Next

                    If RepositoryItemJaggiunto Then Exit Select

                    Dim RepositoryItemNuovo As New DevExpress.XtraEditors.Repository.RepositoryItemCalcEdit


                    RepositoryItemNuovo.Tag = "##P" & numerodecimali & "##"

                    ' A numeric mask with UseMaskAsDisplayFormat makes the cell show the same
                    ' percentage pattern it edits with, and Precision uses the same decimal count.
                    RepositoryItemNuovo.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric
                    RepositoryItemNuovo.Mask.EditMask = stringamaschera
                    RepositoryItemNuovo.Mask.UseMaskAsDisplayFormat = True
                    RepositoryItemNuovo.Precision = numerodecimali
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryItemNuovo)
                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryItemNuovo.DoubleClick, AddressOf ControlloTabella.BottoneNumerovirgola
                    End If
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryItemNuovo


                ' Decimal columns use mask "n" plus the decimal count, default "n2". ND 4 gives
                ' "n4" and tag "##n4##". The "n", "c" and "##P" prefixes keep the decimal,
                ' currency and percentage calc editors from matching each other.
                Case TipoCampo.NumeroVirgola
                    Dim stringamaschera As String = "n2"
                    Dim numerodecimali As Integer = 2
                    If Campo.Parametri.ContainsKey("ND") Then
                        stringamaschera = String.Concat("n", Campo.Parametri("ND").ToString)
                        numerodecimali = CType(Campo.Parametri("ND"), Integer)
                    End If
                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemCalcEdit Then
                            Dim itemnumerovirgola As DevExpress.XtraEditors.Repository.RepositoryItemCalcEdit = RepositoryItem
                            itemnumerovirgola.AllowMouseWheel = False
                            If itemnumerovirgola.Tag = "##" & stringamaschera & "##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = itemnumerovirgola
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If

                        End If
                    Next

                    If RepositoryItemJaggiunto Then Exit Select

                    Dim RepositoryItemNuovo As New DevExpress.XtraEditors.Repository.RepositoryItemCalcEdit


                    RepositoryItemNuovo.Tag = "##" & stringamaschera & "##"

                    RepositoryItemNuovo.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric
                    RepositoryItemNuovo.Mask.EditMask = stringamaschera
                    RepositoryItemNuovo.Mask.UseMaskAsDisplayFormat = True

                    RepositoryItemNuovo.Precision = numerodecimali
                    VistaGriglia.GridControl.RepositoryItems.Add(RepositoryItemNuovo)
                    If Not IsNothing(ControlloTabella) Then
                        AddHandler RepositoryItemNuovo.DoubleClick, AddressOf ControlloTabella.BottoneNumerovirgola
                    End If
                    ColonnaGrigliaAggiunta.ColumnEdit = RepositoryItemNuovo
                Case TipoCampo.Valuta

                    ' Currency format is "c" plus the decimal count, default "c2". The culture
                    ' defaults to "it-IT" and can be replaced by the "CU1" parameter.
                    Dim StringaMascheraFormato As String = "c2"
                    Dim NumeroDecimali As Integer = 2
                    If Campo.Parametri.ContainsKey("ND") Then
                        StringaMascheraFormato = String.Concat("c", Campo.Parametri("ND").ToString)
                        NumeroDecimali = CType(Campo.Parametri("ND"), Integer)
                    End If
                    Dim CULTURA As String = "it-IT"
                    If Campo.Parametri.ContainsKey("CU1") Then CULTURA = CType(Campo.Parametri("CU1"), String)

                    RepositoryItemJaggiunto = False

                    For Each RepositoryItem In VistaGriglia.GridControl.RepositoryItems
                        If TypeOf RepositoryItem Is DevExpress.XtraEditors.Repository.RepositoryItemCalcEdit Then
                            Dim RepositoryCalcEdit As DevExpress.XtraEditors.Repository.RepositoryItemCalcEdit = RepositoryItem
                            RepositoryCalcEdit.AllowMouseWheel = False
                            ' The shared editor is keyed only by the format string. Two columns
                            ' with 2 decimals but different "CU1" cultures therefore share one
                            ' editor, while each keeps its own culture through the column display
                            ' format set below.
                            If RepositoryCalcEdit.Tag = "##" & StringaMascheraFormato & "##" Then
                                ColonnaGrigliaAggiunta.ColumnEdit = RepositoryCalcEdit
                                RepositoryItemJaggiunto = True
                                Exit For
                            End If
                        End If
                    Next


                    If Not (RepositoryItemJaggiunto) Then
                        Dim RepositoryItemNuovoCalc As New DevExpress.XtraEditors.Repository.RepositoryItemCalcEdit


                        RepositoryItemNuovoCalc.Tag = "##" & StringaMascheraFormato & "##"

                        ' The new currency editor sets Precision only and no mask, so how the
                        ' value looks in the cell comes from the column's DisplayFormat.
                        RepositoryItemNuovoCalc.Precision = NumeroDecimali
                        VistaGriglia.GridControl.RepositoryItems.Add(RepositoryItemNuovoCalc)
                        If Not IsNothing(ControlloTabella) Then
                            AddHandler RepositoryItemNuovoCalc.DoubleClick, AddressOf ControlloTabella.BottoneNumeroMoneta
                        End If
                        ColonnaGrigliaAggiunta.ColumnEdit = RepositoryItemNuovoCalc
                    End If


                    ' The custom display format is applied on every call, whether the editor was
                    ' reused or new. The CultureInfo constructor throws for an unknown culture
                    ' name, which ends in the E026 catch.
                    ColonnaGrigliaAggiunta.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom

                    ColonnaGrigliaAggiunta.DisplayFormat.Format = New System.Globalization.CultureInfo(CULTURA)
                    ColonnaGrigliaAggiunta.DisplayFormat.FormatString = StringaMascheraFormato


                ' Global counters get no custom editor and return the column as configured so far.
                Case TipoCampo.ContatoreGlobale
                Case Else
                    ' An unhandled type writes its name into the message and returns Nothing, yet
                    ' the column stays in VistaGriglia.Columns because it was added before the
                    ' Select.
                    errore.MessaggioErrore = "Tipo campo " & Campo.TipoCampo.ToString & " non gestito (AggiungiColonnaGriglia)"
                    Return Nothing
            End Select

            ' Reaching this line means the branch finished or left through Exit Select, with or
            ' without a custom editor.
            Return ColonnaGrigliaAggiunta
        Catch ex As Exception
            ' Any exception sets code "E026" with the exception text and returns Nothing. The
            ' column and any editor registered before the failure stay in the grid.
            errore.CodiceErrore = "E026"
            errore.MessaggioErrore = ex.Message
            Return Nothing
        End Try
    End Function
End Class
