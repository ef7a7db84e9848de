' Stand-in for DevExpress (DevExpress.XtraTab): part of the DevExpress stand-in, written from the project's calls.
' A tab control of XtraTabPages; ShowTabHeader False hides the tab headers.
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls

Namespace DevExpress.XtraTab

    Public Class XtraTabPage
        Inherits TabPage
    End Class

    Public Class XtraTabPageCollection
        Implements IEnumerable
        Private ReadOnly Owner As XtraTabControl
        Friend Sub New(owner As XtraTabControl)
            Me.Owner = owner
        End Sub
        Private ReadOnly Property Pages As TabControl.TabPageCollection
            Get
                Return DirectCast(Owner, TabControl).TabPages
            End Get
        End Property
        Public Function Add() As XtraTabPage
            Dim p As New XtraTabPage
            Pages.Add(p) : Return p
        End Function
        Public Function Add(text As String) As XtraTabPage
            Dim p = Add()
            p.Text = text : Return p
        End Function
        Public Sub AddRange(pages As XtraTabPage())
            Me.Pages.AddRange(pages)
        End Sub
        Public Sub Remove(page As XtraTabPage)
            Pages.Remove(page)
        End Sub
        Public Sub Clear()
            Pages.Clear()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Pages.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As XtraTabPage
            Get
                Return DirectCast(Pages(index), XtraTabPage)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Pages.GetEnumerator()
        End Function
    End Class

    Public Class XtraTabControl
        Inherits TabControl
        Implements ISupportInitialize
        Private _ShowTabHeader As DefaultBoolean = DefaultBoolean.Default
        Public Sub New()
            TabPages = New XtraTabPageCollection(Me)
        End Sub
        Public Shadows ReadOnly Property TabPages As XtraTabPageCollection
        Public ReadOnly Property LookAndFeel As New LookAndFeel.UserLookAndFeel
        ''' <summary>
        ''' BorderStyle and BorderStylePage are stored but not applied here. In DevExpress they set
        ''' the control and page borders.
        ''' </summary>
        Public Property BorderStyle As BorderStyles
        Public Property BorderStylePage As BorderStyles
        Public Property SelectedTabPage As XtraTabPage
            Get
                Return TryCast(SelectedTab, XtraTabPage)
            End Get
            Set(value As XtraTabPage)
                SelectedTab = value
            End Set
        End Property
        Public Property ShowTabHeader As DefaultBoolean
            Get
                Return _ShowTabHeader
            End Get
            Set(value As DefaultBoolean)
                _ShowTabHeader = value
                If value = DefaultBoolean.False Then
                    ' False only flattens the headers to one pixel high. DevExpress draws no
                    ' headers at all.
                    Appearance = TabAppearance.FlatButtons : SizeMode = TabSizeMode.Fixed : ItemSize = New Size(0, 1)
                Else
                    Appearance = TabAppearance.Normal : SizeMode = TabSizeMode.Normal : ItemSize = New Size(0, 18)
                End If
            End Set
        End Property
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
