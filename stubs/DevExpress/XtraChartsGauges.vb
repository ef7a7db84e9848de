' Stand-in for DevExpress (DevExpress.XtraCharts, DevExpress.XtraGauges): the charts and gauges the
' dashboard widgets (CDGrafico*, CDObbiettivoR, CDIndicatore) use. Plain controls that draw the values
' they are given: bars, lines or pie slices of a series' points; a round scale filled up to its value;
' a digital display of a text.
Imports System.Collections.ObjectModel
Imports System.Drawing.Drawing2D

Namespace DevExpress.XtraCharts

    ''' <summary>
    ''' Draws charts and gauges with GDI+ on plain Controls. CollezioneGrafica and the scale and
    ''' gauge setters invalidate the control they were handed, and each OnPaint then draws from the
    ''' current values. Only the first value of each point, and only the first scale of a circular
    ''' gauge, are ever drawn.
    ''' </summary>
    Public Enum ViewType
        Bar = 0
        Line = 1
        Pie = 2
    End Enum

    Public Class SeriesPoint
        Public Sub New(argument As Object, ParamArray values As Double())
            Me.Argument = argument
            Me.Values = values
        End Sub
        Public Property Argument As Object
        Public Property Values As Double()
    End Class

    ''' <summary>A collection that repaints its control whenever it changes.</summary>
    Public Class CollezioneGrafica(Of T)
        Inherits Collection(Of T)
        Friend Controllo As Control
        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)
            Controllo?.Invalidate()
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            Controllo?.Invalidate()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            Controllo?.Invalidate()
        End Sub
    End Class

    Public Class Series
        Public Sub New(name As String, viewType As ViewType)
            Me.Name = name
            Me.ViewType = viewType
        End Sub
        Public Property Name As String
        Public Property ViewType As ViewType
        Public ReadOnly Property Points As New CollezioneGrafica(Of SeriesPoint)
    End Class

    ''' <summary>Draws each series over the whole control: bars, a line or a pie, with arguments and values.</summary>
    Partial Public Class ChartControl
        Inherits Control
        Private Shared ReadOnly Colori As Color() = {Color.SteelBlue, Color.DarkOrange, Color.SeaGreen, Color.IndianRed, Color.MediumPurple, Color.Goldenrod, Color.Teal, Color.SlateGray}
        Public ReadOnly Property Series As New CollezioneGrafica(Of Series)

        Public Sub New()
            Series.Controllo = Me
            BackColor = Color.White
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim G As Graphics = e.Graphics
            G.SmoothingMode = SmoothingMode.AntiAlias
            Dim Area As New Rectangle(30, 10, Width - 40, Height - 40)
            If Area.Width < 10 OrElse Area.Height < 10 Then Return
            ' Every series is drawn over the same area, with bars and lines in SteelBlue, so
            ' several series overlap, whereas DevExpress gives each series its own palette colour
            ' on shared axes.
            For Each S As Series In Series
                Dim P As List(Of SeriesPoint) = S.Points.Where(Function(x) x.Values.Length > 0).ToList
                If P.Count = 0 Then Continue For
                If S.ViewType = ViewType.Pie Then
                    Dim Somma As Double = P.Sum(Function(x) Math.Max(x.Values(0), 0))
                    If Somma <= 0 Then Continue For
                    Dim D As Integer = Math.Min(Area.Width \ 2, Area.Height)
                    Dim Angolo As Single = -90
                    For i As Integer = 0 To P.Count - 1
                        Dim Ampiezza As Single = CSng(360 * Math.Max(P(i).Values(0), 0) / Somma)
                        Using B As New SolidBrush(Colori(i Mod Colori.Length))
                            G.FillPie(B, Area.X, Area.Y, D, D, Angolo, Ampiezza)
                            G.FillRectangle(B, Area.X + D + 10, Area.Y + i * (Font.Height + 2), 10, 10)
                        End Using
                        G.DrawString(P(i).Argument & ": " & P(i).Values(0).ToString("#,##0.##"), Font, Brushes.Black, Area.X + D + 24, Area.Y + i * (Font.Height + 2) - 2)
                        Angolo += Ampiezza
                    Next
                    Continue For
                End If
                Dim Massimo As Double = Math.Max(P.Max(Function(x) x.Values(0)), 0)
                Dim Minimo As Double = Math.Min(P.Min(Function(x) x.Values(0)), 0)
                If Massimo = Minimo Then Massimo = Minimo + 1
                Dim Passo As Single = CSng(Area.Width / P.Count)
                Dim Y = Function(v As Double) CSng(Area.Bottom - (v - Minimo) / (Massimo - Minimo) * Area.Height)
                G.DrawLine(Pens.Gray, Area.X, Y(0), Area.Right, Y(0))
                Dim Precedente As PointF = Nothing
                For i As Integer = 0 To P.Count - 1
                    Dim X As Single = Area.X + Passo * i
                    Dim V As Double = P(i).Values(0)
                    If S.ViewType = ViewType.Line Then
                        Dim Punto As New PointF(X + Passo / 2, Y(V))
                        If i > 0 Then G.DrawLine(New Pen(Colori(0), 2), Precedente, Punto)
                        G.FillEllipse(Brushes.SteelBlue, Punto.X - 3, Punto.Y - 3, 6, 6)
                        Precedente = Punto
                    Else
                        G.FillRectangle(Brushes.SteelBlue, X + Passo * 0.15F, Math.Min(Y(V), Y(0)), Passo * 0.7F, Math.Abs(Y(0) - Y(V)))
                    End If
                    G.DrawString(V.ToString("#,##0.##"), Font, Brushes.Black, X + 2, Math.Min(Y(V), Y(0)) - Font.Height)
                    G.DrawString(CStr(P(i).Argument), Font, Brushes.DimGray, New RectangleF(X, Area.Bottom + 4, Passo, Font.Height))
                Next
            Next
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGauges.Win.Gauges.Circular

    Public Class ArcScaleComponent
        Friend Controllo As Control
        Private _MinValue, _MaxValue, _Value As Single
        Public Property MinValue As Single
            Get
                Return _MinValue
            End Get
            Set(value As Single)
                _MinValue = value : Controllo?.Invalidate()
            End Set
        End Property
        Public Property MaxValue As Single
            Get
                Return _MaxValue
            End Get
            Set(value As Single)
                _MaxValue = value : Controllo?.Invalidate()
            End Set
        End Property
        Public Property Value As Single
            Get
                Return _Value
            End Get
            Set(value As Single)
                _Value = value : Controllo?.Invalidate()
            End Set
        End Property
    End Class

    ''' <summary>A round gauge: each scale an arc of 270 degrees filled from its minimum to its value.</summary>
    Public Class CircularGauge
        Friend Controllo As Control
        Public ReadOnly Property Scales As New List(Of ArcScaleComponent)
        Public Sub AddDefaultElements()
            Scales.Add(New ArcScaleComponent With {.Controllo = Controllo, .MaxValue = 100})
        End Sub
        Friend Sub Disegna(G As Graphics, Area As Rectangle)
            If Scales.Count = 0 Then Return
            ' Only the first scale is drawn in this stub, whereas DevExpress draws each scale the
            ' gauge holds.
            Dim S As ArcScaleComponent = Scales(0)
            Dim D As Integer = Math.Min(Area.Width, Area.Height) - 20
            If D < 10 Then Return
            Dim Cerchio As New Rectangle(Area.X + (Area.Width - D) \ 2, Area.Y + (Area.Height - D) \ 2, D, D)
            Dim Quota As Single = If(S.MaxValue > S.MinValue, Math.Min(Math.Max((S.Value - S.MinValue) / (S.MaxValue - S.MinValue), 0), 1), 0)
            Using Fondo As New Pen(Color.Gainsboro, 14), Pieno As New Pen(Color.SteelBlue, 14)
                G.DrawArc(Fondo, Cerchio, 135, 270)
                If Quota > 0 Then G.DrawArc(Pieno, Cerchio, 135, 270 * Quota)
            End Using
            Using F As New Font(FontFamily.GenericSansSerif, Math.Max(D / 8.0F, 8)), SF As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                G.DrawString(S.Value.ToString("#,##0.##"), F, Brushes.Black, Cerchio, SF)
            End Using
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGauges.Win.Gauges.Digital

    ''' <summary>A digital display of Text, at least DigitCount characters wide.</summary>
    Public Class DigitalGauge
        Friend Controllo As Control
        Private _Text As String = ""
        Public Property Text As String
            Get
                Return _Text
            End Get
            Set(value As String)
                _Text = value : Controllo?.Invalidate()
            End Set
        End Property
        Public Property DigitCount As Integer = 4
        Public Sub AddDefaultElements()
        End Sub
        Friend Sub Disegna(G As Graphics, Area As Rectangle)
            Dim Cifre As String = _Text.PadLeft(DigitCount)
            Dim H As Single = Math.Min(Area.Height * 0.6F, Area.Width * 1.4F / Math.Max(Cifre.Length, 1))
            If H < 4 Then Return
            Using Fondo As New SolidBrush(Color.FromArgb(40, 40, 40)), F As New Font(FontFamily.GenericMonospace, H, GraphicsUnit.Pixel),
                  SF As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                Dim Riquadro As New RectangleF(Area.X + 10, Area.Y + (Area.Height - H * 1.4F) / 2, Area.Width - 20, H * 1.4F)
                G.FillRectangle(Fondo, Riquadro)
                G.DrawString(Cifre, F, Brushes.LimeGreen, Riquadro, SF)
            End Using
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGauges.Win

    ''' <summary>Shows its gauges side by side.</summary>
    Partial Public Class GaugeControl
        Inherits Control
        Public ReadOnly Property Gauges As New List(Of Object)

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        End Sub

        Public Function AddCircularGauge() As Gauges.Circular.CircularGauge
            Dim G As New Gauges.Circular.CircularGauge With {.Controllo = Me}
            Gauges.Add(G)
            Invalidate()
            Return G
        End Function

        Public Function AddDigitalGauge() As Gauges.Digital.DigitalGauge
            Dim G As New Gauges.Digital.DigitalGauge With {.Controllo = Me}
            Gauges.Add(G)
            Invalidate()
            Return G
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If Gauges.Count = 0 Then Return
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            ' Gauges get equal slices of the width in the order they were added, whereas
            ' DevExpress places each gauge by its own bounds inside the control.
            Dim L As Integer = Width \ Gauges.Count
            For i As Integer = 0 To Gauges.Count - 1
                Dim Area As New Rectangle(i * L, 0, L, Height)
                If TypeOf Gauges(i) Is Gauges.Circular.CircularGauge Then DirectCast(Gauges(i), Gauges.Circular.CircularGauge).Disegna(e.Graphics, Area)
                If TypeOf Gauges(i) Is Gauges.Digital.DigitalGauge Then DirectCast(Gauges(i), Gauges.Digital.DigitalGauge).Disegna(e.Graphics, Area)
            Next
        End Sub
    End Class

End Namespace
