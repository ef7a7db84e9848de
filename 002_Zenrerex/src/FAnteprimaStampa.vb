Imports DevExpress.XtraBars

''' <summary>
''' The print preview that a card's STAMPA verb and LUA Document.show open: it shows the document,
''' prints it, saves it as PDF, and mails it as a PDF to the record's addresses (ElencoMail), with
''' the subject and text of one of the table's mail templates when the card is known.
''' </summary>
Friend Class FAnteprimaStampa

    Public ElencoMail As New List(Of String)
    Public Dettaglio As IDettaglio = Nothing
    Public NomeTabella As String = ""
    ''' <summary>Whether the text may be changed before printing; callers open the preview read-only.</summary>
    Public Edita As Boolean = False

    Public Sub New()
        InitializeComponent()
        Text = NT.TR("PRINTER")
        SimpleButton1.Text = NT.TR("PRINT")
        SimpleButton1.Image = My.Resources.Resources.printer32
        SimpleButton2.Text = NT.TR("SAVE")
        SimpleButton2.Image = My.Resources.Resources.diskette32
        SimpleButton3.Text = NT.TR("SENDMAIL")
        SimpleButton3.Image = My.Resources.Resources.outbox32
        SimpleButton4.Text = NT.TR("CLOSE")
        SimpleButton4.Image = My.Resources.Resources.close32
        For Each B As DevExpress.XtraEditors.SimpleButton In {SimpleButton1, SimpleButton2, SimpleButton3, SimpleButton4}
            B.ImageAlign = ContentAlignment.MiddleLeft
        Next
        BackColor = NT.ColoreSfondoFinestre
    End Sub

    ''' <summary>
    ''' The document shown. Setting it copies the given one, page format included: the callers pass
    ''' the shared FM.TFinale, which the next print or mail template starts again.
    ''' </summary>
    Public Property Testo As TXTextControl.TextControl
        Get
            Return TextControl1
        End Get
        Set(value As TXTextControl.TextControl)
            Dim Dati As Byte() = Nothing
            value.Save(Dati, TXTextControl.BinaryStreamType.XMLFormat)
            TextControl1.Load(Dati, TXTextControl.BinaryStreamType.XMLFormat)
        End Set
    End Property

    Public Function SalvaPDF(Percorso As String, ByRef errore As CPocketSell.CErrore) As Boolean
        errore.Reset()
        Try
            TextControl1.Save(Percorso, TXTextControl.StreamType.AdobePDF)
        Catch ex As Exception
            errore.CodiceErrore = "E480"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function

    Private Function NomeDocumento() As String
        Return NT.RimpiazzaCaratteriVietati(If(LabelControl1.Text <> "", LabelControl1.Text, If(NomeTabella <> "", NomeTabella, NT.TR("PRINTER"))))
    End Function

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        Try
            TextControl1.Print(LabelControl1.Text)
        Catch ex As Exception
            FM.VisualizzaErrore(ex.Message)
        End Try
    End Sub

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click
        Using fil As New SaveFileDialog
            fil.Filter = NT.TR("FILETYPEPDF")
            fil.Title = NT.TR("NAMEFILESAVE")
            fil.FileName = NomeDocumento() & ".pdf"
            If fil.ShowDialog() <> DialogResult.OK OrElse fil.FileName = "" Then Exit Sub
            If Not SalvaPDF(fil.FileName, Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
        End Using
    End Sub

    ''' <summary>With the card known and mail templates for its table, a menu offers an empty mail and each template.</summary>
    Private Sub SimpleButton3_Click(sender As Object, e As EventArgs) Handles SimpleButton3.Click
        Dim dt As DataTable = Nothing
        If Not IsNothing(Dettaglio) Then dt = NT.Sistema.Tabella("SELECT * FROM so_mails WHERE tablename=@p0 AND eli=0 ORDER BY mailname", NomeTabella)
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            InviaMail(Nothing)
            Exit Sub
        End If
        FM.ResettaPopMenu()
        AddHandler FM.AggiungiVocePopMenu(NT.TR("EMPTY2"), New Object() {Nothing}, My.Resources.Resources.inbox32b).ItemClick, AddressOf VoceMail
        For Each rw As DataRow In dt.Rows
            AddHandler FM.AggiungiVocePopMenu(CStr(rw("mailname")), New Object() {New Object() {rw("mailname"), rw("gguid"), rw("mailwindows")}}, My.Resources.Resources.inbox32b).ItemClick, AddressOf VoceMail
        Next
        FM.PM.AddItems(FM.BottoniMenuPop.ToArray)
        FM.PM.ShowPopup(Control.MousePosition)
    End Sub

    Private Sub VoceMail(sender As Object, e As ItemClickEventArgs)
        InviaMail(e.Item.Tag(0))
    End Sub

    ''' <summary>Opens the mail window with the document as a PDF attached; Template is a so_mails row as {mailname, gguid, mailwindows}.</summary>
    Private Sub InviaMail(Template As Object())
        Dim Percorso As String = NT.PercorsoTemp & NomeDocumento() & ".pdf"
        If Not SalvaPDF(Percorso, Errore) Then
            FM.VisualizzaErrore(Errore.MessaggioErrore)
            Exit Sub
        End If
        Dim M As New CInviaMail
        For Each Indirizzo As String In ElencoMail
            M.AddRecipientTo(Indirizzo)
        Next
        M.AddAttachment(Percorso)
        If IsNothing(Template) Then
            M.SendMailPopup(LabelControl1.Text, "")
        Else
            Dim GTM As Object() = NT.GeneraTemplateMail(Dettaglio, Template, Errore)
            M.SendMailPopup(GTM(0), GTM(1))
        End If
    End Sub

    Private Sub SimpleButton4_Click(sender As Object, e As EventArgs) Handles SimpleButton4.Click
        Close()
    End Sub

End Class
