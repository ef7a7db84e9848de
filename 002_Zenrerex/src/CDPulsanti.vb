' Shows configurable action buttons inside Panel1 as a dashboard widget, driven by the BUTTONS
' array in Parametri. AggiornaDati creates one SimpleButton per JSON entry on its first call and
' afterwards only re-runs the layout, which also runs on every resize. AllineaPulsanti packs the
' buttons left to right into rows by their width code, spreads the rows over the panel height and
' trims edges to leave gaps. ImpostaParametri edits the array through a dialog and, on
' confirmation, disposes the current buttons so that AggiornaDati rebuilds them. A click runs the
' ACTIONS array of the pressed button.
Imports Newtonsoft.Json.Linq

Partial Class CDPulsanti
    Implements IWidget

    ''' <summary>
    ''' Buttons in creation order, which is also their layout order; each Tag is a two-element array
    ''' holding the source JObject and the row number set by the last layout.
    ''' </summary>
    Dim ListaPulsanti As New List(Of DevExpress.XtraEditors.SimpleButton)

    Private Sub PremutoBottone(sender As Object, e As EventArgs)
        ' The button's JSON entry sits at Tag(0), and its ACTIONS array is handed over with
        ' Nothing as the first argument.
        Dim act = DirectCast(DirectCast(sender, DevExpress.XtraEditors.SimpleButton).Tag(0)("ACTIONS"), JArray)
        MMain.NT.PulsanteAzioniPulsante(Nothing, act)
    End Sub

    ''' <summary>
    ''' Lays out every button with a 20-pixel margin on each side: widths come from the L code, rows
    ''' wrap when the next button would exceed the usable width, heights are then shared evenly by
    ''' the rows, and finally edges are trimmed so that neighbours sit 10 pixels apart.
    ''' </summary>
    Private Sub AllineaPulsanti()
        Try
            Panel1.SuspendLayout()
            Dim L = Panel1.Width
            Dim Y = 20.0F
            Dim Riga As Integer = 1
            Dim Righe As New Dictionary(Of Integer, List(Of DevExpress.XtraEditors.SimpleButton))
            ' Usable width after both margins; a panel narrower than 40 pixels gets no layout at
            ' all.
            Dim LX = L - 40.0F
            If LX < 0 Then
                Panel1.ResumeLayout()
                Exit Sub
            End If
            Dim LB = MMain.AltezzaControlloStandard
            Dim XP = 20.0F

            For Each pn In ListaPulsanti
                Dim lP As Single = 0.0F
                ' L codes map to full, half, quarter and eighth of the usable width; any other
                ' value leaves the width at 0.
                Select Case CInt(DirectCast(pn.Tag(0), JObject)("L"))
                    Case 1 : lP = LX
                    Case 2 : lP = LX / 2.0F
                    Case 3 : lP = LX / 4.0F
                    Case 4 : lP = LX / 8.0F
                End Select
                ' XP - 20 is the width already used in this row, so a button wraps when that width
                ' plus its own exceeds LX. With LX = 400 and three half buttons, the second gives
                ' 220 + 200 - 20 = 400 and fits, while the third gives 420 + 200 - 20 = 600 and
                ' starts row 2 at XP = 20.
                If (XP + lP - 20.0F) > LX Then
                    Riga = Riga + 1 : XP = 20.0F : Y = Y + LB
                End If
                pn.Left = XP : pn.Width = lP
                pn.Top = Y : pn.Height = LB
                ' The row number goes into a fresh Tag array so that the height pass below can
                ' read it; Tag(0) keeps the JSON entry.
                pn.Tag = {pn.Tag(0), Riga}
                XP = XP + lP
                If Not Righe.ContainsKey(Riga) Then
                    Righe.Add(Riga, New List(Of DevExpress.XtraEditors.SimpleButton))
                End If
                Righe(Riga).Add(pn)
            Next
            ' With a single row every button takes the whole inner height, and the per-row height
            ' split is skipped.
            If Riga = 1 Then
                ' una sola riga
                For Each pn In ListaPulsanti
                    pn.Height = Panel1.Height - 40
                Next
                GoTo Fine
            End If
            ' Rows share the inner height equally and stack down from the top margin; for example,
            ' Height 240 with 2 rows gives 100 each, with tops at 20 and 120.
            LB = (Panel1.Height - 40) / Riga
            For Each pn In ListaPulsanti
                pn.Height = LB
                If pn.Tag(1) = 1 Then
                    pn.Top = 20
                Else
                    pn.Top = 20 + (pn.Height * (pn.Tag(1) - 1))
                End If
            Next

Fine:
            ' Gap pass: the first row loses 5 at the bottom, the last row moves down 5 and loses
            ' 5, and middle rows lose 5 at each end. Within a row the first button loses 5 on the
            ' right, the last moves right 5 and loses 5, middle buttons shrink on both sides, and
            ' a lone button keeps its size. Two adjacent 200-wide buttons therefore span 20–215
            ' and 225–420.
            If Riga > 1 Then
                Dim Chiavi = New List(Of Integer)(Righe.Keys)
                For Each k In Chiavi
                    Select Case k
                        Case 1
                            For i = 0 To Righe(k).Count - 1
                                ' prima riga
                                Righe(k)(i).Height = Righe(k)(i).Height - 5
                                If i = 0 And i = Righe(k).Count - 1 Then
                                    'unico pulsante su riga
                                ElseIf i = 0 Then
                                    Righe(k)(i).Width = Righe(k)(i).Width - 5
                                ElseIf i = Righe(k).Count - 1 Then
                                    Righe(k)(i).Width = Righe(k)(i).Width - 5
                                    Righe(k)(i).Left = Righe(k)(i).Left + 5
                                Else
                                    Righe(k)(i).Width = Righe(k)(i).Width - 10
                                    Righe(k)(i).Left = Righe(k)(i).Left + 5
                                End If
                            Next
                        ' Riga is greater than 1 in this branch, so this case matches only the
                        ' last row.
                        Case Riga
                            For i = 0 To Righe(k).Count - 1
                                Righe(k)(i).Top = Righe(k)(i).Top + 5
                                Righe(k)(i).Height = Righe(k)(i).Height - 5
                                If i = 0 And i = Righe(k).Count - 1 Then
                                    'unico pulsante su riga
                                ElseIf i = 0 Then
                                    Righe(k)(i).Width = Righe(k)(i).Width - 5
                                ElseIf i = Righe(k).Count - 1 Then
                                    Righe(k)(i).Width = Righe(k)(i).Width - 5
                                    Righe(k)(i).Left = Righe(k)(i).Left + 5
                                Else
                                    Righe(k)(i).Width = Righe(k)(i).Width - 10
                                    Righe(k)(i).Left = Righe(k)(i).Left + 5
                                End If
                            Next
                        Case Else
                            For i = 0 To Righe(k).Count - 1
                                Righe(k)(i).Top = Righe(k)(i).Top + 5
                                Righe(k)(i).Height = Righe(k)(i).Height - 10
                                If i = 0 And i = Righe(k).Count - 1 Then
                                    'unico pulsante su riga
                                ElseIf i = 0 Then
                                    Righe(k)(i).Width = Righe(k)(i).Width - 5
                                ElseIf i = Righe(k).Count - 1 Then
                                    Righe(k)(i).Width = Righe(k)(i).Width - 5
                                    Righe(k)(i).Left = Righe(k)(i).Left + 5
                                Else
                                    Righe(k)(i).Width = Righe(k)(i).Width - 10
                                    Righe(k)(i).Left = Righe(k)(i).Left + 5
                                End If
                            Next
                    End Select
                Next
            Else
                ' una riga
                Dim Chiavi = New List(Of Integer)(Righe.Keys)
                ' Only horizontal gaps are applied here, because the single row already fills the
                ' inner height.
                For Each k In Chiavi
                    For i = 0 To Righe(k).Count - 1
                        If i = 0 And i = Righe(k).Count - 1 Then
                            'unico pulsante su riga
                        ElseIf i = 0 Then
                            Righe(k)(i).Width = Righe(k)(i).Width - 5
                        ElseIf i = Righe(k).Count - 1 Then
                            Righe(k)(i).Width = Righe(k)(i).Width - 5
                            Righe(k)(i).Left = Righe(k)(i).Left + 5
                        Else
                            Righe(k)(i).Width = Righe(k)(i).Width - 10
                            Righe(k)(i).Left = Righe(k)(i).Left + 5
                        End If
                    Next
                Next
            End If

            Panel1.ResumeLayout()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub AggiornaDati(NomeTabella As String) Implements IWidget.AggiornaDati
        ' Buttons are built only once, and later calls just redo the layout; ImpostaParametri
        ' empties ListaPulsanti to force a rebuild.
        If ListaPulsanti.Count > 0 Then
            AllineaPulsanti()
            Exit Sub
        End If
        ' TryGetValue serves only as an existence check; without BUTTONS the widget stays empty.
        If _Parametri.TryGetValue("BUTTONS", Nothing) Then
            For Each p As JObject In _Parametri("BUTTONS")
                ' An entry whose fields fail to read or convert is skipped, and the others are
                ' still built.
                Try
                    Dim np As New DevExpress.XtraEditors.SimpleButton
                    ' Row 1 is a placeholder until AllineaPulsanti assigns the real row.
                    np.Tag = {p, 1}
                    np.Font = New Font("Calibri", 12)
                    np.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.UltraFlat
                    np.LookAndFeel.UseDefaultLookAndFeel = False
                    np.Text = p("LABEL").ToString
                    np.Appearance.ForeColor = MMain.NT.COLORE(CInt(p("CDT")))
                    np.Appearance.BackColor = MMain.NT.COLORE(CInt(p("CDS")))
                    ' IMAGE 0 means no icon; otherwise element 4 of the icon entry keyed by the
                    ' number as text is used.
                    If CInt(p("IMAGE")) <> 0 Then
                        np.Image = MMain.DB.TipiIconeMenu(CStr(CInt(p("IMAGE"))))(4)
                    End If
                    AddHandler np.Click, AddressOf PremutoBottone
                    Panel1.Controls.Add(np)
                    ListaPulsanti.Add(np)
                Catch ex As Exception
                End Try
            Next
            ' Layout runs once after every entry has been processed, so rows are computed over the
            ' whole set.
            AllineaPulsanti()
        End If
    End Sub

    ''' <summary>
    ''' Exposes the control's own Tag, which PictureBox1_Click reads as the host Panel.
    ''' </summary>
    Public Property TagC As Object Implements IWidget.TagC
        Get
            Return MyBase.Tag
        End Get
        Set(value As Object)
            MyBase.Tag = value
        End Set
    End Property
    Public Property DockC As DockStyle Implements IWidget.DockC
        Set(value As DockStyle)
            MyBase.Dock = value
        End Set
        Get
            Return MyBase.Dock
        End Get
    End Property
    Private _Padre As CDashBoard
    Public Property Padre As CDashBoard Implements IWidget.Padre
        Get
            Return _Padre
        End Get
        Set(value As CDashBoard)
            _Padre = value
        End Set
    End Property
    ''' <summary>
    ''' Fixed to the buttons widget type and exposed read-only.
    ''' </summary>
    Private _TipoWidget As CDashBoard.TipoWidget = CDashBoard.TipoWidget.Pulsanti
    Public ReadOnly Property TipoWidget As CDashBoard.TipoWidget Implements IWidget.TipoWidget
        Get
            Return _TipoWidget
        End Get
    End Property
    Private _NomeWidget As String = MMain.NT.TR("NOTHINGA")
    Property NomeWidget As String Implements IWidget.NomeWidget
        Get
            Return _NomeWidget
        End Get
        Set(value As String)
            _NomeWidget = value
        End Set
    End Property
    Private _Parametri As New JObject
    Property Parametri As JObject Implements IWidget.Parametri
        Get
            Return _Parametri
        End Get
        Set(value As JObject)
            _Parametri = value
        End Set
    End Property

    ''' <summary>
    ''' Copies each BUTTONS entry into a row of the dialog's table and shows the dialog modally.
    ''' Only if the dialog reports valid parameters does it rebuild BUTTONS from the remaining rows
    ''' and recreate the buttons.
    ''' </summary>
    Public Sub ImpostaParametri() Implements IWidget.ImpostaParametri
        Dim ftm As New FPulsantiWidget
        Dim ik As Integer = 0
        If _Parametri.TryGetValue("BUTTONS", Nothing) Then
            With ftm.CTabella1.TabellaDati
                For Each p As JObject In _Parametri("BUTTONS")
                    Dim rw = .NewRow
                    rw("ind") = ik
                    rw("NN") = False
                    rw("CC") = 0
                    rw("gguid") = Guid.NewGuid.ToString
                    rw("label") = p("LABEL").ToString
                    rw("ticona") = MMain.DB.TipiIconeMenu(CStr(p("IMAGE")))(0)
                    ' Missing or non-numeric colour codes fall back to 0 instead of dropping the
                    ' row.
                    Try
                        rw("forecolor") = CInt(p("CDT"))
                        rw("backcolor") = CInt(p("CDS"))
                    Catch ex As Exception
                        rw("forecolor") = 0
                        rw("backcolor") = 0
                    End Try
                    ' The width code is shown as a translated label, and saving maps the same
                    ' labels back, so both Select blocks and the L codes in AllineaPulsanti must
                    ' stay in step.
                    Select Case CInt(p("L"))
                        Case 1 : rw("larghezza") = MMain.NT.TR("FULL")
                        Case 2 : rw("larghezza") = MMain.NT.TR("HALF")
                        Case 3 : rw("larghezza") = MMain.NT.TR("AQUARTER")
                        Case 4 : rw("larghezza") = MMain.NT.TR("ONEEIGHTH")
                    End Select
                    ' ACTIONS travels through the table as JSON text and is parsed back into a
                    ' JArray on save.
                    rw("tvalore") = Newtonsoft.Json.JsonConvert.SerializeObject(p("ACTIONS"))
                    rw("imposta") = MMain.NT.TR("IMPOST")
                    ik = ik + 1
                    .Rows.Add(rw)
                Next
            End With
        End If
        ftm.ShowDialog()
        If ftm.ParametriPulsantiCorretti Then
            ' salva i parametri--------------------------------------------------------------------
            _Parametri.Remove("BUTTONS")
            ' The new array follows the table's row order, and it replaces the removed BUTTONS key
            ' only after every row has been read.
            Dim NewP As New JArray
            With ftm.CTabella1.TabellaDati
                For Each riga As DataRow In .Rows
                    ' Rows deleted in the dialog are skipped, since their fields can no longer be
                    ' read.
                    If riga.RowState <> DataRowState.Deleted Then
                        Dim jP As New JObject
                        jP.Add("LABEL", CStr(riga("label")))
                        jP.Add("IMAGE", MMain.DB.TipiIconeTONumero(CStr(riga("ticona"))))
                        jP.Add("CDT", CInt(riga("forecolor")))
                        jP.Add("CDS", CInt(riga("backcolor")))
                        ' larghezza
                        Dim Lr = riga("larghezza")
                        Select Case Lr
                            Case MMain.NT.TR("FULL") : jP.Add("L", 1)
                            Case MMain.NT.TR("HALF") : jP.Add("L", 2)
                            Case MMain.NT.TR("AQUARTER") : jP.Add("L", 3)
                            Case MMain.NT.TR("ONEEIGHTH") : jP.Add("L", 4)
                        End Select
                        'azioni
                        jP.Add("ACTIONS", Newtonsoft.Json.JsonConvert.DeserializeObject(Of JArray)(CStr(riga("tvalore"))))

                        NewP.Add(jP)
                    End If
                Next
            End With
            _Parametri.Add("BUTTONS", NewP)

            ' Old buttons are detached, removed and disposed together with their fonts. Clearing
            ' the list afterwards is what makes AggiornaDati rebuild from the new BUTTONS instead
            ' of only redoing the layout.
            For Each pn In ListaPulsanti
                RemoveHandler pn.Click, AddressOf PremutoBottone
                Panel1.Controls.Remove(pn)
                Dim fnt = pn.Font
                pn.Dispose()
                fnt.Dispose()
            Next
            ListaPulsanti.Clear()
            AggiornaDati("")
        End If
        ' The dialog is disposed whether or not the changes were accepted.
        ftm.Dispose()
    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        ' Me.Tag must hold the host Panel, whose first control is passed on as the IWidget; the
        ' pop menu is reset before the parent builds the widget menu.
        Dim pn = DirectCast(Me.Tag, Panel)
        Dim wd = DirectCast(pn.Controls(0), IWidget)
        MMain.FM.ResettaPopMenu()
        Padre.CreaMenuWidget(wd, pn)
    End Sub

    Private Sub CDPulsanti_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ' Every resize redoes the layout with the current panel size.
        AllineaPulsanti()
    End Sub
End Class
