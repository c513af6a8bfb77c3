''' <summary>
''' A single-camera .avi clip (the AVI clip route): MP4ClipCreator's pipeline with its AVI writer.
''' </summary>
Public Class AVIClipCreator
    Inherits MP4ClipCreator

    ''' <summary>
    ''' Takes the AVI route's options and hands the base class a single camera, then sets the two
    ''' output options the base constructor does not take.
    ''' </summary>
    Public Sub New(ByVal cameraID As Integer, ByVal userName As String, ByVal userPassword As String, ByVal sessionID As Long,
                   ByVal serverAddress As String, ByVal serverPort As Integer, ByVal startTime As DateTime, ByVal endTime As DateTime,
                   ByVal clipFileName As String, ByVal makeExecutable As Boolean, ByVal includeWatermark As Boolean, ByVal usePassword As Boolean)
        ' Wraps the one camera in a list for the multi-camera base at NORMAL resolution; of the
        ' caller's options, only the watermark flag reaches the base constructor.
        MyBase.New(clipFileName, 0, New ArrayList From {cameraID}, serverAddress, serverPort, userName, userPassword, sessionID, startTime, endTime,
                   SyncPlayerClipResolution.NORMAL, 3, False, includeWatermark, False, Nothing, Nothing, Nothing, True, True, False)
        ' MakeExecutable and UsePassword are applied after the base constructor, through their
        ' IClipCreator properties.
        Me.MakeExecutable = makeExecutable
        Me.UsePassword = usePassword
    End Sub
End Class
