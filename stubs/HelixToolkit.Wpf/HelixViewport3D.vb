' Stand-in for HelixToolkit.Wpf's HelixViewport3D, which is not served here. It hosts a Viewport3D
' with a perspective camera and holds only what RView 3D uses: no mouse camera control, no axes.

<Assembly: XmlnsDefinition("http://helix-toolkit.org/wpf", "HelixToolkit.Wpf")>

Namespace HelixToolkit.Wpf

    <ContentProperty("Children")>
    Public Class HelixViewport3D
        Inherits Border

        Private ReadOnly viewport As New Viewport3D()
        Private ReadOnly camera As New PerspectiveCamera(New Point3D(0, 0, 10), New Vector3D(0, 0, -10), New Vector3D(0, 1, 0), 45)

        Public Sub New()
            ' The background catches clicks on empty space; only the Viewport3D lies over it.
            Background = Brushes.Transparent
            viewport.Camera = camera
            Child = viewport
            AddHandler Loaded, Sub() If ZoomExtentsWhenLoaded Then ZoomExtents()
        End Sub

        ''' <summary>The 3D scene: the Viewport3D's visuals.</summary>
        Public ReadOnly Property Children As Visual3DCollection
            Get
                Return viewport.Children
            End Get
        End Property

        ''' <summary>Kept for the XAML; this stand-in draws no axes.</summary>
        Public Property ShowCoordinateSystem As Boolean

        Public Property ZoomExtentsWhenLoaded As Boolean

        ''' <summary>Moves the camera along its look direction so that the bounds of the content fill the view.</summary>
        Public Sub ZoomExtents()
            Dim bounds As Rect3D = Rect3D.Empty
            For Each visual As Visual3D In viewport.Children
                bounds.Union(VisualTreeHelper.GetDescendantBounds(visual))
            Next
            If bounds.IsEmpty Then Return

            Dim centre As New Point3D(bounds.X + bounds.SizeX / 2, bounds.Y + bounds.SizeY / 2, bounds.Z + bounds.SizeZ / 2)
            Dim radius As Double = New Vector3D(bounds.SizeX, bounds.SizeY, bounds.SizeZ).Length / 2
            ' FieldOfView is horizontal; in a view wider than tall the vertical angle is the narrower.
            Dim halfAngle As Double = camera.FieldOfView * Math.PI / 360
            If ActualWidth > 0 AndAlso ActualHeight < ActualWidth Then halfAngle = Math.Atan(Math.Tan(halfAngle) * ActualHeight / ActualWidth)
            Dim distance As Double = radius / Math.Sin(halfAngle)

            Dim direction As Vector3D = camera.LookDirection
            direction.Normalize()
            camera.LookDirection = direction
            camera.Position = centre - direction * distance
            camera.NearPlaneDistance = distance / 100
        End Sub

        ''' <summary>Renders the control as it stands on screen to a PNG file.</summary>
        Public Sub Export(fileName As String)
            Dim bitmap As New RenderTargetBitmap(CInt(ActualWidth), CInt(ActualHeight), 96, 96, PixelFormats.Pbgra32)
            bitmap.Render(Me)
            Dim encoder As New PngBitmapEncoder()
            encoder.Frames.Add(BitmapFrame.Create(bitmap))
            Using stream As New FileStream(fileName, FileMode.Create)
                encoder.Save(stream)
            End Using
        End Sub

    End Class

End Namespace
