Friend Class CBoxData


    ''' <summary>
    ''' Il toolstripdropdown che lo contiene. In questo caso serve per poter chiudere la finestra
    ''' </summary>
    Public Contenitore As ToolStripDropDown = Nothing
    Private _RigaAttuale As DataRow = Nothing
    Private _ControlloPadre As IControlloCampo = Nothing
    Private _TabellaPadre As CTabella = Nothing
    Private _Campo As CDati.CCampoControllo = Nothing


    ''' <summary>
    ''' La riga del data table corrente.
    ''' </summary>
    Public Property RigaAttuale As DataRow
        Set(ByVal Value As DataRow)
            ' Passing Nothing is ignored, so the previous row stays current.
            If Not IsNothing(Value) Then
                _RigaAttuale = Value
                ' Campo must be assigned before RigaAttuale, because its column name is read here.
                ' An empty field opens the calendar on the current date and time, and that value
                ' is only written back if the user confirms it.
                If IsDBNull(_RigaAttuale(Campo.NomeCampo)) Then
                    'Mentre se non c'è altro imposta la data attuale.
                    CalendarControl1.EditValue = Now
                Else
                    'Se contiene qualcosa mi avanza alla data contenuta nel campo.
                    CalendarControl1.EditValue = _RigaAttuale(Campo.NomeCampo)
                End If
            End If
        End Set
        Get

            Return _RigaAttuale
        End Get
    End Property

    ''' <summary>
    ''' Riferimento al controllo padre da cui il boxdata è stato aperto.
    ''' </summary>
    Public Property ControlloPadre As IControlloCampo
        Set(ByVal Value As IControlloCampo)
            _ControlloPadre = Value
        End Set
        Get
            Return _ControlloPadre
        End Get
    End Property

    ''' <summary>
    ''' Riferimento alla tabella genitore.
    ''' </summary>
    Public Property TabellaPadre As CTabella
        Set(ByVal Value As CTabella)
            _TabellaPadre = Value
        End Set
        Get
            Return _TabellaPadre
        End Get
    End Property

    ''' <summary>
    ''' Riferimento al campo.
    ''' </summary>
    Public Property Campo As CDati.CCampoControllo
        Set(ByVal Value As CDati.CCampoControllo)
            _Campo = Value
        End Set
        Get
            Return _Campo
        End Get
    End Property

    Public Sub New()
        ' Chiamata richiesta dalla finestra di progettazione.
        InitializeComponent()
        'Più che altro serve per poggiare correttamente i controlli.
        TableLayoutPanel1.Left = 0
        TableLayoutPanel1.Top = 0
        'Questa invece serve per forzare al minimo sostituibile la grandezza del controllo
        Me.Width = TableLayoutPanel1.Width
        ' This shrinks the control from its designer size of 909x555 to the panel's 400x285, so
        ' the pop-up opens at the panel's size.
        Me.Height = TableLayoutPanel1.Height

        CalendarControl1.LookAndFeel.SkinName = MMain.SkinControllo
        Me.BackColor = MMain.NT.ColoreSfondoFinestre
        TableLayoutPanel1.BackColor = MMain.NT.ColoreSfondoFinestre
        TableLayoutPanel2.BackColor = MMain.NT.ColoreSfondoFinestre
        'Qua traduco tutte le scritte.
        SimpleButton4.Text = MMain.NT.TR("OK")
        SimpleButton1.Text = MMain.NT.TR("RESET2")
    End Sub

    Private Sub CalendarControl1_TodayClick(sender As Object, e As EventArgs) Handles CalendarControl1.TodayClick
        ' Now carries the current time too, so Today also moves the clock when time editing is on.
        CalendarControl1.EditValue = Now
    End Sub

    Public WriteOnly Property TipoCalendario() As String
        Set(ByVal Value As String)
            ' Any other value leaves both date and time editing on, as set in the designer.
            Select Case Value
                Case "d"
                    'imposto il controllo come calendario della data
                    CalendarControl1.CalendarTimeEditing = DevExpress.Utils.DefaultBoolean.False
                    Me.TableLayoutPanel1.Width = 300
                Case "t"
                    'imposto il controllo come calendario dell'ora
                    CalendarControl1.CalendarDateEditing = False
                    Me.TableLayoutPanel1.Width = 300
                    Me.TableLayoutPanel1.Height = 250
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Bottone ok. Salva il dato e chiude la finestra.
    ''' </summary>
    Private Sub SimpleButton4_Click(sender As Object, e As EventArgs) Handles SimpleButton4.Click
        'Aggiorno il controllo padre del box data, in questo caso il calendario.
        If Not IsNothing(_ControlloPadre) Then
            _ControlloPadre(False) = CalendarControl1.EditValue
        End If
        'Aggiorno a video.
        If Not IsNothing(RigaAttuale) Then
            ' The "NN" column is flagged on every confirm or reset, even when the value is
            ' unchanged.
            RigaAttuale("NN") = True
            RigaAttuale(Campo.NomeCampo) = CalendarControl1.EditValue
            ' This refreshes the focused grid row, so RigaAttuale is expected to be that row.
            ' TabellaPadre must be set whenever a row is.
            _TabellaPadre.VistaGriglia.RefreshRow(_TabellaPadre.VistaGriglia.FocusedRowHandle)
            'E aggiorno la posizione della tabella padre.
            _TabellaPadre.CambioValoriRiga(Campo, RigaAttuale, True)
        End If
        'In effetti chiude le popup di editazione.
        Contenitore.Close()
    End Sub

    ''' <summary>
    ''' Reset stores DBNull in the row, so the next opening falls back to the current date.
    ''' </summary>
    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        'Aggiorno il controllo padre del box data, in questo caso il calendario.
        If Not IsNothing(_ControlloPadre) Then
            _ControlloPadre(False) = DBNull.Value
        End If
        'Aggiorno a video.
        If Not IsNothing(RigaAttuale) Then
            RigaAttuale("NN") = True
            RigaAttuale(Campo.NomeCampo) = DBNull.Value
            _TabellaPadre.VistaGriglia.RefreshRow(_TabellaPadre.VistaGriglia.FocusedRowHandle)
            'E aggiorno la posizione della tabella padre.
            _TabellaPadre.CambioValoriRiga(Campo, RigaAttuale, True)
        End If
        'In effetti chiude le popup di editazione.
        Contenitore.Close()
    End Sub

    ''' <summary>
    ''' Double-clicking the calendar confirms exactly like the OK button.
    ''' </summary>
    Private Sub CalendarControl1_DoubleClick(sender As Object, e As EventArgs) Handles CalendarControl1.DoubleClick
        'Aggiorno il controllo padre del box data, in questo caso il calendario.
        If Not IsNothing(_ControlloPadre) Then
            _ControlloPadre(False) = CalendarControl1.EditValue
        End If
        'Aggiorno a video.
        If Not IsNothing(RigaAttuale) Then
            RigaAttuale("NN") = True
            RigaAttuale(Campo.NomeCampo) = CalendarControl1.EditValue
            _TabellaPadre.VistaGriglia.RefreshRow(_TabellaPadre.VistaGriglia.FocusedRowHandle)
            'E aggiorno la posizione della tabella padre.
            _TabellaPadre.CambioValoriRiga(Campo, RigaAttuale, True)
        End If
        'In effetti chiude le popup di editazione.
        Contenitore.Close()
    End Sub
End Class
