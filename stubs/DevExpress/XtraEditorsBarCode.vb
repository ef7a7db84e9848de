' Stand-in for DevExpress (DevExpress.XtraEditors.BarCodeControl): part of the DevExpress stand-in, written from
' the project's calls.
' It draws its text, plainly, on its back colour: the symbology is kept but no bars are coded.
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraPrinting.BarCode

Namespace DevExpress.XtraEditors

    Public Class BarCodeControl
        Inherits Control

        Public Property Symbology As BarCodeGeneratorBase
        Public Property BorderStyle As BorderStyles

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.Clear(BackColor)
            TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, Color.Black, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
            If BorderStyle <> BorderStyles.NoBorder Then ControlPaint.DrawBorder(e.Graphics, ClientRectangle, Color.Gray, ButtonBorderStyle.Solid)
        End Sub

        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub
    End Class

End Namespace
