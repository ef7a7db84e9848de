' Stand-in for DevExpress (DevExpress.XtraScheduler): part of the DevExpress stand-in, written from the project's calls.
' A SchedulerControl lists the appointments of its storage by date in a plain ListView (one group per day, from
' Start on); double-clicking one raises EditAppointmentFormShowing with it.
Imports System.ComponentModel

Namespace DevExpress.XtraScheduler

    Public Enum AppointmentType
        Normal = 0
        Pattern = 1
        Occurrence = 2
        ChangedOccurrence = 3
        DeletedOccurrence = 4
    End Enum

    Public Enum SchedulerViewType
        Day = 0
        Week = 1
        Month = 2
        Timeline = 3
        WorkWeek = 4
        Gantt = 5
        FullWeek = 6
        Agenda = 7
    End Enum

    Public Class Appointment
        Public Sub New()
        End Sub
        Public Sub New(start As Date, [end] As Date, subject As String)
            Me.Start = start : Me.End = [end] : Me.Subject = subject
        End Sub
        Public Property Start As Date = Date.Today
        Public Property [End] As Date = Date.Today.AddHours(1)
        Public Property Subject As String = ""
        Public Property Description As String = ""
        Public Property Location As String = ""
        Public Property AllDay As Boolean
        Public Property LabelKey As Object
        Public Property StatusKey As Object
        Public Property Id As Object
        Public Property Type As AppointmentType = AppointmentType.Normal
        Public ReadOnly Property CustomFields As New Dictionary(Of String, Object)
        Public Property Duration As TimeSpan
            Get
                Return [End] - Start
            End Get
            Set(value As TimeSpan)
                [End] = Start + value
            End Set
        End Property
    End Class

    Public Class AppointmentCollection
        Inherits ObjectModel.Collection(Of Appointment)
        Friend Event Cambiata As EventHandler
        Protected Overrides Sub InsertItem(index As Integer, item As Appointment)
            MyBase.InsertItem(index, item) : RaiseEvent Cambiata(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index) : RaiseEvent Cambiata(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems() : RaiseEvent Cambiata(Me, EventArgs.Empty)
        End Sub
        Public Sub AddRange(items As Appointment())
            For Each a In items
                Add(a)
            Next
        End Sub
    End Class

    Public Class AppointmentStorage
        Public ReadOnly Property Items As New AppointmentCollection
        Public Function Add(apt As Appointment) As Integer
            Items.Add(apt) : Return Items.Count - 1
        End Function
        Public Sub AddRange(apts As Appointment())
            Items.AddRange(apts)
        End Sub
        Public Sub Remove(apt As Appointment)
            Items.Remove(apt)
        End Sub
        Public Sub Clear()
            Items.Clear()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As Appointment
            Get
                Return Items(index)
            End Get
        End Property
    End Class

    Public Class SchedulerStorage
        Inherits Component
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub
        Public ReadOnly Property Appointments As New AppointmentStorage
        Public Function CreateAppointment(type As AppointmentType) As Appointment
            Return New Appointment With {.Type = type}
        End Function
        Public Sub BeginUpdate()
        End Sub
        ''' <summary>
        ''' BeginUpdate and EndUpdate do nothing here. Every appointment that is added or removed
        ''' still rebuilds the list through Cambiata. DevExpress instead batches the storage changes
        ''' made between these calls.
        ''' </summary>
        Public Sub EndUpdate()
        End Sub
    End Class

    Public Class AppointmentFormEventArgs
        Inherits EventArgs
        Public Sub New(apt As Appointment)
            Appointment = apt
        End Sub
        Public ReadOnly Property Appointment As Appointment
        Public Property Handled As Boolean
    End Class

    Public Class SchedulerControl
        Inherits Control
        Implements ISupportInitialize

        Private ReadOnly _Elenco As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False}
        Private _Storage As SchedulerStorage

        Public Event EditAppointmentFormShowing(sender As Object, e As AppointmentFormEventArgs)
        Public Event SelectionChanged As EventHandler

        Public Sub New()
            _Elenco.Columns.Add("", 130) : _Elenco.Columns.Add("", 250) : _Elenco.Columns.Add("", 150)
            Controls.Add(_Elenco)
            AddHandler _Elenco.DoubleClick, AddressOf DoppioClick
            AddHandler _Elenco.SelectedIndexChanged, Sub() RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            Storage = New SchedulerStorage
        End Sub

        Public Property Storage As SchedulerStorage
            Get
                Return _Storage
            End Get
            Set(value As SchedulerStorage)
                If _Storage IsNot Nothing Then RemoveHandler _Storage.Appointments.Items.Cambiata, AddressOf Cambiata
                _Storage = value
                If value IsNot Nothing Then AddHandler value.Appointments.Items.Cambiata, AddressOf Cambiata
                RefreshData()
            End Set
        End Property

        ''' <summary>The first day shown: earlier appointments are left out.</summary>
        Public Property Start As Date = Date.MinValue
        ''' <summary>
        ''' This is stored only, and the stub always shows the same dated list. In DevExpress this
        ''' property switches the displayed view.
        ''' </summary>
        Public Property ActiveViewType As SchedulerViewType = SchedulerViewType.Agenda

        Public ReadOnly Property SelectedAppointments As List(Of Appointment)
            Get
                Return _Elenco.SelectedItems.Cast(Of ListViewItem).Select(Function(i) CType(i.Tag, Appointment)).ToList
            End Get
        End Property

        Private Sub Cambiata(sender As Object, e As EventArgs)
            RefreshData()
        End Sub

        Public Sub GoToToday()
            Start = Date.Today : RefreshData()
        End Sub

        Public Sub GoToDate([date] As Date)
            Start = [date].Date : RefreshData()
        End Sub

        ''' <summary>Lists the appointments from Start on, by day and time.</summary>
        Public Sub RefreshData()
            _Elenco.BeginUpdate()
            _Elenco.Items.Clear() : _Elenco.Groups.Clear()
            If _Storage IsNot Nothing Then
                ' Every appointment that ends or starts from Start on is listed, with no end date.
                ' A Pattern appointment is listed once, without its occurrences. DevExpress shows
                ' only the active view's interval and expands recurrences.
                For Each g In _Storage.Appointments.Items.Where(Function(a) a.End >= Start OrElse a.Start >= Start).OrderBy(Function(a) a.Start).GroupBy(Function(a) a.Start.Date)
                    Dim gruppo = _Elenco.Groups.Add(g.Key.ToString("d"), g.Key.ToString("D"))
                    For Each a In g
                        Dim i As New ListViewItem(If(a.AllDay, g.Key.ToString("d"), a.Start.ToString("g") & " - " & a.End.ToString("t")), gruppo) With {.Tag = a}
                        i.SubItems.Add(a.Subject) : i.SubItems.Add(a.Location)
                        i.ToolTipText = a.Description
                        _Elenco.Items.Add(i)
                    Next
                Next
            End If
            _Elenco.EndUpdate()
        End Sub

        Private Sub DoppioClick(sender As Object, e As EventArgs)
            Dim a = SelectedAppointments.FirstOrDefault
            ' Handled is never read, and no edit form opens. DevExpress shows its own form when
            ' the handler leaves Handled False.
            If a IsNot Nothing Then RaiseEvent EditAppointmentFormShowing(Me, New AppointmentFormEventArgs(a))
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
