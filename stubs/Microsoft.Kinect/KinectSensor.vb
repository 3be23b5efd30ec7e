' Stand-in for the Kinect for Windows SDK 1.x sensor, a device that can't be had here. It plays back
' the frames in the folder that the KINECT_FRAMES environment variable names (see README.md).
Public Class KinectSensor
    Private ReadOnly framesFolder As String
    Private frameTimer As DispatcherTimer
    Friend colorPixels() As Byte
    Friend depthPixels() As DepthImagePixel
    Friend skeletons() As Skeleton

    Public Event AllFramesReady As EventHandler(Of AllFramesReadyEventArgs)

    ''' <summary>
    ''' One sensor when KINECT_FRAMES names an existing folder, otherwise none.
    ''' </summary>
    Public Shared ReadOnly Property KinectSensors As List(Of KinectSensor) = FindSensors()
    Public Property ElevationAngle As Integer
    Public ReadOnly Property ColorStream As New ColorImageStream()
    Public ReadOnly Property DepthStream As New DepthImageStream()
    Public ReadOnly Property SkeletonStream As New SkeletonStream()
    Public ReadOnly Property CoordinateMapper As New CoordinateMapper()

    Private Sub New(folder As String)
        framesFolder = folder
    End Sub

    Private Shared Function FindSensors() As List(Of KinectSensor)
        Dim found As New List(Of KinectSensor)
        Dim folder = Environment.GetEnvironmentVariable("KINECT_FRAMES")
        If Directory.Exists(folder) Then found.Add(New KinectSensor(folder))
        Return found
    End Function

    ''' <summary>
    ''' Reads color.png, depth.txt and skeleton.txt from the folder, then raises AllFramesReady about
    ''' 30 times a second on the calling thread until Stop. A missing file leaves its frame Nothing.
    ''' </summary>
    Public Sub Start()
        Dim colorFile = Path.Combine(framesFolder, "color.png")
        If File.Exists(colorFile) Then
            Dim picture = New FormatConvertedBitmap(BitmapFrame.Create(New Uri(Path.GetFullPath(colorFile)), BitmapCreateOptions.None, BitmapCacheOption.OnLoad), PixelFormats.Bgr32, Nothing, 0)
            ReDim colorPixels(picture.PixelWidth * picture.PixelHeight * 4 - 1)
            picture.CopyPixels(colorPixels, picture.PixelWidth * 4, 0)
        End If

        ' One depth value in millimetres a line, in frame order.
        Dim depthFile = Path.Combine(framesFolder, "depth.txt")
        If File.Exists(depthFile) Then
            Dim values = File.ReadAllLines(depthFile)
            ReDim depthPixels(DepthStream.FrameWidth * DepthStream.FrameHeight - 1)
            For i = 0 To values.Length - 1
                depthPixels(i).Depth = CShort(values(i))
            Next
        End If

        ' One joint a line: slot (0 to 5), JointType name, then x, y and z in metres.
        skeletons = New Skeleton(5) {}
        For i = 0 To skeletons.Length - 1
            skeletons(i) = New Skeleton()
        Next
        Dim skeletonFile = Path.Combine(framesFolder, "skeleton.txt")
        If File.Exists(skeletonFile) Then
            For Each line In File.ReadAllLines(skeletonFile)
                Dim fields = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                Dim oneSkeleton = skeletons(CInt(fields(0)))
                Dim jType As JointType = [Enum].Parse(GetType(JointType), fields(1))
                oneSkeleton.TrackingState = SkeletonTrackingState.Tracked
                oneSkeleton.Joints(jType).Position = New SkeletonPoint With {
                    .X = Single.Parse(fields(2), CultureInfo.InvariantCulture),
                    .Y = Single.Parse(fields(3), CultureInfo.InvariantCulture),
                    .Z = Single.Parse(fields(4), CultureInfo.InvariantCulture)}
            Next
        End If

        frameTimer = New DispatcherTimer(TimeSpan.FromMilliseconds(33), DispatcherPriority.Background, AddressOf RaiseAllFramesReady, Dispatcher.CurrentDispatcher)
    End Sub

    Public Sub [Stop]()
        If frameTimer IsNot Nothing Then frameTimer.Stop()
    End Sub

    Private Sub RaiseAllFramesReady(sender As Object, e As EventArgs)
        RaiseEvent AllFramesReady(Me, New AllFramesReadyEventArgs(Me))
    End Sub
End Class

Public Class ImageStream
    Friend IsEnabled As Boolean
    Public ReadOnly Property FrameWidth As Integer = 640
    Public ReadOnly Property FrameHeight As Integer = 480
End Class

Public Class ColorImageStream
    Inherits ImageStream

    ''' <summary>
    ''' Bgr32: four bytes a pixel.
    ''' </summary>
    Public ReadOnly Property FramePixelDataLength As Integer = FrameWidth * FrameHeight * 4

    Public Sub Enable(format As ColorImageFormat)
        IsEnabled = True
    End Sub
End Class

Public Class DepthImageStream
    Inherits ImageStream

    Public Sub Enable(format As DepthImageFormat)
        IsEnabled = True
    End Sub
End Class

Public Class SkeletonStream
    Friend IsEnabled As Boolean

    ''' <summary>
    ''' The skeletons are played back as read, with no smoothing.
    ''' </summary>
    Public Sub Enable(smoothParameters As TransformSmoothParameters)
        IsEnabled = True
    End Sub
End Class

Public Class CoordinateMapper
    ' Focal length in pixels of the 640x480 depth camera.
    Private Const FocalLength As Single = 571.26

    ''' <summary>
    ''' Projects a point in metres through a pinhole camera centred on the 640x480 depth image.
    ''' A point at or behind the camera, such as a joint that was not given, maps to (0, 0, 0).
    ''' </summary>
    Public Function MapSkeletonPointToDepthPoint(skeletonPoint As SkeletonPoint, depthImageFormat As DepthImageFormat) As DepthImagePoint
        If skeletonPoint.Z <= 0 Then Return New DepthImagePoint()
        Return New DepthImagePoint With {
            .X = CInt(320 + skeletonPoint.X * FocalLength / skeletonPoint.Z),
            .Y = CInt(240 - skeletonPoint.Y * FocalLength / skeletonPoint.Z),
            .Depth = CInt(skeletonPoint.Z * 1000)}
    End Function
End Class
