' Runs a WPF window that reads color, depth and skeleton frames from the first Kinect sensor,
' shows the color image and saves snapshots on request. Loaded starts the sensor, enables the
' three streams and sizes the shared buffers from the frame dimensions. Only after that does it
' hook subAllFramesReady. For each complete frame set, depthFrameManipulation first fills
' depthData and the depth bitmap. Next, the first tracked skeleton is mapped into depth-image
' coordinates and fourteen joint distances are computed. Then color pixels far from the right
' knee's depth are blacked out before the color bitmap is updated. Button1_Click writes whatever
' those shared fields last held to timestamped files.
Imports Microsoft.Kinect
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' All fields are written on the UI thread by the frame handler and read by Button1_Click, so a
''' save captures the most recent processed frame set.
''' </summary>
Public Class MainWindow
    Private mySensor As KinectSensor
    Private colorWriteableBitmap As WriteableBitmap
    Private depthWriteableBitmap As WriteableBitmap
    ''' <summary>
    ''' Bgr32 bytes for one color frame, four per pixel, so 640x480 gives 1228800 bytes.
    ''' </summary>
    Private colorPixelData() As Byte
    Private rawDepthData() As DepthImagePixel
    ''' <summary>
    ''' One depth value per depth pixel in row-major order; after a frame with a tracked skeleton,
    ''' pixels outside the knee band hold 0.
    ''' </summary>
    Private depthData() As Integer
    Private infraredEnabled As Boolean = False
    ''' <summary>
    ''' Three Short channels per pixel, matching the Rgb48 layout of depthWriteableBitmap, so each
    ''' pixel is drawn as gray.
    ''' </summary>
    Private tempPixelData() As Short
    Private infraredPixelData() As Byte
    ''' <summary>
    ''' Loop counters kept as fields; depthFrameManipulation resets them to 0 on every call.
    ''' </summary>
    Private depthIndex As Integer = 0
    Private colorIndex As Integer = 0
    Private depth As Short = 0
    ''' <summary>
    ''' Slot 0 encodes the color snapshot and slot 1 the depth snapshot.
    ''' </summary>
    Private myEncoder(1) As PngBitmapEncoder
    Private myColorFrame As BitmapFrame
    Private myDepthFrame As BitmapFrame
    Private curTime As DateTime = DateTime.UtcNow
    Private myFileOut As FileStream
    ''' <summary>
    ''' Twenty slots filled in the order Enum.GetValues returns JointType values, one per joint.
    ''' </summary>
    Private convertedBodyPoints(19) As DepthImagePoint
    ''' <summary>
    ''' Fourteen 2D pixel distances in depth-image coordinates; distanceofPartsZ holds the matching
    ''' absolute depth differences. Both keep the previous values when a frame has no tracked
    ''' skeleton.
    ''' </summary>
    Private distanceOfParts(13) As Double
    Private distanceofPartsZ(13) As Double
    ''' <summary>
    ''' Maps eight joints (head, spine, hip center, shoulder center, right and left hand, right and
    ''' left foot) to their slots in convertedBodyPoints.
    ''' </summary>
    Dim posIndex(7) As Integer

    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            ' mySensor is still Nothing if Loaded closed the window before assigning it; the call
            ' then throws and the message is shown.
            mySensor.Stop()
        Catch ex As Exception
            MessageBox.Show("Sensor already stopped")
        End Try
    End Sub

    Private Sub MainWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' With no sensor attached, the window closes before any field is set.
        If KinectSensor.KinectSensors.Count <= 0 Then
            MessageBox.Show("Kinect not Found")
            Me.Close()
            Exit Sub
        End If

        'instantiate a sensor
        Try
            mySensor = KinectSensor.KinectSensors(0)
        Catch ex As Exception
            MessageBox.Show("Error loading sensor")
            Me.Close()
            Exit Sub
        End Try

        'start the sensor
        Try
            mySensor.Start()
            mySensor.ElevationAngle = 0
        Catch ex As Exception
            MessageBox.Show("Error starting sensor")
            Me.Close()
            Exit Sub
        End Try

        'enable depth, color, and skeleton streams
        Try
            ' Color and depth both use 640x480, so the masking loop can pair the i-th depth value
            ' with the i-th color pixel.
            mySensor.ColorStream.Enable(ColorImageFormat.RgbResolution640x480Fps30)
            mySensor.DepthStream.Enable(DepthImageFormat.Resolution640x480Fps30)
            mySensor.SkeletonStream.Enable(New TransformSmoothParameters())
            colorWriteableBitmap = New WriteableBitmap(mySensor.ColorStream.FrameWidth, mySensor.ColorStream.FrameHeight, 96, 96, Windows.Media.PixelFormats.Bgr32, Nothing)
            depthWriteableBitmap = New WriteableBitmap(mySensor.DepthStream.FrameWidth, mySensor.DepthStream.FrameHeight, 96, 96, Windows.Media.PixelFormats.Rgb48, Nothing)
            ' Buffers are sized from the enabled streams and must exist before the frame handler
            ' is attached, because it copies into them without checking sizes.
            ReDim depthData(mySensor.DepthStream.FrameWidth * mySensor.DepthStream.FrameHeight - 1)
            ReDim rawDepthData(mySensor.DepthStream.FrameWidth * mySensor.DepthStream.FrameHeight - 1)
            ' Three entries per depth pixel: 640*480*3 = 921600 Shorts.
            ReDim tempPixelData(mySensor.DepthStream.FrameHeight * mySensor.DepthStream.FrameWidth * 3 - 1)
            ReDim colorPixelData(mySensor.ColorStream.FramePixelDataLength - 1)

        Catch ex As Exception
            mySensor.Stop()
            MessageBox.Show("Error 1")
            Me.Close()
            Exit Sub
        End Try

        'add event handler for getting all frames
        AddHandler mySensor.AllFramesReady, AddressOf subAllFramesReady

        'set bitmap source
        Image1.Source = colorWriteableBitmap

    End Sub

    Private Sub subAllFramesReady(ByVal sender As Object, ByVal e As Microsoft.Kinect.AllFramesReadyEventArgs)
        Dim colorFrame As ColorImageFrame = e.OpenColorImageFrame()
        Dim depthFrame As DepthImageFrame = e.OpenDepthImageFrame()
        Dim skelFrame As SkeletonFrame = e.OpenSkeletonFrame()

        ' A frame set is processed only when all three frames are present; otherwise only the
        ' status label changes and the bitmaps keep their previous content.
        If (colorFrame Is Nothing) Or (depthFrame Is Nothing) Or (skelFrame Is Nothing) Then
            If depthFrame Is Nothing Then
                labelMisc.Foreground = Brushes.Red
                labelMisc.Content = "Null depth frame"
            Else
                labelMisc.Foreground = Brushes.Black
                labelMisc.Content = ""
            End If
        Else
            labelMisc.Foreground = Brushes.Black
            labelMisc.Content = ""
            ' Runs before the color masking below, which reads the depthData this call fills.
            depthFrameManipulation(depthFrame)
            Dim aSkeletons(skelFrame.SkeletonArrayLength - 1) As Skeleton
            skelFrame.CopySkeletonDataTo(aSkeletons)

            Dim trackedSkeletonIndex = 0
            ' After the loop, trackedSkeletonIndex is the index of the first Tracked skeleton, or
            ' the array length if none matched. A PositionOnly skeleton has no joint positions.
            For Each oneSkel In aSkeletons
                If oneSkel.TrackingState = SkeletonTrackingState.Tracked Then
                    Exit For
                End If
                trackedSkeletonIndex += 1
            Next

            Dim skeletonDetected = False
            If trackedSkeletonIndex < aSkeletons.Length Then
                Dim oneSkeleton = aSkeletons(trackedSkeletonIndex)

                'Save position of body parts which correspond to kinect's array of joint type
                Dim j = 0
                ' j counts the position in GetValues order, so posIndex records which
                ' convertedBodyPoints slot each of the eight joints occupies; the select is
                ' re-evaluated on every frame.
                For Each jType As JointType In [Enum].GetValues(GetType(JointType))
                    Select Case jType
                        Case JointType.Head
                            posIndex(0) = j
                        Case JointType.Spine
                            posIndex(1) = j
                        Case JointType.HipCenter
                            posIndex(2) = j
                        Case JointType.ShoulderCenter
                            posIndex(3) = j
                        Case JointType.HandRight
                            posIndex(4) = j
                        Case JointType.HandLeft
                            posIndex(5) = j
                        Case JointType.FootRight
                            posIndex(6) = j
                        Case JointType.FootLeft
                            posIndex(7) = j
                    End Select


                    Dim oneJoint = oneSkeleton.Joints(jType)
                    Dim position = oneJoint.Position
                    ' Projects the 3D joint position into the 640x480 depth image, giving pixel X,
                    ' Y and a depth value comparable to depthData.
                    convertedBodyPoints(j) = mySensor.CoordinateMapper.MapSkeletonPointToDepthPoint(position, DepthImageFormat.Resolution640x480Fps30)
                    j += 1
                Next

                ' Pairs each hand with spine, hip center, head and shoulder center, each foot with
                ' spine and hip center, and the head with spine and hip center. The Z entry is the
                ' square root of a square, i.e. the absolute depth difference: depths 2100 and
                ' 1900 give 200.
                For i = 0 To 13
                    Select Case i
                        Case 0
                            distanceOfParts(0) = euclideanDistance(convertedBodyPoints(posIndex(4)).X, convertedBodyPoints(posIndex(1)).X, convertedBodyPoints(posIndex(4)).Y, convertedBodyPoints(posIndex(1)).Y)
                            distanceofPartsZ(0) = Math.Sqrt((convertedBodyPoints(posIndex(4)).Depth - convertedBodyPoints(posIndex(1)).Depth) * (convertedBodyPoints(posIndex(4)).Depth - convertedBodyPoints(posIndex(1)).Depth))

                        Case 1
                            distanceOfParts(1) = euclideanDistance(convertedBodyPoints(posIndex(5)).X, convertedBodyPoints(posIndex(1)).X, convertedBodyPoints(posIndex(5)).Y, convertedBodyPoints(posIndex(1)).Y)
                            distanceofPartsZ(1) = Math.Sqrt((convertedBodyPoints(posIndex(5)).Depth - convertedBodyPoints(posIndex(1)).Depth) * (convertedBodyPoints(posIndex(5)).Depth - convertedBodyPoints(posIndex(1)).Depth))

                        Case 2
                            distanceOfParts(2) = euclideanDistance(convertedBodyPoints(posIndex(4)).X, convertedBodyPoints(posIndex(2)).X, convertedBodyPoints(posIndex(4)).Y, convertedBodyPoints(posIndex(2)).Y)
                            distanceofPartsZ(2) = Math.Sqrt((convertedBodyPoints(posIndex(4)).Depth - convertedBodyPoints(posIndex(2)).Depth) * (convertedBodyPoints(posIndex(4)).Depth - convertedBodyPoints(posIndex(2)).Depth))

                        Case 3
                            distanceOfParts(3) = euclideanDistance(convertedBodyPoints(posIndex(5)).X, convertedBodyPoints(posIndex(2)).X, convertedBodyPoints(posIndex(5)).Y, convertedBodyPoints(posIndex(2)).Y)
                            distanceofPartsZ(3) = Math.Sqrt((convertedBodyPoints(posIndex(5)).Depth - convertedBodyPoints(posIndex(2)).Depth) * (convertedBodyPoints(posIndex(5)).Depth - convertedBodyPoints(posIndex(2)).Depth))

                        Case 4

                            distanceOfParts(4) = euclideanDistance(convertedBodyPoints(posIndex(4)).X, convertedBodyPoints(posIndex(0)).X, convertedBodyPoints(posIndex(4)).Y, convertedBodyPoints(posIndex(0)).Y)
                            distanceofPartsZ(4) = Math.Sqrt((convertedBodyPoints(posIndex(4)).Depth - convertedBodyPoints(posIndex(0)).Depth) * (convertedBodyPoints(posIndex(4)).Depth - convertedBodyPoints(posIndex(0)).Depth))


                        Case 5
                            distanceOfParts(5) = euclideanDistance(convertedBodyPoints(posIndex(5)).X, convertedBodyPoints(posIndex(0)).X, convertedBodyPoints(posIndex(5)).Y, convertedBodyPoints(posIndex(0)).Y)
                            distanceofPartsZ(5) = Math.Sqrt((convertedBodyPoints(posIndex(5)).Depth - convertedBodyPoints(posIndex(0)).Depth) * (convertedBodyPoints(posIndex(5)).Depth - convertedBodyPoints(posIndex(0)).Depth))


                        Case 6
                            distanceOfParts(6) = euclideanDistance(convertedBodyPoints(posIndex(4)).X, convertedBodyPoints(posIndex(3)).X, convertedBodyPoints(posIndex(4)).Y, convertedBodyPoints(posIndex(3)).Y)
                            distanceofPartsZ(6) = Math.Sqrt((convertedBodyPoints(posIndex(4)).Depth - convertedBodyPoints(posIndex(3)).Depth) * (convertedBodyPoints(posIndex(4)).Depth - convertedBodyPoints(posIndex(3)).Depth))


                        Case 7
                            distanceOfParts(7) = euclideanDistance(convertedBodyPoints(posIndex(5)).X, convertedBodyPoints(posIndex(3)).X, convertedBodyPoints(posIndex(5)).Y, convertedBodyPoints(posIndex(3)).Y)
                            distanceofPartsZ(7) = Math.Sqrt((convertedBodyPoints(posIndex(5)).Depth - convertedBodyPoints(posIndex(3)).Depth) * (convertedBodyPoints(posIndex(5)).Depth - convertedBodyPoints(posIndex(3)).Depth))


                        Case 8
                            distanceOfParts(8) = euclideanDistance(convertedBodyPoints(posIndex(6)).X, convertedBodyPoints(posIndex(1)).X, convertedBodyPoints(posIndex(6)).Y, convertedBodyPoints(posIndex(1)).Y)
                            distanceofPartsZ(8) = Math.Sqrt((convertedBodyPoints(posIndex(6)).Depth - convertedBodyPoints(posIndex(1)).Depth) * (convertedBodyPoints(posIndex(6)).Depth - convertedBodyPoints(posIndex(1)).Depth))


                        Case 9
                            distanceOfParts(9) = euclideanDistance(convertedBodyPoints(posIndex(7)).X, convertedBodyPoints(posIndex(1)).X, convertedBodyPoints(posIndex(7)).Y, convertedBodyPoints(posIndex(1)).Y)
                            distanceofPartsZ(9) = Math.Sqrt((convertedBodyPoints(posIndex(7)).Depth - convertedBodyPoints(posIndex(1)).Depth) * (convertedBodyPoints(posIndex(7)).Depth - convertedBodyPoints(posIndex(1)).Depth))


                        Case 10
                            distanceOfParts(10) = euclideanDistance(convertedBodyPoints(posIndex(6)).X, convertedBodyPoints(posIndex(2)).X, convertedBodyPoints(posIndex(6)).Y, convertedBodyPoints(posIndex(2)).Y)
                            distanceofPartsZ(10) = Math.Sqrt((convertedBodyPoints(posIndex(6)).Depth - convertedBodyPoints(posIndex(2)).Depth) * (convertedBodyPoints(posIndex(6)).Depth - convertedBodyPoints(posIndex(2)).Depth))


                        Case 11
                            distanceOfParts(11) = euclideanDistance(convertedBodyPoints(posIndex(7)).X, convertedBodyPoints(posIndex(2)).X, convertedBodyPoints(posIndex(7)).Y, convertedBodyPoints(posIndex(2)).Y)
                            distanceofPartsZ(11) = Math.Sqrt((convertedBodyPoints(posIndex(7)).Depth - convertedBodyPoints(posIndex(2)).Depth) * (convertedBodyPoints(posIndex(7)).Depth - convertedBodyPoints(posIndex(2)).Depth))


                        Case 12
                            distanceOfParts(12) = euclideanDistance(convertedBodyPoints(posIndex(0)).X, convertedBodyPoints(posIndex(1)).X, convertedBodyPoints(posIndex(0)).Y, convertedBodyPoints(posIndex(1)).Y)
                            distanceofPartsZ(12) = Math.Sqrt((convertedBodyPoints(posIndex(0)).Depth - convertedBodyPoints(posIndex(1)).Depth) * (convertedBodyPoints(posIndex(0)).Depth - convertedBodyPoints(posIndex(1)).Depth))


                        Case 13
                            distanceOfParts(13) = euclideanDistance(convertedBodyPoints(posIndex(0)).X, convertedBodyPoints(posIndex(2)).X, convertedBodyPoints(posIndex(0)).Y, convertedBodyPoints(posIndex(2)).Y)
                            distanceofPartsZ(13) = Math.Sqrt((convertedBodyPoints(posIndex(0)).Depth - convertedBodyPoints(posIndex(2)).Depth) * (convertedBodyPoints(posIndex(0)).Depth - convertedBodyPoints(posIndex(2)).Depth))


                    End Select
                Next

                skeletonDetected = True
                labelSkeletonStatus.Foreground = Brushes.Green
                labelSkeletonStatus.Content = "Skeleton detected"
            Else
                labelSkeletonStatus.Foreground = Brushes.Red
                labelSkeletonStatus.Content = "Skeleton not detected"
            End If

            colorFrame.CopyPixelDataTo(colorPixelData)
            Dim colorCount = 0
            Dim depthCount = 0
            If skeletonDetected Then
                ' colorCount advances 4 bytes per pixel and depthCount 1, so both reach the end of
                ' a 640x480 frame together (1228800 bytes, 307200 depths).
                While colorCount < colorPixelData.Length - 1 And depthCount < depthData.Length
                    ' Keeps pixels within 450 depth units of the right knee. For example, if that
                    ' joint's depth is 2000, values from 1550 to 2450 survive. A depth of 0 falls
                    ' outside the band whenever the joint is deeper than 450.
                    If depthData(depthCount) > convertedBodyPoints(JointType.KneeRight).Depth + 450 Or depthData(depthCount) < convertedBodyPoints(JointType.KneeRight).Depth - 450 Then

                        depthData(depthCount) = 0
                        ' Clears blue, green and red; the fourth Bgr32 byte is left untouched.
                        colorPixelData(colorCount) = 0
                        colorPixelData(colorCount + 1) = 0
                        colorPixelData(colorCount + 2) = 0


                    End If

                    colorCount += 4
                    depthCount += 1
                End While

            End If
            ' Row stride is width times 4 bytes (640*4 = 2560); when no skeleton was found the
            ' unmasked frame is written.
            colorWriteableBitmap.WritePixels(New Int32Rect(0, 0, colorWriteableBitmap.PixelWidth, colorWriteableBitmap.PixelHeight), colorPixelData, colorWriteableBitmap.PixelWidth * Len(New Integer), 0)
        End If
        ' Frames go back to the sensor only when disposed; else it stops handing out new ones.
        If colorFrame IsNot Nothing Then colorFrame.Dispose()
        If depthFrame IsNot Nothing Then depthFrame.Dispose()
        If skelFrame IsNot Nothing Then skelFrame.Dispose()

    End Sub

    Private Sub depthFrameManipulation(ByVal depthImageIn As DepthImageFrame)
        ' Copies the whole frame into rawDepthData, which Loaded sized to width*height.
        depthImageIn.CopyDepthImagePixelDataTo(rawDepthData)

        depthIndex = 0
        colorIndex = 0
        While (depthIndex < rawDepthData.Length And colorIndex < tempPixelData.Length)
            depth = rawDepthData(depthIndex).Depth

            depthData(depthIndex) = depth
            ' The same depth goes into all three Rgb48 channels, giving a gray pixel whose
            ' brightness grows with distance.
            tempPixelData(colorIndex) = depth
            tempPixelData(colorIndex + 1) = depth
            tempPixelData(colorIndex + 2) = depth
            depthIndex += 1
            colorIndex += 3

        End While

        Try
            ' Stride is 2 bytes * 3 channels * 640 = 3840 bytes. This bitmap is not shown in
            ' Image1; it is only read when Button1 saves it.
            depthWriteableBitmap.WritePixels(New Int32Rect(0, 0, depthWriteableBitmap.PixelWidth, depthWriteableBitmap.PixelHeight), tempPixelData, Len(New Short) * 3 * depthWriteableBitmap.PixelWidth, 0)
        Catch ex As Exception
            labelMisc.Content = "Error"
        End Try


    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button1.Click

        curTime = DateTime.UtcNow
        ' Snapshots both bitmaps as they stand at the moment of the click.
        myColorFrame = BitmapFrame.Create(colorWriteableBitmap)
        myDepthFrame = BitmapFrame.Create(depthWriteableBitmap)

        If (myColorFrame Is Nothing) Or (myDepthFrame Is Nothing) Then
            MessageBox.Show("NULL")
            Exit Sub
        End If

        ' A BitmapEncoder can be saved only once, so new encoders are created on each click.
        myEncoder(0) = New PngBitmapEncoder
        myEncoder(1) = New PngBitmapEncoder

        myEncoder(0).Frames.Add(myColorFrame)
        myEncoder(1).Frames.Add(myDepthFrame)

        Try
            ' All files from one click share the same UTC timestamp so they can be matched; two
            ' clicks in the same second overwrite each other because FileMode.Create truncates.
            myFileOut = New FileStream("colorStream_" & curTime.ToString("MM-dd-yyyy_HHmm_ss") & ".png", FileMode.Create)
            myEncoder(0).Save(myFileOut)
            myFileOut.Close()

            myFileOut = New FileStream("depthStream_" & curTime.ToString("MM-dd-yyyy_HHmm_ss") & ".png", FileMode.Create)
            myEncoder(1).Save(myFileOut)
            myFileOut.Close()

        Catch ex As Exception
            Try
                If myFileOut IsNot Nothing Then myFileOut.Close()
            Catch
                ' Close releases the file even when its last write fails again here.
            End Try
            MessageBox.Show("Error saving images")
            ' A failed save closes the whole window, which also stops the sensor through the
            ' Closing handler.
            Me.Close()
            Exit Sub
        End Try

        Dim outFile As StreamWriter = Nothing
        Try
            'Save raw depth data
            outFile = New StreamWriter("depth_" & curTime.ToString("MM-dd-yyyy_HHmm_ss") & ".txt")
            ' Writes one line per depth pixel in row-major order, 307200 lines, including the
            ' zeros left by the knee masking.
            For Each value In depthData
                outFile.WriteLine(CStr(value))
            Next
            outFile.Close()

            ' Save converted feature points based on the original depth coordinates (x,y,z) 
            outFile = New StreamWriter("featurePoint20_" & curTime.ToString("MM-dd-yyyy_HHmm_ss") & ".txt")
            ' Twenty lines in JointType order, each "X Y Depth" in depth-image coordinates.
            For Each bodyPoint In convertedBodyPoints
                outFile.WriteLine(bodyPoint.X & " " & bodyPoint.Y & " " & bodyPoint.Depth)
            Next
            outFile.Close()

            'Save distance between body parts.
            outFile = New StreamWriter("featurePoint14_" & curTime.ToString("MM-dd-yyyy_HHmm_ss") & ".txt")
            ' Fourteen lines, each holding the 2D pixel distance and the absolute depth difference
            ' for one joint pair.
            For i = 0 To 13
                outFile.WriteLine(distanceOfParts(i) & " " & distanceofPartsZ(i))
            Next
            outFile.Close()

        Catch ex As Exception
            Try
                If outFile IsNot Nothing Then outFile.Close()
            Catch
                ' Close releases the file even when its last write fails again here.
            End Try
            MessageBox.Show("Error saving depth data")
            Me.Close()
            Exit Sub
        End Try

        MessageBox.Show("Saved")

    End Sub

    ''' <summary>
    ''' Arguments are ordered x1, x2, y1, y2 rather than as points: points (3,4) and (0,0) are
    ''' passed as 3, 0, 4, 0 and give 5.
    ''' </summary>
    Private Function euclideanDistance(ByVal x1 As Integer, ByVal x2 As Integer, ByVal y1 As Integer, ByVal y2 As Integer) As Double
        Return Math.Sqrt(((x1 - x2) * (x1 - x2)) + ((y1 - y2) * (y1 - y2)))
    End Function

End Class
