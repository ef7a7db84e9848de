' Stand-in for DevExpress (DevExpress.XtraMap): part of the DevExpress stand-in, written from the project's calls.
' A MapControl draws the items of its vector layers as labelled points placed by latitude and longitude (fitted to
' the control, no map tiles: nothing is downloaded) and raises MapItemClick for a clicked point.
Imports System.ComponentModel

Namespace DevExpress.XtraMap

    Public Structure GeoPoint
        Public Sub New(latitude As Double, longitude As Double)
            Me.Latitude = latitude : Me.Longitude = longitude
        End Sub
        Public Property Latitude As Double
        Public Property Longitude As Double
    End Structure

    Public Class MapItem
        Public Property Tag As Object
        Public Property Visible As Boolean = True
        Public Property Fill As Color = Color.OrangeRed
        Public ReadOnly Property Attributes As New Dictionary(Of String, Object)
    End Class

    ''' <summary>A labelled point.</summary>
    Public Class MapPointer
        Inherits MapItem
        Public Property Location As GeoPoint
        Public Property Text As String = ""
        ''' <summary>
        ''' ToolTipPattern is only stored in this stub; no tooltip is ever shown, unlike DevExpress,
        ''' which shows the pattern's text when the pointer rests on the item.
        ''' </summary>
        Public Property ToolTipPattern As String = ""
    End Class

    Public Class MapPushpin
        Inherits MapPointer
    End Class

    Public Class MapCallout
        Inherits MapPointer
    End Class

    Public Class MapDot
        Inherits MapPointer
        ''' <summary>
        ''' Size is kept but never read: every point here is drawn as the same 10-pixel circle,
        ''' whereas DevExpress draws a MapDot at its Size.
        ''' </summary>
        Public Property Size As Double = 8
    End Class

    Public Class MapItemCollection
        Inherits ObjectModel.Collection(Of MapItem)
        Public Sub AddRange(items As MapItem())
            For Each i In items
                Add(i)
            Next
        End Sub
    End Class

    Public Class MapItemStorage
        Public ReadOnly Property Items As New MapItemCollection
    End Class

    Public MustInherit Class LayerBase
        Public Property Name As String = ""
        Public Property Visible As Boolean = True
    End Class

    ''' <summary>A tile layer; its provider is kept, but no tiles are fetched.</summary>
    Public Class ImageLayer
        Inherits LayerBase
        Public Property DataProvider As Object
    End Class

    Public Class ImageTilesLayer
        Inherits ImageLayer
    End Class

    Public Class OpenStreetMapDataProvider
    End Class

    Public Class BingMapDataProvider
        Public Property BingKey As String = ""
    End Class

    Public Class VectorItemsLayer
        Inherits LayerBase
        Public Property Data As MapItemStorage = New MapItemStorage
    End Class

    Public Class LayerCollection
        Inherits ObjectModel.Collection(Of LayerBase)
        Friend Event Cambiata As EventHandler
        Protected Overrides Sub InsertItem(index As Integer, item As LayerBase)
            MyBase.InsertItem(index, item) : RaiseEvent Cambiata(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems() : RaiseEvent Cambiata(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class MapItemClickEventArgs
        Inherits EventArgs
        Public Sub New(item As MapItem, mouseArgs As MouseEventArgs)
            Me.Item = item : Me.MouseArgs = mouseArgs
        End Sub
        Public ReadOnly Property Item As MapItem
        Public ReadOnly Property MouseArgs As MouseEventArgs
        Public Property Handled As Boolean
    End Class

    Public Class MapControl
        Inherits Control
        Implements ISupportInitialize

        Private ReadOnly _Punti As New List(Of Tuple(Of MapPointer, Point))

        Public Event MapItemClick(sender As Object, e As MapItemClickEventArgs)

        Public Sub New()
            DoubleBuffered = True
            BackColor = Color.FromArgb(220, 235, 245)
            AddHandler Layers.Cambiata, Sub() Invalidate()
        End Sub

        Public ReadOnly Property Layers As New LayerCollection
        Public Property CenterPoint As GeoPoint
        Public Property ZoomLevel As Double = 1
        Public Property MinZoomLevel As Double = 1
        Public Property MaxZoomLevel As Double = 20

        Private Function Punti() As List(Of MapPointer)
            Return Layers.OfType(Of VectorItemsLayer).Where(Function(l) l.Visible AndAlso l.Data IsNot Nothing).SelectMany(Function(l) l.Data.Items).OfType(Of MapPointer).Where(Function(p) p.Visible).ToList
        End Function

        ''' <summary>
        ''' Here this only repaints, leaving ZoomLevel and CenterPoint as they are, unlike
        ''' DevExpress, where the call sets the zoom level and center point so the layer items fit
        ''' in view.
        ''' </summary>
        Public Sub ZoomToFitLayerItems()
            Invalidate()
        End Sub

        ''' <summary>Draws the points fitted to the control (north up, a small margin around them).</summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            _Punti.Clear()
            Dim pp = Punti()
            If pp.Count = 0 Then Return
            Dim lat0 = pp.Min(Function(p) p.Location.Latitude), lat1 = pp.Max(Function(p) p.Location.Latitude)
            Dim lng0 = pp.Min(Function(p) p.Location.Longitude), lng1 = pp.Max(Function(p) p.Location.Longitude)
            Dim dLat = Math.Max(lat1 - lat0, 0.0001), dLng = Math.Max(lng1 - lng0, 0.0001)
            Dim m = 40, w = Math.Max(ClientSize.Width - 2 * m, 1), h = Math.Max(ClientSize.Height - 2 * m, 1)
            Using pen As New Pen(Color.FromArgb(180, 200, 215))
                For i = 0 To 4
                    e.Graphics.DrawLine(pen, m, m + h * i \ 4, m + w, m + h * i \ 4)
                    e.Graphics.DrawLine(pen, m + w * i \ 4, m, m + w * i \ 4, m + h)
                Next
            End Using
            For Each p In pp
                ' Each point is placed from the bounding box of all visible points, so CenterPoint
                ' and ZoomLevel have no effect on the drawing in this stub, unlike DevExpress,
                ' where they set what part of the map is shown.
                Dim x = m + CInt((p.Location.Longitude - lng0) / dLng * w), y = m + CInt((lat1 - p.Location.Latitude) / dLat * h)
                If pp.Count = 1 Then x = m + w \ 2 : y = m + h \ 2
                _Punti.Add(Tuple.Create(p, New Point(x, y)))
                Using b As New SolidBrush(p.Fill)
                    e.Graphics.FillEllipse(b, x - 5, y - 5, 10, 10)
                End Using
                e.Graphics.DrawString(p.Text, Font, Brushes.Black, x + 7, y - 7)
            Next
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e) : Invalidate()
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            Dim vicino = _Punti.Where(Function(t) Math.Abs(t.Item2.X - e.X) <= 7 AndAlso Math.Abs(t.Item2.Y - e.Y) <= 7).FirstOrDefault
            If vicino IsNot Nothing Then RaiseEvent MapItemClick(Me, New MapItemClickEventArgs(vicino.Item1, e))
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
