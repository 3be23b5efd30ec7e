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

''' <summary>
''' A frame's data, released when the frame is disposed; the frame can't be read after that.
''' </summary>
Public MustInherit Class Frame(Of T)
    Implements IDisposable
    Protected data() As T

    Friend Sub New(data() As T)
        Me.data = data
    End Sub

    Protected Sub CopyDataTo(target() As T)
        data.CopyTo(target, 0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        data = Nothing
    End Sub
End Class

Public Class ColorImageFrame
    Inherits Frame(Of Byte)

    Friend Sub New(pixels() As Byte)
        MyBase.New(pixels)
    End Sub

    Public Sub CopyPixelDataTo(pixelData() As Byte)
        CopyDataTo(pixelData)
    End Sub
End Class

Public Class DepthImageFrame
    Inherits Frame(Of DepthImagePixel)

    Friend Sub New(pixels() As DepthImagePixel)
        MyBase.New(pixels)
    End Sub

    Public Sub CopyDepthImagePixelDataTo(pixelData() As DepthImagePixel)
        CopyDataTo(pixelData)
    End Sub
End Class

Public Class SkeletonFrame
    Inherits Frame(Of Skeleton)

    Friend Sub New(skeletons() As Skeleton)
        MyBase.New(skeletons)
    End Sub

    Public ReadOnly Property SkeletonArrayLength As Integer
        Get
            Return data.Length
        End Get
    End Property

    Public Sub CopySkeletonDataTo(skeletonData() As Skeleton)
        CopyDataTo(skeletonData)
    End Sub
End Class
