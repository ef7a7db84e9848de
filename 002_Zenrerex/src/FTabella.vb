' Declares the designer-managed part of a DevExpress form: two vertical property grids arranged
' with table layout panels and buttons, category and editor row objects for such grids, and
' repository editors (combo boxes, check boxes, hyperlinks, a spin editor and button editors) that
' rows can use. Every control field is WithEvents, so Handles clauses in the class can attach to
' its events. Three DataRow fields hold table rows the form works with.
Imports DevExpress.XtraEditors.Controls
Imports Newtonsoft.Json.JsonConvert
Imports Newtonsoft.Json.Linq
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraVerticalGrid.Rows

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class FTabella
    Inherits DevExpress.XtraEditors.XtraForm

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The disposing flag is True only when the call comes through Dispose rather than from
        ' finalization. components stays Nothing if the designer never created a container, so the
        ' check avoids a NullReferenceException.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base call runs last, so the form's own handle and child controls are released after
        ' the container's components.
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione form Windows Form
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' CategoryRow fields act as collapsible headers that group EditorRow fields. An EditorRow
    ''' shows one value and edits it with the repository item assigned to its properties.
    ''' </summary>
    Friend WithEvents category2 As DevExpress.XtraVerticalGrid.Rows.CategoryRow
    ''' <summary>
    ''' Repository items are editor templates kept apart from rows, so one item such as this combo
    ''' box can be shared by several rows or grids.
    ''' </summary>
    Friend WithEvents RepositoryItemComboBox1 As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents category As DevExpress.XtraVerticalGrid.Rows.CategoryRow
    Friend WithEvents row2 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents row3 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents RepositoryItemComboBox3 As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents row1 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents RepositoryItemCheckEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents row4 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents RepositoryItemHyperLinkEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
    Friend WithEvents category3 As DevExpress.XtraVerticalGrid.Rows.CategoryRow
    Friend WithEvents row5 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents RepositoryItemHyperLinkEdit2 As DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
    Friend WithEvents row6 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents RepositoryItemHyperLinkEdit3 As DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
    Friend WithEvents row7 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents row As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents RepositoryItemHyperLinkEdit4 As DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
    Friend WithEvents row8 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents row9 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents RepositoryItemHyperLinkEdit5 As DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
    Friend WithEvents row10 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    ''' <summary>
    ''' A spin editor edits numeric values through a text box with up and down buttons.
    ''' </summary>
    Friend WithEvents RepositoryItemSpinEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit
    Friend WithEvents row11 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    ''' <summary>
    ''' A button editor is a text box with embedded buttons whose clicks raise the ButtonClick
    ''' event.
    ''' </summary>
    Friend WithEvents RepositoryItemButtonEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents RepositoryItemButtonEdit2 As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents row12 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents RepositoryItemHyperLinkEdit7 As DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
    Friend WithEvents category1 As DevExpress.XtraVerticalGrid.Rows.CategoryRow
    Friend WithEvents row13 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents RepositoryItemHyperLinkEdit6 As DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
    Friend WithEvents row14 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents RepositoryItemHyperLinkEdit8 As DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
    Friend WithEvents row15 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents RepositoryItemHyperLinkEdit9 As DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
    Friend WithEvents row16 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents RepositoryItemHyperLinkEdit10 As DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
    Friend WithEvents row17 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents RepositoryItemHyperLinkEdit11 As DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
    Friend WithEvents row18 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents row19 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents row20 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents RepositoryItemHyperLinkEdit12 As DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
    Friend WithEvents row21 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents RepositoryItemHyperLinkEdit13 As DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
    Friend WithEvents row22 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents RepositoryItemCheckEdit2 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents row23 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents row24 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    ''' <summary>
    ''' The TableLayoutPanel fields place the grids and buttons in cells of rows and columns, so
    ''' they resize with the form.
    ''' </summary>
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    ''' <summary>
    ''' VGridControl shows a record vertically, with one row per field instead of one column per
    ''' field.
    ''' </summary>
    Friend WithEvents VGridControl1 As DevExpress.XtraVerticalGrid.VGridControl
    Friend WithEvents SimpleButton4 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents VGridControl2 As DevExpress.XtraVerticalGrid.VGridControl
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents SimpleButton1 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents RepositoryItemComboBox2 As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents row25 As DevExpress.XtraVerticalGrid.Rows.EditorRow
    Friend WithEvents TableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents SimpleButton2 As DevExpress.XtraEditors.SimpleButton

    ''' <summary>
    ''' Neither DataRow field is initialized here, so both are Nothing until assigned. Dim at class
    ''' level gives Riga the same Private access as _RigaTabella.
    ''' </summary>
    Private _RigaTabella As DataRow
    Dim Riga As DataRow

    ''' <summary>
    ''' This row is Public, so code outside the form can read or set it directly. Like the other two
    ''' rows, it starts as Nothing.
    ''' </summary>
    Public RigaNuova As DataRow
End Class
