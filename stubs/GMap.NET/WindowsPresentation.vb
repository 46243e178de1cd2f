' Stand-in for GMap.NET.WindowsPresentation (not served): a map panel without tiles that places each
' marker's shape at its Web Mercator position around the map centre, and draws routes and polygons.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports GMap.NET.MapProviders

Namespace GMap.NET.WindowsPresentation

    Public Class GMapMarker
        Private m_Position As PointLatLng
        Friend Map As GMapControl

        Public Sub New(pos As PointLatLng)
            m_Position = pos
        End Sub

        Public Property Position As PointLatLng
            Get
                Return m_Position
            End Get
            Set(value As PointLatLng)
                m_Position = value
                If Map IsNot Nothing Then Map.InvalidateArrange()
            End Set
        End Property

        Public Property Shape As UIElement
        Public Property Offset As Point
        Public Property ZIndex As Integer
        Public Property Tag As Object
    End Class

    Public Class GMapRoute
        Inherits GMapMarker
        Public ReadOnly Property Points As List(Of PointLatLng)

        Public Sub New(points As IEnumerable(Of PointLatLng))
            MyBase.New(If(points.Any, points.First, New PointLatLng))
            Me.Points = points.ToList
        End Sub
    End Class

    Public Class GMapPolygon
        Inherits GMapRoute

        Public Sub New(points As IEnumerable(Of PointLatLng))
            MyBase.New(points)
        End Sub
    End Class

    Public Class GMapControl
        Inherits ContentControl
        Implements IDisposable

        Private ReadOnly Layer As New Canvas With {.ClipToBounds = True, .Background = Brushes.Transparent}

        Private m_Zoom As Double = 1
        Private m_Position As PointLatLng

        Public Event OnMapZoomChanged()

        Public ReadOnly Property Markers As New ObservableCollection(Of GMapMarker)
        Public ReadOnly Property Manager As GMaps = GMaps.Instance
        Public Property MapProvider As GMapProvider = GMapProviders.OpenStreetMap
        Public Property MinZoom As Integer = 1
        Public Property MaxZoom As Integer = 17
        ''' <summary>
        ''' In this stub there is no mouse handling, so DragButton, MouseWheelZoomType,
        ''' IgnoreMarkerOnMouseWheel and MultiTouchEnabled are only stored; GMap.NET's control pans
        ''' by dragging and zooms with the wheel.
        ''' </summary>
        Public Property DragButton As MouseButton = MouseButton.Left
        Public Property MouseWheelZoomType As MouseWheelZoomType = MouseWheelZoomType.MousePositionAndCenter
        Public Property IgnoreMarkerOnMouseWheel As Boolean
        ''' <summary>
        ''' ShowCenter is only stored in this stub; GMap.NET's control draws a cross at the map
        ''' centre when it is true.
        ''' </summary>
        Public Property ShowCenter As Boolean = True
        Public Property MultiTouchEnabled As Boolean
        Public Property BorderBrush As Brush
        Public Property BorderThickness As Thickness

        Protected Overrides Sub OnRender(dc As DrawingContext)
            MyBase.OnRender(dc)
            If BorderBrush IsNot Nothing AndAlso BorderThickness.Left > 0 Then dc.DrawRectangle(Nothing, New Pen(BorderBrush, BorderThickness.Left), New Rect(RenderSize))
        End Sub

        Public Sub New()
            Content = Layer
            AddHandler Markers.CollectionChanged, AddressOf Markers_CollectionChanged
        End Sub

        Public Property Zoom As Double
            Get
                Return m_Zoom
            End Get
            Set(value As Double)
                value = Math.Max(MinZoom, Math.Min(MaxZoom, value))
                If value <> m_Zoom Then
                    m_Zoom = value
                    InvalidateArrange()
                    RaiseEvent OnMapZoomChanged()
                End If
            End Set
        End Property

        Public Property Position As PointLatLng
            Get
                Return m_Position
            End Get
            Set(value As PointLatLng)
                m_Position = value
                InvalidateArrange()
            End Set
        End Property

        Private Sub Markers_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            Layer.Children.Clear()
            For Each m As GMapMarker In Markers
                m.Map = Me
                If m.Shape IsNot Nothing AndAlso Not Layer.Children.Contains(m.Shape) Then Layer.Children.Add(m.Shape)
            Next
            InvalidateArrange()
        End Sub

        ''' <summary>The point on the control of a position, at the current zoom and centre.</summary>
        Public Function FromLatLngToLocal(p As PointLatLng) As Point
            Dim pixel As Point = ToPixel(p, m_Zoom), centre As Point = ToPixel(m_Position, m_Zoom)
            Return New Point(pixel.X - centre.X + ActualWidth / 2, pixel.Y - centre.Y + ActualHeight / 2)
        End Function

        Public Function FromLocalToLatLng(x As Integer, y As Integer) As PointLatLng
            Dim centre As Point = ToPixel(m_Position, m_Zoom)
            Return FromPixel(centre.X + x - ActualWidth / 2, centre.Y + y - ActualHeight / 2, m_Zoom)
        End Function

        ''' <summary>Centres the rectangle and takes the largest zoom at which it fits the control.</summary>
        Public Function SetZoomToFitRect(rect As RectLatLng) As Boolean
            Position = rect.LocationMiddle
            Dim topLeft As New PointLatLng(rect.Lat, rect.Lng), bottomRight As New PointLatLng(rect.Lat - rect.HeightLat, rect.Lng + rect.WidthLng)
            For z As Integer = MaxZoom To MinZoom Step -1
                Dim a As Point = ToPixel(topLeft, z), b As Point = ToPixel(bottomRight, z)
                If Math.Abs(b.X - a.X) <= ActualWidth AndAlso Math.Abs(b.Y - a.Y) <= ActualHeight Then
                    Zoom = z
                    Return True
                End If
            Next
            Zoom = MinZoom
            Return False
        End Function

        ''' <summary>Fits the markers of one ZIndex (all markers when Nothing) into the view.</summary>
        Public Function ZoomAndCenterMarkers(zIndex As Integer?) As Boolean
            Dim points = Markers.Where(Function(m) Not zIndex.HasValue OrElse m.ZIndex = zIndex.Value).Select(Function(m) m.Position).ToList
            If points.Count = 0 Then Return False
            Dim top As Double = points.Max(Function(p) p.Lat), left As Double = points.Min(Function(p) p.Lng)
            Return SetZoomToFitRect(New RectLatLng(top, left, points.Max(Function(p) p.Lng) - left, top - points.Min(Function(p) p.Lat)))
        End Function

        ''' <summary>Builds the path of a route or polygon from its points, relative to its first point.</summary>
        Public Sub RegenerateShape(marker As GMapMarker)
            Dim route As GMapRoute = TryCast(marker, GMapRoute)
            If route Is Nothing OrElse route.Points.Count = 0 Then Return
            Dim origin As Point = FromLatLngToLocal(route.Position)
            Dim figure As New PathFigure With {.StartPoint = New Point(0, 0), .IsClosed = TypeOf route Is GMapPolygon}
            For Each p As PointLatLng In route.Points.Skip(1)
                Dim l As Point = FromLatLngToLocal(p)
                figure.Segments.Add(New LineSegment(New Point(l.X - origin.X, l.Y - origin.Y), True))
            Next
            Dim geometry As New PathGeometry
            geometry.Figures.Add(figure)
            marker.Shape = New Path With {.Data = geometry, .Stroke = Brushes.Blue, .StrokeThickness = 2}
            If Markers.Contains(marker) Then Markers_CollectionChanged(Nothing, Nothing)
        End Sub

        Public Sub ReloadMap()
            InvalidateArrange()
        End Sub

        Public Function ToImageSource() As ImageSource
            Dim bmp As New RenderTargetBitmap(Math.Max(1, CInt(ActualWidth)), Math.Max(1, CInt(ActualHeight)), 96, 96, PixelFormats.Pbgra32)
            bmp.Render(Me)
            Return bmp
        End Function

        Protected Overrides Function ArrangeOverride(arrangeSize As Size) As Size
            For Each m As GMapMarker In Markers
                If m.Shape IsNot Nothing Then
                    Dim l As Point = FromLatLngToLocal(m.Position)
                    Canvas.SetLeft(m.Shape, l.X + m.Offset.X)
                    Canvas.SetTop(m.Shape, l.Y + m.Offset.Y)
                    Panel.SetZIndex(m.Shape, m.ZIndex)
                End If
            Next
            Return MyBase.ArrangeOverride(arrangeSize)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Markers.Clear()
        End Sub
    End Class

End Namespace
