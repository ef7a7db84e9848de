''' <summary>
''' The welcome page (module type Benvenuto): the welcome file of the system (lo_file, gguidrif
''' 'welcome') over the background picture it chose, with the title, the description and the two
''' buttons of the welcome settings, in their colours, as CSistema holds them. A button does its
''' action (CBoxBenvenuto.EseguiAzione). It has no table: Tabella is Nothing, and Cestino,
''' Editabile and NumeroArchivio give 0 and False, as on the dashboard.
''' </summary>
Friend Class CBenvenuto
    Implements IPagina

    Public ReadOnly Property Tabella As CTabella Implements IPagina.Tabella
        Get
            Return Nothing
        End Get
    End Property

    Public Property VisualizzaTabella As Boolean = True Implements IPagina.VisualizzaTabella

    Public Property Cestino() As Integer Implements IPagina.Cestino
        Get
            Return 0
        End Get
        Set(value As Integer)
        End Set
    End Property

    Public Property Editabile() As Boolean Implements IPagina.Editabile
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Property NumeroArchivio() As Integer Implements IPagina.NumeroArchivio
        Get
            Return 0
        End Get
        Set(value As Integer)
        End Set
    End Property

    Public Property PaginaTAB As DevExpress.XtraTab.XtraTabPage Implements IPagina.PaginaTAB

    Public Property TipoModulo As CDati.TipoModulo = CDati.TipoModulo.Nessuno Implements IPagina.TipoModulo

    Private _VoceMenu As FMain.CVoceMenu = Nothing
    ''' <summary>Setting the menu item shows the welcome settings as they are now.</summary>
    Public Property VoceMenu() As FMain.CVoceMenu Implements IPagina.VoceMenu
        Get
            Return _VoceMenu
        End Get
        Set(value As FMain.CVoceMenu)
            _VoceMenu = value
            CaricaBenvenuto()
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub CaricaBenvenuto()
        Dim S As CSistema = NT.Sistema
        BackColor = S.ColoreSfondoBenvenuto
        BackgroundImage = Nothing
        If S.IndiceImmagineBenvenuto > 0 AndAlso S.IndiceImmagineBenvenuto < DB.ImmaginiBenvenuto.Count Then BackgroundImage = DB.ImmaginiBenvenuto(S.IndiceImmagineBenvenuto)(1)
        PictureBox1.Image = Nothing
        Dim File As Byte() = DB.RecuperaFile(S, "*welcome*", "welcome")
        If Not IsNothing(File) Then
            Try
                PictureBox1.Image = Image.FromStream(New IO.MemoryStream(File))
            Catch ex As Exception
                ' A welcome file that is no picture leaves the place empty.
            End Try
        End If
        LabelTitolo.Text = S.TitoloBenvenuto
        LabelTitolo.ForeColor = S.ColoreTitoloBenvenuto
        LabelDescrizione.Text = S.DescrizioneBenvenuto
        LabelDescrizione.ForeColor = S.ColoreDescrizioneBenvenuto
        ImpostaPulsante(Pulsante1, S.TestoPulsanteBenvenuto, S.ColorePulsanteBenvenuto, S.ColoreTestoPulsanteBenvenuto)
        ImpostaPulsante(Pulsante2, S.TestoPulsanteBenvenuto2, S.ColorePulsanteBenvenuto2, S.ColoreTestoPulsanteBenvenuto2)
    End Sub

    ''' <summary>A button without text is not shown.</summary>
    Private Sub ImpostaPulsante(Pulsante As DevExpress.XtraEditors.SimpleButton, Testo As String, Sfondo As Color, ColoreTesto As Color)
        Pulsante.Text = Testo
        Pulsante.Visible = Testo <> ""
        Pulsante.Appearance.BackColor = Sfondo
        Pulsante.Appearance.ForeColor = ColoreTesto
    End Sub

    Private Sub Pulsante1_Click(sender As Object, e As EventArgs) Handles Pulsante1.Click
        CBoxBenvenuto.EseguiAzione(NT.Sistema.AzionePulsanteBenvenuto, NT.Sistema.ParametroPulsanteBenvenuto, NT.Sistema.LinkPulsanteBenvenuto)
    End Sub

    ''' <summary>The second button has no link of its own in the settings: its parameter holds it.</summary>
    Private Sub Pulsante2_Click(sender As Object, e As EventArgs) Handles Pulsante2.Click
        CBoxBenvenuto.EseguiAzione(NT.Sistema.AzionePulsanteBenvenuto2, NT.Sistema.ParametroPulsanteBenvenuto2, "")
    End Sub

    Public Function CaricaDati(StringaSQL As String, ByRef errore As CPocketSell.CErrore) As Boolean Implements IPagina.CaricaDati
        Return True
    End Function

    ''' <summary>No table feeds the page, so no change of data touches it.</summary>
    Public Sub AggiornaDati(NomeTabella As String) Implements IPagina.AggiornaDati
    End Sub

End Class
