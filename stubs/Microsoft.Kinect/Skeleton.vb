' Stand-in for the Kinect for Windows SDK 1.x skeleton, point and format types, for the stand-in
' sensor in KinectSensor.vb.
Public Class Skeleton
    Public Property TrackingState As SkeletonTrackingState

    ''' <summary>
    ''' One joint for each JointType, indexed by it.
    ''' </summary>
    Public ReadOnly Property Joints As Joint() = New Joint(19) {}
End Class

Public Structure Joint
    Public Position As SkeletonPoint
End Structure

''' <summary>
''' A point in metres from the sensor.
''' </summary>
Public Structure SkeletonPoint
    Public X As Single
    Public Y As Single
    Public Z As Single
End Structure

''' <summary>
''' A pixel of the depth image and its depth in millimetres.
''' </summary>
Public Structure DepthImagePoint
    Public X As Integer
    Public Y As Integer
    Public Depth As Integer
End Structure

''' <summary>
''' Depth in millimetres.
''' </summary>
Public Structure DepthImagePixel
    Public Depth As Short
End Structure

''' <summary>
''' Smoothing settings for the skeleton stream, which the stand-in does not apply.
''' </summary>
Public Class TransformSmoothParameters
End Class

Public Enum ColorImageFormat
    RgbResolution640x480Fps30
End Enum

Public Enum DepthImageFormat
    Resolution640x480Fps30
End Enum

Public Enum SkeletonTrackingState
    NotTracked
    Tracked
End Enum

Public Enum JointType
    HipCenter
    Spine
    ShoulderCenter
    Head
    ShoulderLeft
    ElbowLeft
    WristLeft
    HandLeft
    ShoulderRight
    ElbowRight
    WristRight
    HandRight
    HipLeft
    KneeLeft
    AnkleLeft
    FootLeft
    HipRight
    KneeRight
    AnkleRight
    FootRight
End Enum
