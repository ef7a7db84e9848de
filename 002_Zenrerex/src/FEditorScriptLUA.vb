Imports FastColoredTextBoxNS
Imports Newtonsoft.Json

''' <summary>
''' The LUA editor: a row of so_scriptslua opened from CEditorScriptLUA (Riga set, saved through
''' CEditor.SalvaRiga), or the standalone console of the main window (Riga Nothing, nothing to save).
''' The body is stored as NT.CRIPTA of {"D-ONE", "BODY"}, the form CLUA.GeneraScript reads.
''' </summary>
Partial Friend Class FEditorScriptLUA

    ''' <summary>A piece of LUA code offered for insertion: Tipo 0 built in, 1 from data\fragments_lua.xml.</summary>
    Public Class DatFrammento
        Public Categoria As String = ""
        Public Descrizione As String = ""
        Public Corpo As String = ""
        Public Tipo As Integer = 0
    End Class

    ''' <summary>
    ''' The autocomplete list: the commands of CLUA's objects as NT.ComandiLua describes them. An item
    ''' inserts the command without its "*result* =" part and is offered for the object's name typed
    ''' without the asterisks of a placeholder.
    ''' </summary>
    Public Class CListaComandi
        Implements IEnumerable(Of AutocompleteItem)
        Private Shared ReadOnly Oggetti As String() = {"dataview", "viewrow", "dataform", "datatable", "datafield", "datarow", "document", "tableview",
            "database", "output", "utility", "program", "xmldocument", "xmlelement", "xmlattribute", "fileinfo", "errorn", "table", "reporttable", "filtertable"}
        Private ReadOnly Voci As New List(Of AutocompleteItem)

        Public Sub New(popmenu As AutocompleteMenu, RC As FastColoredTextBox)
            For Each Oggetto As String In Oggetti
                For Each C As CPocketSell.TipComandoLua In NT.ComandiLua(Oggetto)
                    Dim Testo As String = C.Comando
                    If Testo.Contains(" = ") Then Testo = Mid(Testo, InStr(Testo, " = ") + 3)
                    Voci.Add(New AutocompleteItem(System.Text.RegularExpressions.Regex.Replace(Testo, "^\*(\w+)\*\.", "$1."), -1, C.Comando, C.Comando, C.Descrizione))
                Next
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of AutocompleteItem) Implements IEnumerable(Of AutocompleteItem).GetEnumerator
            Return Voci.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public CEditor As CEditorScriptLUA = Nothing
    Private _Riga As DataRow = Nothing
    Private DONE As String = "0"
    Private ReadOnly Popmenu As AutocompleteMenu

    Public Sub New()
        InitializeComponent()
        LookAndFeel.SkinName = SkinFinestra
        Me.BackColor = NT.ColoreSfondo
        Panel1.BackColor = NT.ColoreSfondo
        TableLayoutPanel1.BackColor = NT.ColoreSfondo
        SimpleButton2.Text = NT.TR("SAVE")
        SimpleButton3.Text = NT.TR("EXECUTE")
        NavButton1.Caption = NT.TR("SEARCH")
        NavButton3.Caption = NT.TR("EXECUTE")
        NavButton4.Caption = NT.TR("COLOR")
        MemoEdit1.Properties.ReadOnly = True

        Popmenu = New AutocompleteMenu(RC)
        ' The dot belongs to the word, so object.member is completed as one.
        Popmenu.SearchPattern = "[\w\.]"
        Popmenu.AllowTabKey = True
        Popmenu.ShowItemToolTips = True
        Popmenu.Items.SetAutocompleteItems(New CListaComandi(Popmenu, RC))
    End Sub

    ''' <summary>The so_scriptslua row edited; Nothing for the console.</summary>
    Public Property Riga As DataRow
        Get
            Return _Riga
        End Get
        Set(value As DataRow)
            _Riga = value
            If IsNothing(value) Then Exit Property
            Dim Dic As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(NT.DECRIPTA(value("scriptbody"), ""))
            DONE = Dic("D-ONE")
            RC.Text = Dic("BODY")
            Label1.Text = value("scriptname") & If(value("tablename") <> "", " (" & value("tablename") & ")", "")
        End Set
    End Property

    ''' <summary>Fills the fragments by category, applies the system's LUA font and colours, and sends the
    ''' scripts' output to this window.</summary>
    Public Sub aggiorna()
        MMain.CaricaFrammentiLUA()
        AccordionControl1.BeginUpdate()
        AccordionControl1.Elements.Clear()
        For Each Categoria As String In FrammentiLUA.Keys
            Dim Gruppo As DevExpress.XtraBars.Navigation.AccordionControlElement = AccordionControl1.AddGroup()
            Gruppo.Text = Categoria
            For Each F As DatFrammento In FrammentiLUA(Categoria)
                Dim Voce As DevExpress.XtraBars.Navigation.AccordionControlElement = Gruppo.Elements.Add()
                Voce.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
                Voce.Text = F.Descrizione
                Voce.Tag = F
                AddHandler Voce.Click, AddressOf InserisciFrammento
            Next
        Next
        AccordionControl1.EndUpdate()

        RC.Font = NT.Sistema.FontLUA
        If NT.Sistema.DarkModeLUA Then
            RC.BackColor = Color.FromArgb(30, 30, 30)
            RC.ForeColor = Color.Gainsboro
        End If
        LUA.GestoreOutput.Testo = MemoEdit1
    End Sub

    Private Sub InserisciFrammento(sender As Object, e As EventArgs)
        RC.InsertText(CType(CType(sender, DevExpress.XtraBars.Navigation.AccordionControlElement).Tag, DatFrammento).Corpo, True)
        RC.Focus()
    End Sub

    ''' <summary>The body as the code stores it (CLUA.PreparaScript turns "!=" into LUA's "~=").</summary>
    Private Function CorpoCriptato() As String
        Dim Dic As New Dictionary(Of String, String) From {{"D-ONE", DONE}, {"BODY", LUA.PreparaScript(RC.Text)}}
        Return NT.CRIPTA(JsonConvert.SerializeObject(Dic))
    End Function

    Private Sub Salva()
        If IsNothing(_Riga) OrElse IsNothing(CEditor) Then Exit Sub
        CEditor.CTabella1.VistaGriglia.CloseEditor()
        CEditor.CTabella1.VistaGriglia.PostEditor()
        _Riga("scriptbody") = CorpoCriptato()
        _Riga("NN") = True
        If Not CEditor.SalvaRiga(_Riga, Errore) Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
            Exit Sub
        End If
        If NT.Sistema.Cloud Then FM.EseguiSincroSilensioso()
        FM.VisualizzaConferma(NT.TR("SAVECOMPLETE"))
    End Sub

    ''' <summary>Runs the text: the console as a bare script, a row with its event's objects.</summary>
    Private Sub Esegui()
        MemoEdit1.Text = ""
        LUA.GestoreOutput.Testo = MemoEdit1
        Dim S As CLUA.CScriptLUA
        If IsNothing(_Riga) Then
            S = LUA.InizializzaScript("")
            S.CorpoScript = LUA.PreparaScript(RC.Text)
        Else
            S = LUA.GeneraScript(_Riga("gguid"), CorpoCriptato(), _Riga("scripttype"), Errore)
        End If
        If IsNothing(S) OrElse Not LUA.Esegui(S, Errore) Then
            LUA.GestoreOutput.print("!! " & Errore.MessaggioErrore)
            FM.VisualizzaErrore(Errore.MessaggioErrore)
        End If
    End Sub

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click
        Salva()
    End Sub

    Private Sub SimpleButton3_Click(sender As Object, e As EventArgs) Handles SimpleButton3.Click
        Esegui()
    End Sub

    Private Sub NavButton3_ElementClick(sender As Object, e As DevExpress.XtraBars.Navigation.NavElementEventArgs) Handles NavButton3.ElementClick
        Esegui()
    End Sub

    Private Sub NavButton1_ElementClick(sender As Object, e As DevExpress.XtraBars.Navigation.NavElementEventArgs) Handles NavButton1.ElementClick
        RC.ShowFindDialog()
    End Sub

    Private Sub NavButton2_ElementClick(sender As Object, e As DevExpress.XtraBars.Navigation.NavElementEventArgs) Handles NavButton2.ElementClick
        RC.ShowReplaceDialog()
    End Sub

    Private Sub NavButton4_ElementClick(sender As Object, e As DevExpress.XtraBars.Navigation.NavElementEventArgs) Handles NavButton4.ElementClick
        Using Dialogo As New ColorDialog
            If Dialogo.ShowDialog() <> DialogResult.Cancel Then RC.InsertText(NT.COLORE(Dialogo.Color).ToString, True)
        End Using
    End Sub

    Private Sub RC_KeyDown(sender As Object, e As KeyEventArgs) Handles RC.KeyDown
        If e.Control AndAlso e.KeyCode = Keys.S AndAlso SimpleButton2.Enabled Then Salva()
    End Sub

    Private Sub FEditorScriptLUA_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If LUA.GestoreOutput.Testo Is MemoEdit1 Then LUA.GestoreOutput.Testo = Nothing
    End Sub

End Class
