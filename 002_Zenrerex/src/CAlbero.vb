''' <summary>
''' A tree field (TipoCampo.Albero) as a control of its own: the name of the chosen node of the tree
''' Parametri("TREE") names, its gguid in the companion gguid_ field. The button opens the tree
''' pop-up CBoxAlbero that DB.BoxAlbero holds under Chiave (CDati.BottoneSceltaAlbero).
''' </summary>
Friend Class CAlbero

    Public Sub New()
        InitializeComponent()
        TextEdit1.Properties.Buttons.Clear()
        TextEdit1.Properties.Buttons.Add(New DevExpress.XtraEditors.Controls.EditorButton With {.Kind = DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, .Tag = "0"})
        AddHandler TextEdit1.ButtonClick, AddressOf MMain.DB.BottoneSceltaAlbero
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
        If MMain.DB.BoxAlbero.ContainsKey(Chiave) Then Exit Sub
        Dim Box As New CBoxAlbero With {.Campo = Campo, .Contenitore = New ToolStripDropDown}
        If Campo.Parametri.ContainsKey("TREE") Then Box.CaricaAlbero(CStr(Campo.Parametri("TREE")), MMain.Errore)
        Box.Contenitore.Items.Add(New ToolStripControlHost(Box))
        MMain.DB.BoxAlbero.Add(Chiave, Box)
    End Sub

    Public Overrides Property Editabile As Boolean
        Get
            Return MyBase.Editabile
        End Get
        Set(value As Boolean)
            MyBase.Editabile = value
            TextEdit1.Properties.Buttons(0).Visible = value
        End Set
    End Property

End Class
