''' <summary>
''' Stores a three-coordinate integer position, which the constructor sets and one getter per
''' coordinate returns.
''' </summary>
Public Class MyPosition
    Private xInmm As Integer
    Private yInmm As Integer
    Private zInmm As Integer

    ''' <summary>
    ''' Arguments are stored unchanged, with no range check or unit conversion.
    ''' </summary>
    Public Sub New(x As Integer, y As Integer, z As Integer)
        Me.xInmm = x
        Me.yInmm = y
        Me.zInmm = z
    End Sub

    Public Function getXInmm() As Integer
        Return xInmm
    End Function

    Public Function getYInmm() As Integer
        Return yInmm
    End Function

    Public Function getZInmm() As Integer
        Return zInmm
    End Function

End Class
