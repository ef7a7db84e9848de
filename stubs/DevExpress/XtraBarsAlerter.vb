' Stand-in for DevExpress (DevExpress.XtraBars.Alerter, .Docking2010): part of the DevExpress stand-in, written from
' the project's calls. An alert is a small window near the screen's bottom right corner showing a caption and a text;
' a click on it raises AlertClick with its Info (and the Tag given to Show), and it closes by itself after a while.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace DevExpress.XtraBars.Alerter

    Public Class AlertInfo
        Friend Sub New(caption As String, text As String, image As Image, tag As Object)
            Me.Caption = caption : Me.Text = text : Me.Image = image : Me.Tag = tag
        End Sub
        Public ReadOnly Property Caption As String
        Public ReadOnly Property Text As String
        Public ReadOnly Property Image As Image
        Public ReadOnly Property Tag As Object
    End Class

    Public Class AlertButton
        Public Property Visible As Boolean = True
    End Class

    Public Class AlertButtonCollection
        Inherits Collection(Of AlertButton)
    End Class

    Public Class AlertForm
        Inherits Form
        Private ReadOnly Timer As New Timer With {.Interval = 7000}
        Friend Sub New(info As AlertInfo)
            Me.Info = info
            FormBorderStyle = FormBorderStyle.FixedToolWindow : ShowInTaskbar = False : TopMost = True
            StartPosition = FormStartPosition.Manual : Size = New Size(300, 100) : Text = info.Caption
            Dim pic As New PictureBox With {.Image = info.Image, .Dock = DockStyle.Left, .Width = If(info.Image Is Nothing, 0, Math.Min(info.Image.Width, 64) + 8), .SizeMode = PictureBoxSizeMode.Zoom}
            Dim lbl As New Label With {.Text = info.Text, .Dock = DockStyle.Fill, .Padding = New Padding(6), .Cursor = Cursors.Hand}
            Controls.Add(lbl) : Controls.Add(pic)
            AddHandler lbl.Click, Sub() OnClick(EventArgs.Empty)
            AddHandler pic.Click, Sub() OnClick(EventArgs.Empty)
            AddHandler Timer.Tick, Sub() Close()
        End Sub
        Public ReadOnly Property Info As AlertInfo
        Public Property OpacityLevel As Double
            Get
                Return Opacity
            End Get
            Set(value As Double)
                Opacity = value
            End Set
        End Property
        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            Dim wa = Screen.FromControl(Me).WorkingArea
            ' Every alert takes the same spot, so alerts open at the same time cover each other,
            ' whereas DevExpress stacks them.
            Location = New Point(wa.Right - Width - 8, wa.Bottom - Height - 8)
            Timer.Start()
        End Sub
        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            Timer.Dispose() : MyBase.OnFormClosed(e)
        End Sub
    End Class

    Public Class AlertFormEventArgs
        Inherits EventArgs
        Public Sub New(form As AlertForm)
            AlertForm = form
        End Sub
        Public ReadOnly Property AlertForm As AlertForm
    End Class

    Public Class AlertClickEventArgs
        Inherits EventArgs
        Public Sub New(info As AlertInfo, form As AlertForm)
            Me.Info = info : AlertForm = form
        End Sub
        Public ReadOnly Property Info As AlertInfo
        Public ReadOnly Property AlertForm As AlertForm
    End Class

    Public Delegate Sub AlertFormEventHandler(sender As Object, e As AlertFormEventArgs)
    Public Delegate Sub AlertClickEventHandler(sender As Object, e As AlertClickEventArgs)

    Public Class AlertControl
        Inherits Component
        Public Event BeforeFormShow As AlertFormEventHandler
        Public Event AlertClick As AlertClickEventHandler
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub
        Public ReadOnly Property Buttons As New AlertButtonCollection
        Public Property AutoHeight As Boolean
        ''' <summary>Shows an alert; hotTrackedText is not shown.</summary>
        Public Sub Show(owner As Form, caption As String, text As String, hotTrackedText As String, image As Image, tag As Object)
            Dim f As New AlertForm(New AlertInfo(caption, text, image, tag))
            AddHandler f.Click, Sub()
                                    RaiseEvent AlertClick(Me, New AlertClickEventArgs(f.Info, f))
                                    f.Close()
                                End Sub
            RaiseEvent BeforeFormShow(Me, New AlertFormEventArgs(f))
            f.Show(owner)
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraBars.Docking2010
    ''' <summary>The arguments of a button press of a button panel: the button pressed.</summary>
    Public Class ButtonEventArgs
        Inherits EventArgs
        Public Sub New(button As Object)
            Me.Button = button
        End Sub
        Public ReadOnly Property Button As Object
    End Class
End Namespace
