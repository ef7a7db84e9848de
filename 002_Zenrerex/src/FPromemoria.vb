''' <summary>
''' A reminder on a record: of a card (Dettaglio) or of the focused row of a table (Tabella). Its
''' title and description are templates (Titolo, Descrizione: text with [fields], which the caller
''' fills from the record); its date is the record's date field CapoData when it has one, else the
''' one chosen; the reminder rings ahead of it by the time chosen (NT.CalcolaTempoPromemoria). OK makes
''' Notifica (a new CDati.CNotifica unless one was given to change) and sets PromemoriaCorretto.
''' </summary>
Friend Class FPromemoria

    Public Property Tabella As CTabella
    Public Property Dettaglio As IDettaglio
    Public Property TabellaPadre As String = ""
    Public Property CapoData As String = ""
    Public Property Titolo As String = ""
    Public Property Descrizione As String = ""
    Public Property Notifica As CDati.CNotifica
    Public Property PromemoriaCorretto As Boolean

    Public Sub New()
        InitializeComponent()
        Text = MMain.NT.TR("REMINDER")
        BackColor = MMain.NT.ColoreSfondoFinestre
        SimpleButton1.Text = MMain.NT.TR("OK")
        SimpleButton2.Text = MMain.NT.TR("CANCEL")
        LabelControl1.Text = MMain.NT.TR("TITLE")
        LabelControl2.Text = MMain.NT.TR("DESCRIPTION")
        LabelControl3.Text = MMain.NT.TR("DATE")
        LabelControl4.Text = MMain.NT.TR("REMINDER")
        LabelControl5.Text = MMain.NT.TR("REPEAT")
        LabelControl6.Text = MMain.NT.TR("TYPE")
        For Each V In MMain.DB.TipiTempoPromemoria
            ComboBoxEdit1.Properties.Items.Add(V)
        Next
        For Each V In MMain.DB.TipiRipetizioni
            ComboBoxEdit2.Properties.Items.Add(V)
        Next
        For Each V In MMain.DB.TipiNotifica
            ComboBoxEdit3.Properties.Items.Add(V(0))
        Next
    End Sub

    ''' <summary>The record's row: the card's values, or the table's focused row.</summary>
    Private Function ValoreRecord(Nome As String) As Object
        If Not IsNothing(Dettaglio) Then Return If(Dettaglio.ElencoCampi.ContainsKey(Nome), Dettaglio.ElencoCampi(Nome).ValoreCampo, Nothing)
        Dim R As DataRow = Tabella?.VistaGriglia.GetDataRow(Tabella.VistaGriglia.FocusedRowHandle)
        Return If(Not IsNothing(R) AndAlso R.Table.Columns.Contains(Nome), R(Nome), Nothing)
    End Function

    Private Sub FPromemoria_Load(sender As Object, e As EventArgs) Handles Me.Load
        If IsNothing(Notifica) Then
            Notifica = New CDati.CNotifica With {.TemplateTitolo = Titolo, .TemplateDescrizione = Descrizione, .CampoData = CapoData, .Tipo = CDati.CNotifica.TipiNotifica.Avviso,
                .TabellaPadre = If(TabellaPadre <> "", TabellaPadre, If(Dettaglio?.NomeTabella, Tabella?.NomeTabella)), .GGUIDPadre = CStr(If(ValoreRecord("gguid"), "")), .Uta = MMain.NT.Sistema.IDUtente}
            Dim Data As Object = If(CapoData = "", Nothing, ValoreRecord(MMain.NT.NPAR(CapoData)))
            If TypeOf Data Is Date Then Notifica.DataNotifica = Data
        End If
        TextEdit1.Text = Notifica.TemplateTitolo
        MemoEdit1.Text = Notifica.TemplateDescrizione
        DateTimePicker1.Value = If(Notifica.DataNotifica.Year < 1900, Now, Notifica.DataNotifica)
        DateTimePicker1.Enabled = Notifica.CampoData = ""
        ComboBoxEdit1.Text = MMain.DB.TipiTempoPromemoria(Math.Min(CInt(Notifica.TempoPromemoria), MMain.DB.TipiTempoPromemoria.Count - 1))
        ComboBoxEdit2.Text = MMain.DB.TipiRipetizioni(Math.Min(Notifica.Ripetizione, MMain.DB.TipiRipetizioni.Count - 1))
        ComboBoxEdit3.Text = CStr(MMain.DB.TipiNotifica.First(Function(T) T(1) = Notifica.Tipo OrElse T Is MMain.DB.TipiNotifica.Last)(0))
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        Notifica.TemplateTitolo = TextEdit1.Text
        Notifica.TemplateDescrizione = MemoEdit1.Text
        Notifica.Titolo = TextEdit1.Text
        Notifica.Descrizione = MemoEdit1.Text
        Notifica.DataNotifica = DateTimePicker1.Value
        Notifica.TempoPromemoria = Math.Max(0, MMain.DB.TipiTempoPromemoria.IndexOf(ComboBoxEdit1.Text))
        Notifica.DataPromemoria = MMain.NT.CalcolaTempoPromemoria(Notifica.DataNotifica, Notifica.TempoPromemoria)
        Notifica.Ripetizione = Math.Max(0, MMain.DB.TipiRipetizioni.IndexOf(ComboBoxEdit2.Text))
        Dim Tipo = MMain.DB.TipiNotifica.FirstOrDefault(Function(T) CStr(T(0)) = ComboBoxEdit3.Text)
        If Not IsNothing(Tipo) Then Notifica.Tipo = Tipo(1)
        Notifica.Letto = False
        PromemoriaCorretto = True
        Close()
    End Sub

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click
        Close()
    End Sub

End Class
