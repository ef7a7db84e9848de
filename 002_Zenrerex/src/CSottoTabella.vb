''' <summary>
''' A lookup field (TipoCampo.SottoTabella) as a control of its own: the text of the chosen row of
''' the table in Parametri("ntab") with its gguid in the companion gguid_ field. Its buttons and
''' typing go to CDati (BottoneRigaSottoTabella: 0 the pop-up, 1 the chosen record, 2 a new record;
''' CambiamentoRigaSottoTabella: typing searches), through the pop-up CBOXSottoTabella that
''' DB.SottoTabelle holds under Chiave, as the vertical grid's rows do.
''' </summary>
Friend Class CSottoTabella

    Public Sub New()
        InitializeComponent()
        TextEdit1.Properties.Buttons.Clear()
        For Each Tipo In {DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, DevExpress.XtraEditors.Controls.ButtonPredefines.Plus, DevExpress.XtraEditors.Controls.ButtonPredefines.Delete}
            TextEdit1.Properties.Buttons.Add(New DevExpress.XtraEditors.Controls.EditorButton With {.Kind = Tipo, .Tag = CStr(TextEdit1.Properties.Buttons.Count)})
        Next
        AddHandler TextEdit1.ButtonClick, AddressOf MMain.DB.BottoneRigaSottoTabella
        AddHandler TextEdit1.EditValueChanging, AddressOf MMain.DB.CambiamentoRigaSottoTabella
        Collega()
    End Sub

    Protected Overrides ReadOnly Property Editor As Control
        Get
            Return TextEdit1
        End Get
    End Property

    ''' <summary>The pop-up is made once per field, as CDati.AggiungiRigaGriglia makes it.</summary>
    Protected Overrides Sub CampoImpostato()
        Chiave = Campo.GGUID & "G"
        If Not MMain.DB.SottoTabelle.ContainsKey(Chiave) Then
            Dim Box As New CBOXSottoTabella With {.Campo = Campo, .Dettaglio = Dettaglio, .Contenitore = New ToolStripDropDown}
            Box.Contenitore.Items.Add(New ToolStripControlHost(Box))
            MMain.DB.SottoTabelle.Add(Chiave, Box)
        End If
        ' The buttons follow the permissions of the source table, as in the vertical grid.
        Dim Sorgente As CDati.CTabellaDB = Nothing
        If Campo.Parametri.ContainsKey("ntab") Then Sorgente = MMain.DB.CreaCTabellaDB(MMain.NT.Sistema, CStr(Campo.Parametri("ntab")))
        Dim Vedi As Boolean = Not IsNothing(Sorgente) AndAlso MMain.NT.NPER(Sorgente.Visualizzabile)
        TextEdit1.Properties.Buttons(0).Visible = Vedi
        TextEdit1.Properties.Buttons(1).Visible = Vedi
        TextEdit1.Properties.Buttons(2).Visible = Vedi AndAlso MMain.NT.NPER(Sorgente.Editabile)
    End Sub

    Public Overrides Property Editabile As Boolean
        Get
            Return MyBase.Editabile
        End Get
        Set(value As Boolean)
            MyBase.Editabile = value
            If Not value Then TextEdit1.Properties.Buttons(2).Visible = False
        End Set
    End Property

End Class
