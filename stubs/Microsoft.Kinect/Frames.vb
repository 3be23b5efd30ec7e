' Stand-in for the Kinect for Windows SDK 1.x frames, handed out by the stand-in sensor in
' KinectSensor.vb from the frames folder it read at Start.
Public Class AllFramesReadyEventArgs
    Inherits EventArgs
    Private ReadOnly sensor As KinectSensor

    Friend Sub New(sensor As KinectSensor)
        Me.sensor = sensor
    End Sub

    ''' <summary>
    ''' Nothing when the color stream is not enabled or the folder has no color.png.
    ''' </summary>
    Public Function OpenColorImageFrame() As ColorImageFrame
        If Not sensor.ColorStream.IsEnabled OrElse sensor.colorPixels Is Nothing Then Return Nothing
        Return New ColorImageFrame(sensor.colorPixels)
    End Function

    ''' <summary>
    ''' Nothing when the depth stream is not enabled or the folder has no depth.txt.
    ''' </summary>
    Public Function OpenDepthImageFrame() As DepthImageFrame
        If Not sensor.DepthStream.IsEnabled OrElse sensor.depthPixels Is Nothing Then Return Nothing
        Return New DepthImageFrame(sensor.depthPixels)
    End Function

    ''' <summary>
    ''' Nothing when the skeleton stream is not enabled.
    ''' </summary>
    Public Function OpenSkeletonFrame() As SkeletonFrame
        If Not sensor.SkeletonStream.IsEnabled Then Return Nothing
        Return New SkeletonFrame(sensor.skeletons)
    End Function
End Class

Public Class ColorImageFrame
    Implements IDisposable
    Private pixels() As Byte

    Friend Sub New(pixels() As Byte)
        Me.pixels = pixels
    End Sub

    Public Sub CopyPixelDataTo(pixelData() As Byte)
        pixels.CopyTo(pixelData, 0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        pixels = Nothing
    End Sub
End Class

Public Class DepthImageFrame
    Implements IDisposable
    Private pixels() As DepthImagePixel

    Friend Sub New(pixels() As DepthImagePixel)
        Me.pixels = pixels
    End Sub

    Public Sub CopyDepthImagePixelDataTo(pixelData() As DepthImagePixel)
        pixels.CopyTo(pixelData, 0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        pixels = Nothing
    End Sub
End Class

Public Class SkeletonFrame
    Implements IDisposable
    Private skeletons() As Skeleton

    Friend Sub New(skeletons() As Skeleton)
        Me.skeletons = skeletons
    End Sub

    Public ReadOnly Property SkeletonArrayLength As Integer
        Get
            Return skeletons.Length
        End Get
    End Property

    Public Sub CopySkeletonDataTo(skeletonData() As Skeleton)
        skeletons.CopyTo(skeletonData, 0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        skeletons = Nothing
    End Sub
End Class
