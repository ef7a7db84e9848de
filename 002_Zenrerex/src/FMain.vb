' Partial declaration of the main DevExpress form, holding its controls, timers, a background
' thread field, page objects and menu-element references. Dispose frees the designer's component
' container before the base form's disposal.
Imports System.Data.SqlClient
Imports TXTextControl.Web
Imports Ionic.Zip
Imports System.Security.Cryptography


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class FMain
    Inherits DevExpress.XtraEditors.XtraForm

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti personalizzati.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' When disposing is False the call comes from finalization, so managed components are
        ' skipped; the Nothing check covers forms with no container.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base form is disposed in every case, after the components.
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses bind event handlers to these controls.
    ''' </summary>
    Friend WithEvents NavButton5 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents Panel2 As Windows.Forms.Panel
    Friend WithEvents PictureBox1 As Windows.Forms.PictureBox
    Friend WithEvents ToolTipController1 As DevExpress.Utils.ToolTipController
    Friend WithEvents TextControl1 As TXTextControl.TextControl
    Friend WithEvents NavButton16 As DevExpress.XtraBars.Navigation.NavButton
    Friend WithEvents Timer1 As Windows.Forms.Timer
    Friend WithEvents Timer2 As Windows.Forms.Timer
    Friend WithEvents Timer3 As Windows.Forms.Timer
    Friend WithEvents Timer4 As Windows.Forms.Timer

    Dim TRDSYNC As Threading.Thread
    ''' <summary>
    ''' Threading.Timer callbacks run on thread-pool threads, unlike the Windows Forms timers above,
    ''' whose Tick runs on the UI thread.
    ''' </summary>
    Public Orologio As Threading.Timer
    Public Icona As Threading.Timer

    Public PaginaOpzioni As COpzioni
    Public PaginaReport As CElencoReport
    Public PaginaMyIxrirex As CMyIxrirex
    Public PaginaStore As CPaginaStore

    Dim Messaggio As DatMessaggio
    Public EtichettaDB As DevExpress.XtraBars.Navigation.AccordionControlElement
    Public VoceMenuAttuale As DevExpress.XtraBars.Navigation.AccordionControlElement
    Public MenuAperti As DevExpress.XtraBars.Navigation.AccordionControlElement

    Dim GiraIcona As Boolean
    Dim ContaIcona As Integer
    Dim SezioneInAggiornamento As CAnagrafica
    Dim tricona As Timers.Timer
End Class
