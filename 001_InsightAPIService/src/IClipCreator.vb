''' <summary>
''' A clip being written in the background (MP4ClipCreator, AVIClipCreator); ClipController keeps
''' them in CacheManager.ClipTasks by clip id.
''' </summary>
Public Interface IClipCreator
    Sub StartClipProcessing()
    Sub EndClipProcessing()
    Sub Close()
    Property ClipStatus() As TimeRangeClipBase.ClipState
    ReadOnly Property FileName() As String
    ReadOnly Property CameraID() As Integer
    ReadOnly Property ClipStart() As DateTime
    ReadOnly Property ClipEnd() As DateTime
    Property StatusMessage() As String
    Property MakeExecutable() As Boolean
    Property UsePassword() As Boolean
    Property Password() As String
    ReadOnly Property IsProcessing() As Boolean
    ReadOnly Property NumFramesWrittenToClip() As Integer
    ''' <summary>Percent done, 0 to 100; -1 on error.</summary>
    ReadOnly Property Progress() As Integer
    ''' <summary>The user who asked for the clip.</summary>
    ReadOnly Property UserName() As String
End Interface

Public Class TimeRangeClipBase
    Public Enum ClipState
        [Error] = -1
        Processing = 0
        Complete = 1
    End Enum
End Class
