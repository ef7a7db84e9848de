' Edits, checks, saves, exports and prints one stored script, held in a DataRow passed through the
' Riga property. Setting Riga loads the decrypted body into RC and the caption, so it must happen
' before any button is used, and CEditor must be set before saving. Saving encrypts the text back
' into the row, saves it through CEditor, recompiles it and swaps the compiled object into the
' NT.Sistema caches. The options button builds a popup menu whose items all route to
' PremoBottonePOP by a command string in their Tag. Nested classes supply a command factory that
' turns every break into a paragraph, and a syntax highlighter that colors tokens from a
' category-to-color table.
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.Services
Imports DevExpress.XtraRichEdit.Commands
Imports DevExpress.CodeParser
Imports System.IO
Imports DevExpress.XtraRichEdit.API.Native
Imports FastColoredTextBoxNS
Imports DevExpress.XtraPrintingLinks
Imports DevExpress.XtraPrinting
Imports System.Drawing.Printing


Partial Friend Class FEditorScript

    Public Sub New()
        MyBase.New()

        'Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        ' Applies the application's shared skin and background color so this window matches the
        ' others.
        LookAndFeel.SkinName = SkinFinestra

        Me.BackColor = NT.ColoreSfondo
        Panel1.BackColor = NT.ColoreSfondo
        TableLayoutPanel1.BackColor = NT.ColoreSfondo

    End Sub

    ''' <summary>
    ''' Host editor of the script grid; saving uses its grid and SalvaRiga without a null check,
    ''' while rename checks it for Nothing first.
    ''' </summary>
    Private _CEditor As CEditorScript = Nothing

    Public Property CEditor As CEditorScript
        Get
            Return _CEditor
        End Get
        Set(value As CEditorScript)
            _CEditor = value
        End Set
    End Property

    Private _Riga As DataRow = Nothing
    ''' <summary>
    ''' Cached copies of the row's name and table; rename changes NomeScript first, and the save
    ''' copies it back into the row.
    ''' </summary>
    Public NomeScript As String = ""
    Public NomeTabella As String = ""


    Public Property Riga As DataRow
        Get
            Return _Riga
        End Get
        Set(value As DataRow)
            _Riga = value

            ' The body is kept encrypted in the row; NT.DECRIPTA here mirrors the NT.CRIPTA call
            ' in the save handler.
            RC.Text = NT.DECRIPTA(Riga.Item("scriptbody"), "")

            NomeScript = _Riga.Item("scriptname")
            NomeTabella = _Riga.Item("tablename")

            ' With a table the caption reads "name (table)", e.g. script "Calc" on table "Orders"
            ' gives "Calc (Orders)"; otherwise just the name.
            If _Riga.Item("tablename") <> "" Then
                Label1.Text = _Riga.Item("scriptname") & " (" & _Riga.Item("tablename") & ")"
                Exit Property
            End If

            Label1.Text = _Riga.Item("scriptname")
            Exit Property

        End Set
    End Property

    Private Sub RichEditControl1_InitializeDocument(sender As Object, e As EventArgs)
    End Sub

    Private Sub SimpleButton3_Click(sender As Object, e As EventArgs) Handles SimpleButton3.Click

        ' Compiles the current text as the row's script type without saving anything; a Nothing
        ' result means failure, and Errore then carries the message shown.
        If IsNothing(NT.GeneraScript(RC.Text, False, CType(_Riga.Item("scripttype"), CEditorScript.TipoScript), Errore)) Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
        Else
            FM.VisualizzaConferma("Script controllato")
        End If


    End Sub

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click


        ' Closes and posts the grid's active editor so any pending cell edit is committed before
        ' this row is changed and saved.
        CEditor.CTabella1.VistaGriglia.CloseEditor()
        CEditor.CTabella1.VistaGriglia.PostEditor()

        _Riga.Item("scriptbody") = NT.CRIPTA(RC.Text, "")
        _Riga.Item("scriptname") = NomeScript

        ' Marks the row with NN = True before handing it to SalvaRiga.
        _Riga.Item("NN") = True

        ' A failed save stops here, so the compiled caches below are never touched for an unsaved
        ' body.
        If Not CEditor.SalvaRiga(_Riga, Errore) Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
            Exit Sub
        End If


        Dim scr As IScript

        ' Recompiles after the row is saved; on failure the new text stays saved but the caches
        ' keep the previous compiled script.
        scr = NT.GeneraScript(RC.Text, False, CType(_Riga.Item("scripttype"), CEditorScript.TipoScript), Errore)
        If IsNothing(scr) Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
            Exit Sub
        End If

        ' ElencoScript entries are read by position: 0 table, 1 type, 2 name, 3 compiled script.
        ' Only the first entry matching all three keys is replaced, so an entry still stored under
        ' an earlier name is left as it is.
        For Each x In NT.Sistema.ElencoScript
            If x(0) = _Riga.Item("tablename") And x(1) = _Riga.Item("scripttype") And x(2) = _Riga.Item("scriptname") Then
                x(3) = scr
                Exit For
            End If
        Next

        ' IndiceScript is keyed "table-type", e.g. table "Orders" with type value 1 gives
        ' "Orders-1"; an existing key is overwritten, but no new key is ever added.
        If NT.Sistema.IndiceScript.ContainsKey(_Riga.Item("tablename") & "-" & _Riga.Item("scripttype")) Then
            NT.Sistema.IndiceScript(_Riga.Item("tablename") & "-" & _Riga.Item("scripttype")) = scr
        End If

        ' In cloud mode the saved change is synchronized silently before the confirmation is
        ' shown.
        If NT.Sistema.Cloud Then
            FM.EseguiSincroSilensioso()
        End If

        FM.VisualizzaConferma(NT.TR("SAVECOMPLETE"))

    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click

        Dim bi As DevExpress.XtraBars.BarItem

        ' Resets FM's shared popup menu before this form's items are added to it.
        FM.ResettaPopMenu()

        Dim lm As List(Of DevExpress.XtraBars.BarItem)
        lm = New List(Of DevExpress.XtraBars.BarItem)

        ' Each Tag array holds the command string that PremoBottonePOP reads from Tag(0); the two
        ' export items are collected in lm and grouped under one Export submenu.
        bi = FM.AggiungiVocePopMenu(NT.TR("FORMATRTF"), New Object() {"ESPORTARTF"}, My.Resources.Resources.file_format_rtf32, False)
        AddHandler bi.ItemClick, AddressOf PremoBottonePOP
        lm.Add(bi)

        bi = FM.AggiungiVocePopMenu(NT.TR("FORMATTXT"), New Object() {"ESPORTATXT"}, My.Resources.Resources.file_format_txt32, False)
        AddHandler bi.ItemClick, AddressOf PremoBottonePOP
        lm.Add(bi)

        FM.AggiungiMenuPopMenu(NT.TR("EXPORT"), My.Resources.Resources.export32, lm, True)

        bi = FM.AggiungiVocePopMenu(NT.TR("PRINTER"), New Object() {"STAMPA"}, My.Resources.Resources.printer32, True)
        AddHandler bi.ItemClick, AddressOf PremoBottonePOP

        bi = FM.AggiungiVocePopMenu(NT.TR("SCRIPTNAME"), New Object() {"NOMESCRIPT"}, My.Resources.Resources.edit32, True)
        AddHandler bi.ItemClick, AddressOf PremoBottonePOP

        ' The popup opens only if items were added, placed 5 pixels below the button's bottom
        ' edge.
        If FM.BottoniMenuPop.Count > 0 Then
            FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
            Dim pos As Point = SimpleButton1.PointToScreen(New Point(0, SimpleButton1.Height + 5))
            FM.PM.ShowPopup(pos)
        End If

    End Sub

    Public Sub PremoBottonePOP(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs)

        ' Dispatches on the command string set in the menu items' Tag; each branch exits on its
        ' own.
        Dim isp = e.Item.Tag(0)
        Dim s As String

        If isp = "NOMESCRIPT" Then
            ' An empty answer, including a cancelled prompt, leaves the name unchanged.
            s = NT.CINPUT(NT.TR("SCRIPTNAME"), NomeScript, False)
            If s = "" Then
                Exit Sub
            End If

            ' The row is changed inside BeginDataUpdate/EndDataUpdate so the grid refreshes once;
            ' the change stays in memory until the save button writes it. Without a host editor
            ' only NomeScript and the caption change.
            If Not IsNothing(CEditor) Then
                CEditor.CTabella1.VistaGriglia.BeginDataUpdate()
                _Riga.Item("scriptname") = s
                _Riga.Item("NN") = True

                CEditor.CTabella1.VistaGriglia.EndDataUpdate()
            End If

            NomeScript = s

            If NomeTabella <> "" Then
                Label1.Text = NomeScript & " (" & NomeTabella & ")"
                Exit Sub
            End If

            Label1.Text = NomeScript
            Exit Sub

        End If

        If isp = "ESPORTARTF" Then

            Dim dlg As New SaveFileDialog
            dlg.Filter = NT.TR("FILETYPERTF")
            dlg.Title = NT.TR("NAMEFILEEXPORT")
            dlg.CheckPathExists = True

            ' The suggested file name comes from the caption with forbidden characters replaced,
            ' so it includes the table name when there is one.
            dlg.FileName = NT.RimpiazzaCaratteriVietati(Label1.Text) & ".rtf"

            Dim res = dlg.ShowDialog()

            ' A cancelled dialog or an empty file name ends the export without writing.
            If dlg.FileName = "" Or Not res = System.Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If


            ' This writes the editor content in RTF format.
            File.WriteAllText(dlg.FileName, RC.Rtf)


            Exit Sub

        End If

        If isp = "ESPORTATXT" Then

            Dim dlg As New SaveFileDialog
            dlg.Filter = NT.TR("FILETYPETXT")
            dlg.Title = NT.TR("NAMEFILEEXPORT")
            dlg.CheckPathExists = True

            dlg.FileName = NT.RimpiazzaCaratteriVietati(Label1.Text) & ".txt"

            Dim res = dlg.ShowDialog()

            If dlg.FileName = "" Or Not res = System.Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If

            ' Writes the editor's plain text as UTF-8.
            RC.SaveToFile(dlg.FileName, System.Text.Encoding.UTF8)
            Exit Sub

        End If

        If isp = "STAMPA" Then
            ' Prints through a preview dialog on A4 portrait, with 38 on every margin.
            Dim _pr As New PrintableComponentLink(New PrintingSystem())
            _pr.Margins = New Margins(38, 38, 38, 38)
            _pr.Landscape = False
            _pr.PaperKind = PaperKind.A4

            _pr.Component = RC
            _pr.Margins.Right = 38
            _pr.Margins.Left = 38
            _pr.Margins.Top = 38
            _pr.Margins.Bottom = 38

            ' CreateDocument(True) builds the pages from RC before the preview opens.
            _pr.CreateDocument(True)
            _pr.ShowPreviewDialog()

            Exit Sub

        End If

    End Sub


    ''' <summary>
    ''' Wraps the editor's own command factory; column, line and page breaks are all turned into
    ''' plain paragraph insertion, so every line of the text is its own paragraph, which
    ''' SetTokenColor relies on when it maps token lines to paragraphs.
    ''' </summary>
    Friend Class CustomRichEditCommandFactoryService
        Implements DevExpress.XtraRichEdit.Services.IRichEditCommandFactoryService

        Private ReadOnly service As DevExpress.XtraRichEdit.Services.IRichEditCommandFactoryService

        Public Sub New(ByVal service As DevExpress.XtraRichEdit.Services.IRichEditCommandFactoryService)
            ' Guard rejects a null inner service at construction, so CreateCommand can always
            ' delegate to it.
            DevExpress.Utils.Guard.ArgumentNotNull(service, "service")
            Me.service = service
        End Sub

        Private Function DevExpress_XtraRichEdit_Services_IRichEditCommandFactoryService_CreateCommand(ByVal id As RichEditCommandId) As DevExpress.XtraRichEdit.Commands.RichEditCommand Implements DevExpress.XtraRichEdit.Services.IRichEditCommandFactoryService.CreateCommand
            If id.Equals(RichEditCommandId.InsertColumnBreak) OrElse id.Equals(RichEditCommandId.InsertLineBreak) OrElse id.Equals(RichEditCommandId.InsertPageBreak) Then
                Return service.CreateCommand(RichEditCommandId.InsertParagraph)
            End If

            Return service.CreateCommand(id)
        End Function
    End Class


    ''' <summary>
    ''' Colors the RichEditControl's text: Execute tokenizes the whole text, then turns each token
    ''' into a colored range and applies them all at once.
    ''' </summary>
    Friend Class SyntaxHighlightService
        Implements DevExpress.XtraRichEdit.Services.ISyntaxHighlightService

        Private ReadOnly editor As DevExpress.XtraRichEdit.RichEditControl
        Private ReadOnly syntaxHighlightInfo As SyntaxHighlightInfo

        Public Sub New(ByVal editor As DevExpress.XtraRichEdit.RichEditControl)
            Me.editor = editor
            Me.syntaxHighlightInfo = New SyntaxHighlightInfo()
        End Sub

        Public Sub ForceExecute() Implements DevExpress.XtraRichEdit.Services.ISyntaxHighlightService.ForceExecute
            Execute()
        End Sub
        Public Sub Execute() Implements DevExpress.XtraRichEdit.Services.ISyntaxHighlightService.Execute
            Dim tokens As DevExpress.CodeParser.TokenCollection = Parse(editor.Text)
            HighlightSyntax(tokens)
        End Sub

        Private Function Parse(ByVal code As String) As DevExpress.CodeParser.TokenCollection
            ' Empty text gives Nothing, which HighlightSyntax treats as nothing to do.
            If String.IsNullOrEmpty(code) Then Return Nothing

            Dim tokenizer As DevExpress.CodeParser.ITokenCategoryHelper = CreateTokenizer()
            If tokenizer Is Nothing Then
                Return New DevExpress.CodeParser.TokenCollection()
            End If

            Return tokenizer.GetTokens(code)
        End Function
        Private Function CreateTokenizer() As DevExpress.CodeParser.ITokenCategoryHelper
            Dim fileName As String = editor.Options.DocumentSaveOptions.CurrentFileName
            ' The file name is always replaced by a temp path ending in ".vb", so the tokenizer is
            ' always picked by the .vb extension, whatever file the editor has open.
            fileName = NT.PercorsoTemp & "temp.vb"

            If String.IsNullOrEmpty(fileName) Then Return Nothing


            Dim result As DevExpress.CodeParser.ITokenCategoryHelper = DevExpress.CodeParser.TokenCategoryHelperFactory.CreateHelperForFileExtensions(System.IO.Path.GetExtension(fileName))
            If result IsNot Nothing Then Return result
            Return Nothing
        End Function

        Private Sub HighlightSyntax(ByVal tokens As DevExpress.CodeParser.TokenCollection)
            If tokens Is Nothing OrElse tokens.Count = 0 Then Return

            Dim doc As Document = editor.Document
            ' The highlight is applied between BeginUpdateCharacters and EndUpdateCharacters, so
            ' the document is updated in a single batch.
            Dim cp As CharacterProperties = doc.BeginUpdateCharacters(0, 1)

            Dim syntaxTokens As List(Of SyntaxHighlightToken) = New List(Of SyntaxHighlightToken)(tokens.Count)
            For Each token As DevExpress.CodeParser.Token In tokens
                HighlightCategorizedToken(token, syntaxTokens)
            Next

            doc.ApplySyntaxHighlight(syntaxTokens)
            doc.EndUpdateCharacters(cp)
        End Sub
        Private Sub HighlightCategorizedToken(ByVal token As DevExpress.CodeParser.CategorizedToken, ByVal syntaxTokens As List(Of SyntaxHighlightToken))
            ' Each token gets its foreground from SyntaxHighlightInfo; the view's back color is
            ' read and passed on, but SetTokenColor does not use it.
            Dim back As Color = editor.ActiveView.BackColor
            Dim foreColor As SyntaxHighlightProperties = syntaxHighlightInfo.CalculateTokenCategoryHighlight(token.Category)
            syntaxTokens.Add(SetTokenColor(token, foreColor, back))
        End Sub
        Private Function SetTokenColor(ByVal token As Token, ByVal foreColor As SyntaxHighlightProperties, ByVal backColor As Color) As SyntaxHighlightToken
            Dim lineCount As Integer = editor.Document.Paragraphs.Count
            If lineCount < token.Range.Start.Line Then Return Nothing

            Dim startPosition As Integer = DocumentHelper.GetParagraphStart(editor.Document.Paragraphs(token.Range.Start.Line - 1))
            Dim start As Integer = startPosition + token.Range.Start.Offset - 1

            ' For a token spanning several lines, the end offset is measured from the start of the
            ' paragraph of its end line.
            If token.Range.[End].Line <> token.Range.Start.Line Then
                startPosition = DocumentHelper.GetParagraphStart(editor.Document.Paragraphs(token.Range.[End].Line - 1))
            End If

            Dim [end] As Integer = startPosition + token.Range.[End].Offset - 1
            Return New SyntaxHighlightToken(start, [end] - start, foreColor)
        End Function
    End Class


    ''' <summary>
    ''' Table from token category to foreground color, built by Reset; every category not listed
    ''' falls back to the Text entry.
    ''' </summary>
    Friend Class SyntaxHighlightInfo
        Private ReadOnly properties As Dictionary(Of DevExpress.CodeParser.TokenCategory, DevExpress.XtraRichEdit.API.Native.SyntaxHighlightProperties)

        Public Sub New()
            properties = New Dictionary(Of DevExpress.CodeParser.TokenCategory, DevExpress.XtraRichEdit.API.Native.SyntaxHighlightProperties)()
            Reset()
        End Sub

        Public Sub Reset()
            ' Clearing first lets Reset rebuild the table from scratch; Dictionary.Add throws on a
            ' duplicate key, so each category may appear only once in this list.
            properties.Clear()

            Add(DevExpress.CodeParser.TokenCategory.Text, DevExpress.Utils.DXColor.Black)
            Add(DevExpress.CodeParser.TokenCategory.Keyword, DevExpress.Utils.DXColor.Blue)
            Add(DevExpress.CodeParser.TokenCategory.[String], DevExpress.Utils.DXColor.Brown)
            Add(DevExpress.CodeParser.TokenCategory.Comment, DevExpress.Utils.DXColor.Green)
            Add(DevExpress.CodeParser.TokenCategory.Identifier, DevExpress.Utils.DXColor.Black)
            Add(DevExpress.CodeParser.TokenCategory.PreprocessorKeyword, DevExpress.Utils.DXColor.Blue)
            Add(DevExpress.CodeParser.TokenCategory.Number, DevExpress.Utils.DXColor.Red)
            Add(DevExpress.CodeParser.TokenCategory.[Operator], DevExpress.Utils.DXColor.Black)
            Add(DevExpress.CodeParser.TokenCategory.Unknown, DevExpress.Utils.DXColor.Black)
            Add(DevExpress.CodeParser.TokenCategory.XmlComment, DevExpress.Utils.DXColor.Gray)
            Add(DevExpress.CodeParser.TokenCategory.CssComment, DevExpress.Utils.DXColor.Green)
            Add(DevExpress.CodeParser.TokenCategory.CssKeyword, DevExpress.Utils.DXColor.Brown)
            Add(DevExpress.CodeParser.TokenCategory.CssPropertyName, DevExpress.Utils.DXColor.Red)
            Add(DevExpress.CodeParser.TokenCategory.CssPropertyValue, DevExpress.Utils.DXColor.Blue)
            Add(DevExpress.CodeParser.TokenCategory.CssSelector, DevExpress.Utils.DXColor.Blue)
            Add(DevExpress.CodeParser.TokenCategory.CssStringValue, DevExpress.Utils.DXColor.Blue)
            Add(DevExpress.CodeParser.TokenCategory.HtmlAttributeName, DevExpress.Utils.DXColor.Red)
            Add(DevExpress.CodeParser.TokenCategory.HtmlAttributeValue, DevExpress.Utils.DXColor.Blue)
            Add(DevExpress.CodeParser.TokenCategory.HtmlComment, DevExpress.Utils.DXColor.Green)
            Add(DevExpress.CodeParser.TokenCategory.HtmlElementName, DevExpress.Utils.DXColor.Brown)
            Add(DevExpress.CodeParser.TokenCategory.HtmlEntity, DevExpress.Utils.DXColor.Gray)
            Add(DevExpress.CodeParser.TokenCategory.HtmlOperator, DevExpress.Utils.DXColor.Black)
            Add(DevExpress.CodeParser.TokenCategory.HtmlServerSideScript, DevExpress.Utils.DXColor.Black)
            Add(DevExpress.CodeParser.TokenCategory.HtmlString, DevExpress.Utils.DXColor.Blue)
            Add(DevExpress.CodeParser.TokenCategory.HtmlTagDelimiter, DevExpress.Utils.DXColor.Blue)
        End Sub

        Private Sub Add(ByVal category As DevExpress.CodeParser.TokenCategory, ByVal foreColor As Color)
            Dim prop As SyntaxHighlightProperties = New SyntaxHighlightProperties()
            prop.ForeColor = foreColor
            properties.Add(category, prop)
        End Sub

        Public Function CalculateTokenCategoryHighlight(ByVal category As DevExpress.CodeParser.TokenCategory) As SyntaxHighlightProperties
            Dim result As SyntaxHighlightProperties = Nothing
            ' A category that is not in the table, such as one added by the parser library, is
            ' drawn with the Text color (black).
            If properties.TryGetValue(category, result) Then Return result
            Return properties(DevExpress.CodeParser.TokenCategory.Text)
        End Function
    End Class

End Class
