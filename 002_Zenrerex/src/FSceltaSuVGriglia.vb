Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraVerticalGrid.Rows

''' <summary>
''' A dialog of typed rows, each under a key. OK raises ControllaValori (a handler refuses by setting
''' ValoriControllati to False) and then closes; closing with X leaves ChiusoConX True.
''' </summary>
Friend Class FSceltaSuVGriglia

    ''' <summary>
    ''' Selects the editor in AggiungiRiga; Testo falls to the plain text editor, and Elenco rows
    ''' are added through AggiungiRigaElenco.
    ''' </summary>
    Public Enum TipoRiga
        Testo = 0
        Password = 1
        Data = 2
        NumeroInteroSegno = 3
        CategorieUtenti = 4
        Elenco = 5
    End Enum

    ''' <summary>
    ''' Raised by OK before the window closes; handlers read the rows through Valore.
    ''' </summary>
    Public Event ControllaValori(ByVal F As FSceltaSuVGriglia)
    Public ValoriControllati As Boolean = True
    Public ChiusoConX As Boolean = True
    ''' <summary>Enter confirms as the OK button does.</summary>
    Public UsaInvio As Boolean = False
    ''' <summary>The system whose categories a CategorieUtenti row offers (NT.Sistema when not set).</summary>
    Public Sistema As CSistema = Nothing

    ''' <summary>
    ''' Righe and Tipi share the same keys; Dictionary.Add throws on a duplicate key, so a key can
    ''' be added only once.
    ''' </summary>
    Private Righe As New Dictionary(Of String, EditorRow)
    Private Tipi As New Dictionary(Of String, TipoRiga)
    ' A password row shows one * per character; the typed text is kept here.
    Private Password As New Dictionary(Of String, String)

    ''' <summary>
    ''' The initial value goes through the Valore setter after the row exists, so a password's
    ''' initial value is stored and masked.
    ''' </summary>
    Public Sub AggiungiRiga(ByVal Etichetta As String, ByVal Chiave As String, ByVal Tipo As TipoRiga, ByVal ValoreIniziale As Object)
        Dim Editor As RepositoryItem
        Select Case Tipo
            Case TipoRiga.Password
                Editor = New RepositoryItemTextEdit With {.PasswordChar = "*"c}
            Case TipoRiga.Data
                Editor = New RepositoryItemDateEdit
            Case TipoRiga.NumeroInteroSegno
                Editor = New RepositoryItemSpinEdit With {.IsFloatValue = False}
            Case TipoRiga.CategorieUtenti
                Dim Categorie As New RepositoryItemCheckedComboBoxEdit
                ' The list holds category names only, taken from Sistema or, when that is Nothing,
                ' from NT.Sistema.
                For Each Categoria In If(Sistema, MMain.NT.Sistema).CategorieUtenti
                    Categorie.Items.Add(Categoria.NomeCategoria)
                Next
                Editor = Categorie
            Case Else
                Editor = New RepositoryItemTextEdit
        End Select
        AggiungiEditorRow(Etichetta, Chiave, Tipo, Editor)
        Valore(Chiave) = ValoreIniziale
    End Sub

    ''' <summary>
    ''' A list row gets no initial value and starts empty.
    ''' </summary>
    Public Sub AggiungiRigaElenco(ByVal Etichetta As String, ByVal Chiave As String, ByVal Valori As List(Of String))
        Dim Editor As New RepositoryItemComboBox
        For Each v In Valori
            Editor.Items.Add(v)
        Next
        AggiungiEditorRow(Etichetta, Chiave, TipoRiga.Elenco, Editor)
    End Sub

    Private Sub AggiungiEditorRow(ByVal Etichetta As String, ByVal Chiave As String, ByVal Tipo As TipoRiga, ByVal Editor As RepositoryItem)
        ' The Tag keeps the key, so the editor events can find a focused row's type and password
        ' again.
        Dim Riga As New EditorRow With {.Height = 25, .Tag = Chiave}
        Riga.Properties.Caption = Etichetta
        Riga.Properties.RowEdit = Editor
        Righe.Add(Chiave, Riga)
        Tipi.Add(Chiave, Tipo)
        If Tipo = TipoRiga.Password Then Password.Add(Chiave, "")
        VGridControl1.Rows.Add(Riga)
    End Sub

    Public Property Valore(ByVal Chiave As String) As Object
        Get
            ' A password row returns the kept text, not the stars shown in the cell.
            If Tipi(Chiave) = TipoRiga.Password Then Return Password(Chiave)
            ' A text row never typed in reads as the empty text its editor shows.
            If Tipi(Chiave) = TipoRiga.Testo Then Return If(Righe(Chiave).Properties.Value, "")
            Return Righe(Chiave).Properties.Value
        End Get
        Set(value As Object)
            If Tipi(Chiave) = TipoRiga.Password Then
                Password(Chiave) = If(value, "").ToString
                ' The cell gets as many stars as the text has characters: "abc" is shown as "***".
                value = New String("*"c, Password(Chiave).Length)
            End If
            Righe(Chiave).Properties.Value = value
        End Set
    End Property

    Public Function TipoCampoRiga(ByVal Chiave As String) As TipoRiga
        Return Tipi(Chiave)
    End Function

    Private Sub FSceltaSuVGriglia_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SimpleButton1.Text = MMain.NT.TR("OK")
        ' With AcceptButton set, Enter clicks OK.
        If UsaInvio Then AcceptButton = SimpleButton1
    End Sub

    ' A password is typed again from empty each time its editor opens.
    Private Sub VGridControl1_ShowingEditor(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles VGridControl1.ShowingEditor
        Dim Riga = VGridControl1.FocusedRow
        ' Clearing the password when its editor opens means an edit never starts from the stars.
        If Riga IsNot Nothing AndAlso Tipi(Riga.Tag) = TipoRiga.Password Then Valore(Riga.Tag) = ""
    End Sub

    Private Sub VGridControl1_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles VGridControl1.CellValueChanged
        ' Typed text goes through the setter, which keeps it in Password and puts stars of the
        ' same length in the cell.
        If Tipi(e.Row.Tag) = TipoRiga.Password Then Valore(e.Row.Tag) = e.Value
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        ' Closing the editor commits the value being typed, so handlers see it and a password is
        ' stored first.
        VGridControl1.CloseEditor()
        ' Reset to True on every click, so a refusal from an earlier click does not carry over.
        ValoriControllati = True
        RaiseEvent ControllaValori(Me)
        If Not ValoriControllati Then Exit Sub
        ' Only this path clears ChiusoConX; every other way of closing leaves it True.
        ChiusoConX = False
        Close()
    End Sub

End Class
