' Helpers that style the form's accordion menu and navigation buttons. One makes an element a
' Calibri 11 item whose background changes between normal, hovered and pressed states. One adds an
' expanded, 36-pixel-high group to AccordionControl1 with the same colours in every state. One
' gives a NavButton a tooltip holding a single title.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports DevExpress.Utils
Imports DevExpress.XtraBars.Navigation
Imports Ionic.Zip

Partial Friend Class FMain
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Each call creates three new Font objects. The font is identical in all states, so hover and
    ''' selection feedback comes from the background colour alone.
    ''' </summary>
    Private Sub StileVoceMenu(ByRef Elemento As AccordionControlElement)
        Elemento.Style = ElementStyle.Item
        Elemento.Appearance.Normal.Font = New Font("Calibri", 11)
        Elemento.Appearance.Hovered.Font = New Font("Calibri", 11)
        Elemento.Appearance.Pressed.Font = New Font("Calibri", 11)
        Elemento.Appearance.Normal.BackColor = NT.ColoreSfondoMenu
        Elemento.Appearance.Hovered.BackColor = NT.ColoreVoceHover
        Elemento.Appearance.Pressed.BackColor = NT.ColoreVoceSelezionata
    End Sub

    Private Function GeneraGruppoMenu(ByVal NomeGruppo As String) As AccordionControlElement
        ' AddGroup places the group in the accordion before it is styled, so callers receive an
        ' element already in the menu.
        Dim ElementoGruppo As AccordionControlElement = AccordionControl1.AddGroup()
        ElementoGruppo.Text = NomeGruppo
        ElementoGruppo.Expanded = True
        ElementoGruppo.Height = 36
        ElementoGruppo.Appearance.Normal.Font = New Font("Calibri", 11)
        ElementoGruppo.Appearance.Hovered.Font = New Font("Calibri", 11)
        ElementoGruppo.Appearance.Pressed.Font = New Font("Calibri", 11)
        ElementoGruppo.Appearance.Normal.ForeColor = MMain.NT.ColoreVoceGruppo
        ElementoGruppo.Appearance.Hovered.ForeColor = MMain.NT.ColoreVoceGruppo
        ElementoGruppo.Appearance.Pressed.ForeColor = MMain.NT.ColoreVoceGruppo
        ElementoGruppo.Appearance.Normal.BackColor = MMain.NT.ColoreSfondoMenu
        ElementoGruppo.Appearance.Hovered.BackColor = MMain.NT.ColoreSfondoMenu
        ElementoGruppo.Appearance.Pressed.BackColor = MMain.NT.ColoreSfondoMenu
        Return ElementoGruppo
    End Function

    ''' <summary>
    ''' The tooltip holds only a title item, so Testo appears with no body text beneath it.
    ''' </summary>
    Private Sub CreaSuperTip(ByVal BottoneNav As NavButton, ByVal Testo As String)
        Dim SuperTip As New SuperToolTip()
        Dim CurrentItem As New ToolTipTitleItem()
        CurrentItem.Text = Testo
        SuperTip.Items.Add(CurrentItem)
        BottoneNav.SuperTip = SuperTip
    End Sub

End Class
