''' <summary>
''' Hosts a Lua script editor for a report window, pairing a FastColoredTextBox with an autocomplete
''' menu fed by a command list and a document map beside it. Ctrl+S goes to the parent report's
''' save, and toolbar buttons open find, replace, or a color picker whose choice is inserted as
''' text. On each text change the edited range is restyled, so names added to nomioggetti only take
''' effect on text edited afterwards.
''' </summary>
Friend Class CReportScriptAZ

    Public WithEvents RC As New FastColoredTextBoxNS.FastColoredTextBox
    Private popmenu As FastColoredTextBoxNS.AutocompleteMenu
    Public listacomandi As FEditorScriptLUA.CListaComandi
    Public nomioggetti As New List(Of String)
    Public Pagina As DevExpress.XtraTab.XtraTabPage = Nothing
    Public Testo As String = ""
    Public ReportPadre As FReportScript

    Public Sub New()
        InitializeComponent()

        ' The command list takes both the menu and the editor, so the menu must be built first.
        popmenu = New FastColoredTextBoxNS.AutocompleteMenu(Me.RC)
        listacomandi = New FEditorScriptLUA.CListaComandi(popmenu, Me.RC)
        RC.Margin = New System.Windows.Forms.Padding(0)

        TableLayoutPanel14.Controls.Add(Me.RC, 0, 0)

        Me.RC.Language = FastColoredTextBoxNS.Language.Lua
        ' Dots are part of the pattern, so a qualified name like a.b is completed as one fragment.
        popmenu.SearchPattern = "[\w\.]"
        popmenu.AllowTabKey = True
        popmenu.ShowItemToolTips = True
        popmenu.Items.SetAutocompleteItems(listacomandi)

        Me.RC.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RC.Paddings = New System.Windows.Forms.Padding(0, 5, 0, 0)


        Dim tmpdoc As New FastColoredTextBoxNS.DocumentMap
        tmpdoc.Margin = New System.Windows.Forms.Padding(0)
        ' Target makes the map mirror RC; it sits in column 1, next to the editor in column 0.
        tmpdoc.Target = RC
        TableLayoutPanel14.Controls.Add(tmpdoc, 1, 0)
        tmpdoc.Dock = System.Windows.Forms.DockStyle.Fill

    End Sub

    Private Sub RC_KeyDown(sender As Object, e As KeyEventArgs) Handles RC.KeyDown
        If e.Control AndAlso e.KeyCode = Keys.S Then
            ' ReportPadre must be assigned before the user presses Ctrl+S.
            ReportPadre.SalvaReport()
        End If
    End Sub

    Private Sub RC_TextChanged(sender As Object, e As FastColoredTextBoxNS.TextChangedEventArgs) Handles RC.TextChanged
        ' Words wrapped in asterisks, such as *nome*, get style 2; only the changed range is
        ' scanned.
        e.ChangedRange.SetStyle(RC.Styles(2), "\*[a-z]+\*", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        For Each item In nomioggetti
            ' With word boundaries and IgnoreCase, the name Cliente matches cliente but not
            ' Clienti.
            e.ChangedRange.SetStyle(RC.Styles(3), "\b" & item & "\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Next
    End Sub

    Private Sub NavButton9_ElementClick(sender As Object, e As DevExpress.XtraBars.Navigation.NavElementEventArgs) Handles NavButton9.ElementClick
        RC.ShowFindDialog()
    End Sub

    Private Sub NavButton10_ElementClick(sender As Object, e As DevExpress.XtraBars.Navigation.NavElementEventArgs) Handles NavButton10.ElementClick
        RC.ShowReplaceDialog()
    End Sub

    Private Sub NavButton14_ElementClick(sender As Object, e As DevExpress.XtraBars.Navigation.NavElementEventArgs) Handles NavButton14.ElementClick

        Using frmDialog As New ColorDialog

        If (frmDialog.ShowDialog() <> DialogResult.Cancel) Then
            ' Str puts a leading space before non-negative numbers, and that space is inserted
            ' too.
            RC.InsertText(Str(NT.COLORE(frmDialog.Color)), True)
        End If

        End Using

    End Sub

End Class
