' Builds one video clip file (AVI, or MP4 when requested) from the recorded video of one or more
' cameras over a time range. It either composes decoded frames into a multi-camera layout or, for
' a single camera, passes the recorded compressed frames through. The constructor normalizes the
' output name, sizes the layout canvas and camera rectangles, fixes the time range and creates one
' ClipLoader per camera. StartClipProcessing then starts two threads: a LoadData thread that keeps
' the loaders fed, and a ProcessImages thread that repeatedly takes the cameras with the earliest
' next frame, updates the shared RGB24 canvas and hands the result to WriteOneFrameToClip. That
' method creates the writer on first use, reopens it as _Split_ parts when size limits are
' reached, and the writer is closed when processing ends. Both threads share the loaders and the
' m_bGo flag, m_AllImageBufLocker guards the canvas, and Close stops both threads before freeing
' the canvas and the loaders.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Threading
Imports Elvivex.LIB
Imports Elvivex.LIB.VI
Imports Elvivex.LIB.MediaShare
Imports Elvivex.LIB.IPCType
Imports Elvivex.LIB.VITypes
Imports System.IO
Public Class MP4ClipCreator
    Implements IClipCreator

    ''' <summary>
    ''' Shared by every instance: when True, LogDebugInfo appends timestamped messages from
    ''' ProcessImages to the file named on the next line; when False it returns at once.
    ''' </summary>
    Public Shared m_bDebug As Boolean = False
    Public Shared m_strDebugFile As String = "C:\ClipDebug.txt"

    ''' <summary>
    ''' Picks the layout canvas size in GetClipResolution: LOW is 640x480, HIGH is 1600x1200, and
    ''' NORMAL (or any other value) is 1280x960. A single-camera clip can later be resized to its
    ''' first decoded frame's size.
    ''' </summary>
    Public Enum SyncPlayerClipResolution
        LOW
        NORMAL
        HIGH
    End Enum

    ''' <summary>
    ''' Unmanaged RGB24 canvas, 3 bytes per pixel, holding the composed layout frame. Rows are
    ''' stored bottom-up, so buffer row 0 is the bottom row of the picture; this is why every writer
    ''' into it computes its offset from m_ClipHeight minus the top. It is allocated with
    ''' AllocCoTaskMem, reused across resizes that do not grow it, and freed in CleanBuffers.
    ''' </summary>
    Private m_AllImagesBuf As IntPtr
    Private m_OrigFrameBuf As IntPtr

    ''' <summary>
    ''' Number of bytes actually allocated for m_AllImagesBuf. It only grows, so it can exceed
    ''' m_ClipWidth*m_ClipHeight*3 after a single-camera resize to a smaller frame.
    ''' </summary>
    Private m_AllImagesBufSize As Integer
    Private m_CurOrigFrameLen As Integer
    Private m_ClipWidth As Integer
    Private m_ClipHeight As Integer
    ''' <summary>
    ''' Bytes in one composed frame (width*height*3), set when a writer is created;
    ''' WriteOneFrameToClip writes the smaller of this and m_AllImagesBufSize.
    ''' </summary>
    Private m_ClipFrameSize As Integer
    Private m_ClipRes As SyncPlayerClipResolution

    Private m_Writer As GenWriter
    ''' <summary>
    ''' Set by StartClipProcessing and cleared by Close or when ProcessImages ends; both worker
    ''' loops poll it, and IsProcessing reports it.
    ''' </summary>
    Private m_bGo As Boolean = False 'thread go flag
    Private _ServerAddress As String
    Private _ServerPort As Int32
    Private _UserName As String
    Private _UserPassword As String
    Private _SessionID As Int64
    Private m_ThreadLoadFrames As Thread 'thread that runs LoadData
    Private m_ThreadGenerateClip As Thread 'thread to write clip
    Private m_StartTime As DateTime 'replay start time
    Private m_EndTime As DateTime 'replay end time
    Private m_CamIDList As ArrayList 'list of cameras that are in the replay layout
    Private m_Progress As Integer 'export progress [0, 100]
    Private m_FileName As String = String.Empty
    ''' <summary>
    ''' Output frame rate, chosen when a writer is created from the loaders' RoundedMaxFrameRate and
    ''' clamped to 1..60, or 30 when no loader reports a rate.
    ''' </summary>
    Private m_IntFrameRate As Double
    ''' <summary>
    ''' Target spacing between output frames in milliseconds, rounded from 1000/m_IntFrameRate: 25
    ''' fps gives 40, and the 30 fps default gives 33. It stays 0 until the first writer exists, so
    ''' ProcessImages falls back to 33 ms before then.
    ''' </summary>
    Private m_MinIntervalMs As Integer
    Private m_Quality As Integer = 3 'output avi file quality (1 Fair, 2 Good, 3 BEST)
    Private m_FrameIndex As Integer
    Private m_LayoutID As Integer
    Private m_window As DispWindow
    ''' <summary>
    ''' Maps each camera ID to its region of the canvas in top-down picture coordinates; these are
    ''' converted to bottom-up offsets wherever bytes are written.
    ''' </summary>
    Private m_CamWindowRectList As Dictionary(Of Integer, Rectangle)
    ''' <summary>
    ''' One ClipLoader per camera ID, built by ConstructCamCtrlList and shared by both worker
    ''' threads; CleanCtrls closes them and sets the dictionary to Nothing.
    ''' </summary>
    Private m_ClipCamCtrlList As Dictionary(Of Integer, ClipLoader) 'CameraClipController
    Private m_EnBurnTimeStamp As Boolean 'Enable time stamp
    Private m_bInitTimeBurner As Boolean 'initialized globals for time stamp
    Private m_TimeBackground As System.Drawing.Bitmap
    Private m_Font As System.Drawing.Font
    Private m_BlackBrush As SolidBrush
    Private m_WhiteBrush As SolidBrush
    Private m_tBurnWidth As Integer
    Private m_tBurnHeight As Integer
    Private m_fontSize As Integer
    Private m_StreamingTrace As MediaStreamingTrace 'trace the time that is passing through media streaming
    Private m_bMakeExe As Boolean = False 'whether make self-extractor executable
    Private m_bUsePassword As Boolean = False 'whether use password
    Private m_strPassword As String = String.Empty 'password string
    Private m_EnCompanyLogoWaterMark As Boolean 'company logo water mark
    Private m_LogoBurner As LogoBurner 'Logo burner object (if not Nothing)
    Private m_ROIList As Dictionary(Of Integer, NormalizedRect) = Nothing 'CamID->NormalizedRect(ROI definition)
    Private m_Unit360CamParamList As Dictionary(Of Integer, Unit360CamParam) = Nothing 'ID->Unit360CamParam List
    Private m_RotateList As Dictionary(Of Integer, eImageTransformMethod) = Nothing 'ID->rotate type list
    Private m_bInitLayoutWindow As Boolean = False
    ''' <summary>
    ''' Held by ProcessImages while a camera image is copied in, and by WriteOneFrameToClip while a
    ''' timestamp is burned or the canvas is handed to the writer.
    ''' </summary>
    Private m_AllImageBufLocker As New Object 'mutex object on m_AllImagesBuf
    Private m_NumFramesWrittenToClip As Integer = 0
    ''' <summary>
    ''' True while the current writer receives the cameras' original compressed frames instead of
    ''' the composed canvas; the choice is made anew each time a writer is created.
    ''' </summary>
    Private m_bKeepOriginalData As Boolean = False
    ''' <summary>
    ''' Integer.MaxValue serves as the "no common original format" marker, both here and for
    ''' ClipLoader.SameVideoFcc in WriteOneFrameToClip.
    ''' </summary>
    Private m_OrigVideoFcc As FourCCValue = Integer.MaxValue
    Private m_OrigPanoramaType As PanoramaCameraType = PanoramaCameraType.NONE
    Private m_bAttachFileEndWatermark As Boolean = False
    Private m_bEnableAudio As Boolean 'whether this clip contains audio
    Private m_bExcludeInxFileInExe As Boolean = False 'exclude .inx file in self-extractor executable
    ''' <summary>
    ''' Scales progress when a self-extractor is also requested. Progress reports m_Progress*0.8, so
    ''' clip creation tops out near 80 and leaves the rest of the range for building the executable.
    ''' ProcessImages stores 100/0.8 = 125 at the end, so Progress then reads 100.
    ''' </summary>
    Private Const ExeProgressScaler As Double = 0.8
    Private m_bUseMP4File As Boolean = False 'Output mp4 file
    Private m_MP4Writer As VIMP4Writer = Nothing 'mp4 file writer
    Private m_bAllImageBufRefreshed As Boolean = False
    ''' <summary>
    ''' Frames from different cameras whose next times differ by at most this many milliseconds are
    ''' written as one composed frame; the value is recalculated per writer as 2*m_MinIntervalMs
    ''' clamped to 100..500.
    ''' </summary>
    Private m_FrameGapThreshold As Integer = 100
    ''' <summary>
    ''' Null video samples are inserted between two multi-camera frames only when their spacing is
    ''' no larger than this; the value is recalculated per writer as min(1000, 5*m_MinIntervalMs).
    ''' </summary>
    Private m_FrameGapUpperBound As Integer = 1000 'Cap gap interval to avoid huge memory usage
    ''' <summary>
    ''' Cameras chosen for the current output frame, refilled by every GetNextEarliestTime call.
    ''' Index 0 is the camera with the earliest time, and WriteOneFrameToClip and
    ''' WriteAudioSamplesToClip read this list right after it is filled.
    ''' </summary>
    Private m_localCamCtrlList As ArrayList = Nothing
    ''' <summary>
    ''' Capture time of the last video frame handed to the writer; WriteAudioSamplesToClip writes
    ''' only audio samples earlier than this, so audio never runs ahead of video.
    ''' </summary>
    Private m_CaptureTimeOfLastFrameWritten As DateTime
    Private Const cSleepModS As Long = 50L
    Private Const cSleepModL As Long = 100L
    Private b1st As Boolean = True
    ''' <summary>
    ''' Count of _Split_ parts produced so far. While it is 0 the clip has not been split, and
    ''' m_RefFilename is refreshed from m_FileName before each frame.
    ''' </summary>
    Private m_ClipFileSplitIndex As Integer = 0
    Private m_bIsSplitInfoShownAlready As Boolean = False
    Private m_bIsAudioDataWritten As Boolean = False 'split of video clip

    ''' <summary>
    ''' Size at which the writer is closed and a new part is started. WriteOneFrameToClip resets it
    ''' before each frame, to 4000000000 bytes for MP4 output or back to this value for AVI, and it
    ''' is also checked after audio writes.
    ''' </summary>
    Private m_lMaxFileSize As Long = 1610612736L '1.5 GB
    ''' <summary>
    ''' Unsplit output name from which every _Split_ part name is derived.
    ''' </summary>
    Private m_RefFilename As String
    Private m_CamWaterMark As CameraTitleWatermark = Nothing
    Private m_CamWaterMarkPosition As CameraTitleWatermark.WatermarkPosition = CType(6, CameraTitleWatermark.WatermarkPosition) 'default position
    Private m_CamWaterMarkColor As Color = Color.White 'default camera watermark color

    'support MP4 video format
    Public Sub New(ByVal clipfn As String, ByVal LayoutID As Integer, ByVal CamIDList As ArrayList, _
              ByVal serverAddress As String, ByVal serverPort As Int32, ByVal userName As String, ByVal userPassword As String, ByVal sessionID As Int64, _
              ByVal StartTime As DateTime, ByVal EndTime As DateTime, Optional ByVal ClipRes As SyncPlayerClipResolution = SyncPlayerClipResolution.NORMAL, _
              Optional ByVal Quality As Integer = 3, Optional ByVal bBurnTimeStamp As Boolean = False, Optional ByVal bCompanyLogoWaterMark As Boolean = False, _
              Optional ByVal bAttachFileEndWatermark As Boolean = False, Optional ByVal ROIList As Dictionary(Of Integer, NormalizedRect) = Nothing, Optional ByVal Unit360CamParamList As Dictionary(Of Integer, Unit360CamParam) = Nothing, _
              Optional ByVal lRotateList As Dictionary(Of Integer, eImageTransformMethod) = Nothing, _
              Optional ByVal bEnableAudio As Boolean = False, Optional ByVal bUseExactTimes As Boolean = False, Optional ByVal bUseMP4File As Boolean = False)
        'we may need to change the name of the clip
        _ServerAddress = serverAddress
        ' The connection and session values are stored only to be handed to each ClipLoader in
        ' ConstructCamCtrlList.
        _ServerPort = serverPort
        _UserName = userName
        _UserPassword = userPassword
        _SessionID = sessionID

        ' The timestamp and logo flags can later be switched off by WriteOneFrameToClip when a
        ' single-camera clip keeps the original compressed frames.
        m_EnBurnTimeStamp = bBurnTimeStamp
        m_bEnableAudio = bEnableAudio
        m_EnCompanyLogoWaterMark = bCompanyLogoWaterMark
        m_bAttachFileEndWatermark = bAttachFileEndWatermark

        m_LayoutID = LayoutID
        m_CamIDList = CamIDList

        ' These optional per-camera dictionaries may be Nothing; ConstructCamCtrlList applies an
        ' entry only when the camera's ID is a key.
        m_ROIList = ROIList
        m_Unit360CamParamList = Unit360CamParamList
        m_RotateList = lRotateList
        m_ClipCamCtrlList = New Dictionary(Of Integer, ClipLoader)

        ' Doubled slashes or backslashes collapse into one backslash. C:\\Clips\\a.avi becomes
        ' C:\Clips\a.avi. The leading two of a network share path (\\server\share\a.avi) stay.
        Dim bSharePath As Boolean = clipfn.StartsWith("\\")
        clipfn = clipfn.Replace("//", "\")
        clipfn = clipfn.Replace("\\", "\")
        ' StartsWith was tested before the replacements, which also collapse the leading pair of a
        ' share path, so one backslash is put back here.
        If bSharePath Then clipfn = "\" & clipfn

        Try
            ' Spaces in the first six characters become underscores, so "C:\My Clips\a.avi"
            ' becomes "C:\My_Clips\a.avi". A name shorter than six characters makes Substring
            ' throw, and the catch leaves the name unchanged.
            Dim tStr As String = clipfn.Substring(0, 6)
            If tStr.Contains(" ") Then
                Dim tStr2 As String = tStr.Replace(" ", "_")
                clipfn = tStr2 + clipfn.Substring(6, clipfn.Length - 6)
            End If
        Catch ex As Exception

        End Try

        Try
            ' When the path still contains a space, only the part after the last backslash is
            ' changed: spaces become underscores and colons are removed. For example, "D:\Video
            ' Files\Cam 1 12:30.avi" keeps its folder and ends in "Cam_1_1230.avi". Colons in the
            ' name stay when the path has no space.
            If clipfn.Contains(" ") Then
                If clipfn.Contains(" ") Then
                    Dim tDivider As Integer = clipfn.LastIndexOf("\")
                    Dim strName As String = clipfn.Substring(tDivider + 1, clipfn.Length - tDivider - 1)
                    strName = strName.Replace(" ", "_")
                    strName = strName.Replace(":", "")

                    Dim tPath As String = clipfn.Substring(0, tDivider + 1)

                    clipfn = tPath + strName
                End If
            End If
        Catch ex As Exception

        End Try

        m_FileName = clipfn
        ' Any occurrence of ".exe" in the path, not only at the end, is replaced by ".avi".
        If m_FileName.Contains(".exe") Then
            m_FileName = m_FileName.Replace(".exe", ".avi")
        End If

        'support MP4 format only
        If bUseMP4File Then
            m_bUseMP4File = True
            ' Everything after the last dot is replaced, so "cam.avi" becomes "cam.mp4";
            ' m_bUseMP4File then selects VIMP4Writer instead of GenWriter everywhere below.
            Dim iDotLoc As Integer = m_FileName.LastIndexOf(".")
            m_FileName = m_FileName.Substring(0, iDotLoc + 1) & "mp4"
        End If

        ' Quality goes only to GenWriter for AVI output; the MP4 writer is always given 0.
        m_Quality = Quality
        m_ClipRes = ClipRes
        ' InitLayouts must run before ConstructCamCtrlList, because each loader is sized from the
        ' camera rectangle computed here.
        InitLayouts()

        m_Writer = Nothing
        m_MP4Writer = Nothing
        m_IntFrameRate = 0.0
        m_FrameIndex = 0
        m_ThreadLoadFrames = Nothing
        m_ThreadGenerateClip = Nothing

        'trim start/end time to improve performance
        If bUseExactTimes = False Then
            ' Ranges longer than 60 seconds are forced onto the exact-time path, so they are not
            ' widened to whole minutes.
            If EndTime.Subtract(StartTime).TotalSeconds > 60 Then
                bUseExactTimes = True
            End If
        End If

        ' Exact times get one second of margin on each side, so 10:00:00 to 10:05:00 becomes
        ' 09:59:59 to 10:05:01. Otherwise the start drops to its minute and the end becomes the
        ' following minute, so 10:15:20 to 10:15:50 becomes 10:15:00 to 10:16:00.
        If bUseExactTimes Then
            m_StartTime = StartTime.AddSeconds(-1.0)
            m_EndTime = EndTime.AddSeconds(1.0)
        Else
            m_StartTime = TruncSecond(StartTime)
            m_EndTime = TruncSecond(EndTime.AddSeconds(60.0))
        End If
        ' Needs m_StartTime and m_EndTime set above, since each ClipLoader is created with this
        ' range.
        ConstructCamCtrlList()
    End Sub

    '****** Start AVI Clip Processing ********
    Public Sub StartClipProcessing() Implements IClipCreator.StartClipProcessing
        ' The two threads are created only once; a second call while their fields are still set
        ' only resets progress and the go flag. LoadData feeds the loaders while ProcessImages
        ' consumes them, and each thread clears its own field when it leaves its loop.
        m_Progress = 0
        m_bGo = True

        If m_ThreadLoadFrames Is Nothing Then
            m_ThreadLoadFrames = New Thread(AddressOf LoadData)
            m_ThreadLoadFrames.IsBackground = True
            m_ThreadLoadFrames.Start()
        End If

        If m_ThreadGenerateClip Is Nothing Then
            m_ThreadGenerateClip = New Thread(AddressOf ProcessImages)
            m_ThreadGenerateClip.IsBackground = True
            m_ThreadGenerateClip.Start()
        End If
    End Sub
    ''' <summary>
    ''' Same as Close: it stops both threads and releases the canvas, loaders, logo burner and
    ''' watermark.
    ''' </summary>
    Public Sub EndClipProcessing() Implements IClipCreator.EndClipProcessing
        Close()
    End Sub

    Public Property ClipStatus() As TimeRangeClipBase.ClipState Implements IClipCreator.ClipStatus
        Get
            ' A reported progress of 0 to 99 maps to state 0 and exactly 100 maps to state 1.
            ' Any other value, including -1, maps to state -1.
            If Progress >= 0 AndAlso Progress < 100 Then
                Return TimeRangeClipBase.ClipState.Processing
            ElseIf Progress = 100 Then
                Return TimeRangeClipBase.ClipState.Complete
            Else
                Return TimeRangeClipBase.ClipState.[Error]
            End If
        End Get
        Set(ByVal value As TimeRangeClipBase.ClipState)

        End Set
    End Property

    '****** Get Clip file name ********
    Public ReadOnly Property FileName() As String Implements IClipCreator.FileName
        Get
            ' After the first split this is the name of the _Split_0 part.
            Return m_FileName
        End Get
    End Property

    '****** Get Camera ID (each Clip Instance represents ONE camera and use UNIQUE file name) ********
    Public ReadOnly Property CameraID() As Integer Implements IClipCreator.CameraID
        Get
            ' Returns the first ID in the camera list, so a layout clip reports only its first
            ' camera.
            Return CType(m_CamIDList(0), Integer)
        End Get
    End Property

    '****** Get Clip Range Start Time ********
    Public ReadOnly Property ClipStart() As DateTime Implements IClipCreator.ClipStart
        Get
            ' This is the padded or minute-rounded range from the constructor, not the range that
            ' was requested.
            Return m_StartTime
        End Get
    End Property

    '****** Get Clip Range End Time ********
    Public ReadOnly Property ClipEnd() As DateTime Implements IClipCreator.ClipEnd
        Get
            Return m_EndTime
        End Get
    End Property

    '******** Get Clip status Message *********
    Public Property StatusMessage() As String Implements IClipCreator.StatusMessage
        Get
            Return String.Empty
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    '******* Trunc to minute **********
    Private Function TruncSecond(ByVal [source] As DateTime)
        ' Drops seconds and milliseconds, keeping the date, hour and minute.
        Return New DateTime(source.Year, source.Month, source.Day, source.Hour, source.Minute, 0, 0)
    End Function
    ''' <summary>
    ''' Runs once per instance. It sizes the canvas for m_ClipRes, computes the camera rectangles,
    ''' then grays each rectangle and draws "No Video" in it. The order matters, because the logo is
    ''' drawn into m_AllImagesBuf at the rectangles just computed.
    ''' </summary>
    Private Sub InitLayouts()
        If m_bInitLayoutWindow Then Return
        GetClipResolution(m_ClipRes)
        LocateCameraWindowPositions()
        BurnNoVideoLogo() 'burn "NO VIDEO" logo in running clip
        m_bInitLayoutWindow = True
    End Sub
    'Single window layout support, especially for rotation by 90, 270 angles
    Private Sub AdjustSingleLayout(ByVal w As Integer, ByVal h As Integer)
        ' Only for a one-camera clip. ProcessImages calls this with the first decoded frame's size
        ' (for example, a frame rotated to 480x640); it makes the canvas exactly that size,
        ' discards the old DispWindow and recomputes the rectangle.
        If m_CamIDList Is Nothing OrElse m_CamIDList.Count <> 1 Then Return
        GetClipResolution(m_ClipRes, w, h)
        If m_window IsNot Nothing Then
            m_window.Close()
            m_window = Nothing
        End If
        If (m_CamWindowRectList IsNot Nothing) Then
            m_CamWindowRectList.Clear()
        End If
        LocateCameraWindowPositions()
    End Sub
    Private Sub LocateCameraWindowPositions()
        ' Without a canvas size, cameras or a layout ID, no rectangles are made, and
        ' GetCamPosition then gives every camera the whole canvas.
        If m_ClipWidth = 0 OrElse m_ClipHeight = 0 OrElse m_CamIDList Is Nothing OrElse m_CamIDList.Count = 0 Then Return
        If m_LayoutID = 0 Then Return

        If m_window Is Nothing Then m_window = New DispWindow(0, 0, 0, 0)
        If m_CamWindowRectList Is Nothing Then
            m_CamWindowRectList = New Dictionary(Of Integer, Rectangle)
        End If

        Dim i As Integer
        Dim camRect As Rectangle
        Dim camID As Integer
        ' For one camera, slot 1 of the layout is drawn with False, then the display size is
        ' overridden with the full canvas so the camera fills the frame from the window's left and
        ' top.
        If m_CamIDList.Count = 1 Then
            camID = CType(m_CamIDList(0), Integer)
            If camID > 0 Then
                m_window.DrawNew(m_LayoutID, i + 1, m_ClipHeight, m_ClipWidth, False, 1.3333333333333333) '4.0/3.0
                m_window.DisplayWidth = m_ClipWidth
                m_window.DisplayHeight = m_ClipHeight

                camRect = New Rectangle(m_window.DisplayLeft, m_window.DisplayTop, m_window.DisplayWidth, m_window.DisplayHeight)

                If m_CamWindowRectList.ContainsKey(camID) Then m_CamWindowRectList.Remove(camID)
                m_CamWindowRectList.Add(camID, camRect)
            End If
        Else
            ' For several cameras, slot i+1 of layout m_LayoutID is drawn for the i-th ID and the
            ' window's display rectangle is stored as that camera's region. IDs of 0 or less are
            ' skipped but still use up a slot number.
            For i = 0 To m_CamIDList.Count - 1
                camID = CType(m_CamIDList(i), Integer)

                If camID > 0 Then
                    m_window.DrawNew(m_LayoutID, i + 1, m_ClipHeight, m_ClipWidth, True, 1.3333333333333333) '4.0/3.0
                    camRect = New Rectangle(m_window.DisplayLeft, m_window.DisplayTop, m_window.DisplayWidth, m_window.DisplayHeight)
                    ' A repeated ID keeps only the rectangle of its last slot.
                    If m_CamWindowRectList.ContainsKey(camID) Then m_CamWindowRectList.Remove(camID)

                    m_CamWindowRectList.Add(camID, camRect)
                End If
            Next
        End If
    End Sub

    Public Property MakeExecutable() As Boolean Implements IClipCreator.MakeExecutable
        Get
            Return m_bMakeExe
        End Get
        Set(ByVal value As Boolean)
            m_bMakeExe = value
        End Set
    End Property

    Public Property UsePassword() As Boolean Implements IClipCreator.UsePassword
        Get
            Return m_bUsePassword
        End Get
        Set(ByVal value As Boolean)
            m_bUsePassword = value
        End Set
    End Property

    Public Property Password() As String Implements IClipCreator.Password
        Get
            Return m_strPassword
        End Get
        Set(ByVal value As String)
            m_strPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Fills a rectangle of the canvas with gray. The first byte is at the rectangle's bottom row,
    ''' because the canvas is bottom-up, and each step adds one canvas row. On a 1280x960 canvas, a
    ''' rectangle at left 640, top 0 and height 480 starts at byte (480*1280+640)*3 = 1845120.
    ''' Color.Gray has equal R, G and B, so the byte order of each triple does not matter. An
    ''' exception stops the fill without being reported.
    ''' </summary>
    Private Sub GrayCameraRegion(ByVal lRec As Rectangle)
        Dim lStartPos As New IntPtr(m_AllImagesBuf.ToInt64 + (Math.Max(0, m_ClipHeight - lRec.Top - lRec.Height) * m_ClipWidth + lRec.Left) * 3)
        Dim row As Integer
        Dim col As Integer
        Dim offset As Integer
        Dim tColor As Color = Color.Gray
        Dim scanLine As Integer = m_ClipWidth * 3

        Try
            For row = 0 To lRec.Height - 1
                offset = 0
                For col = 0 To lRec.Width - 1
                    Runtime.InteropServices.Marshal.WriteByte(lStartPos, offset, tColor.R)
                    Runtime.InteropServices.Marshal.WriteByte(lStartPos, offset + 1, tColor.G)
                    Runtime.InteropServices.Marshal.WriteByte(lStartPos, offset + 2, tColor.B)
                    offset += 3
                Next
                lStartPos = New IntPtr(lStartPos.ToInt64 + scanLine)
            Next
        Catch ex As Exception

        End Try
    End Sub

    'burn "NO VIDEO" logo in running clip
    Private Sub BurnNoVideoLogo()
        Dim rectBrush As New SolidBrush(Color.White)
        Dim grayBrush As New SolidBrush(Color.Gray)
        Dim bm As Bitmap = Nothing
        Dim g As Graphics = Nothing
        Dim tX As Integer, tY As Integer, fSize As Integer

        Dim i As Integer
        Dim lCamID As Integer
        Dim lRec As Rectangle

        ' Each camera with a rectangle is grayed, then gets white italic bold "No Video" text on a
        ' gray bitmap half the cell wide and one eighth of its height, with a font size two thirds
        ' of that height. For a 640x480 cell this gives a 320x60 bitmap and a 40-point font,
        ' placed 160 pixels in from the cell's left edge.
        For i = 0 To m_CamIDList.Count - 1
            lCamID = CType(m_CamIDList(i), Integer)
            If lCamID <= 0 Then Continue For

            If Not GetCamPosition(lCamID, lRec) Then Continue For

            Try
                GrayCameraRegion(lRec)
                tX = lRec.Width >> 1
                tY = lRec.Height >> 3
                fSize = (tY * 2) / 3

                bm = New Bitmap(tX, tY, PixelFormat.Format24bppRgb)
                Dim font As System.Drawing.Font = New System.Drawing.Font("Arial", CType(fSize, Single), FontStyle.Italic Or FontStyle.Bold)
                g = Graphics.FromImage(bm)
                g.FillRectangle(grayBrush, New Rectangle(0, 0, bm.Width, bm.Height))
                g.DrawString("No Video", font, rectBrush, 0, 0)
                font.Dispose()

                ' tStartY is first the picture row half a bitmap height below the cell's center.
                ' Subtracting it from m_ClipHeight turns it into a bottom-up buffer row, and the
                ' bitmap is copied upward from there, which centers it vertically. With top 0,
                ' height 480 and tY 60 on a 960-row canvas, tStartY becomes 960-270 = 690.
                Dim tStartX As Integer = lRec.Left + ((lRec.Width - tX) >> 1)
                Dim tStartY As Integer = lRec.Top + ((lRec.Height + tY) >> 1)
                tStartY = m_ClipHeight - tStartY

                Dim lStartPos As IntPtr = New IntPtr(m_AllImagesBuf.ToInt64 + (tStartY * m_ClipWidth + tStartX) * 3)
                BurnTimeStamp_RGB24(lStartPos, bm, m_ClipWidth)
            Catch ex As Exception
            Finally
                If bm IsNot Nothing Then
                    bm.Dispose()
                End If
                If g IsNot Nothing Then
                    g.Dispose()
                End If
            End Try
        Next
        rectBrush.Dispose()
        grayBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Copies a 24-bit bitmap into the canvas at ImageDataAddr, moving one canvas row per bitmap
    ''' row. The bitmap's last row is copied first, so its top-down rows land upright in the
    ''' bottom-up canvas. Each copy moves Stride bytes, the bitmap's row width rounded up to a
    ''' multiple of four. A zero address copies nothing but still returns True.
    ''' </summary>
    Private Function BurnTimeStamp_RGB24(ByVal ImageDataAddr As IntPtr, ByVal sLogobmp As Bitmap, ByVal ImageWidth As Integer) As Boolean

        Dim i As Integer
        Dim LogoWidthBytes As Integer
        Dim ImageWidthBytes As Integer
        Dim LogoBitAddr As IntPtr
        Dim ImageBitAddr As IntPtr

        Dim bmData As BitmapData = Nothing
        Dim ret As Boolean
        Dim tBurnHeight As Integer = sLogobmp.Height
        Dim tBurnWidth As Integer = sLogobmp.Width
        Dim BPP As Integer = 3 'always use RGB24

        Try
            'Lock bitmap for reading
            bmData = sLogobmp.LockBits(New Rectangle(0, 0, tBurnWidth, tBurnHeight), ImageLockMode.ReadOnly, sLogobmp.PixelFormat)

            LogoWidthBytes = bmData.Stride
            ImageWidthBytes = ImageWidth * BPP

            LogoBitAddr = New IntPtr(bmData.Scan0.ToInt64 + (tBurnHeight - 1) * LogoWidthBytes)

            If ImageDataAddr <> IntPtr.Zero Then
                ImageBitAddr = ImageDataAddr
                For i = 0 To tBurnHeight - 1
                    CopyMemory(ImageBitAddr, LogoBitAddr, LogoWidthBytes)
                    ImageBitAddr = New IntPtr(ImageBitAddr.ToInt64 + ImageWidthBytes)
                    LogoBitAddr = New IntPtr(LogoBitAddr.ToInt64 - LogoWidthBytes)
                Next
            End If

            ret = True
        Catch ex As Exception
            ret = False
        Finally
            'Unlock logo bitmap
            sLogobmp.UnlockBits(bmData)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' The caller's w and h are used only for a one-camera clip when both are positive; otherwise
    ''' the resolution table applies. The buffer is reallocated only when the new size needs more
    ''' bytes, so moving from 1280x960 (3686400 bytes) to 640x480 keeps the old block. Width and
    ''' height are stored last.
    ''' </summary>
    Private Sub GetClipResolution(ByVal clipRes As SyncPlayerClipResolution, Optional ByVal w As Integer = 0, Optional ByVal h As Integer = 0)
        'Single window layout support, especially for rotation by 90, 270 angles
        If m_CamIDList IsNot Nothing AndAlso m_CamIDList.Count = 1 Then
            If w > 0 Then
                If h > 0 Then
                    GoTo skip
                End If
            End If
        End If

        Select Case clipRes
            Case SyncPlayerClipResolution.LOW
                w = 640
                h = 480
            Case SyncPlayerClipResolution.HIGH
                w = 1600
                h = 1200
            Case Else
                w = 1280
                h = 960
        End Select
skip:
        Dim lBufSize As Integer = w * h * 3 '24-bit per pixel
        'streaming buffer
        'reallocate memory block if not enough
        If IntPtr.Zero <> m_AllImagesBuf Then
            ' The old block is freed before the new one is allocated, so the canvas contents are
            ' lost whenever it grows.
            If m_AllImagesBufSize < lBufSize Then
                Try
                    System.Runtime.InteropServices.Marshal.FreeCoTaskMem(m_AllImagesBuf)
                Catch ex As Exception
                    'ignore Exception
                Finally
                    m_AllImagesBuf = IntPtr.Zero
                End Try
            End If
        End If

        If IntPtr.Zero = m_AllImagesBuf Then
            m_AllImagesBufSize = lBufSize
            m_AllImagesBuf = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(m_AllImagesBufSize)
        End If

        m_ClipWidth = w
        m_ClipHeight = h
    End Sub
    ''' <summary>
    ''' Closes every loader, then empties and drops the dictionary. Afterwards m_ClipCamCtrlList is
    ''' Nothing, so SetROI and GetNextEarliestTime return early.
    ''' </summary>
    Private Sub CleanCtrls()
        If m_ClipCamCtrlList IsNot Nothing Then
            Try
                For Each ctrl As ClipLoader In m_ClipCamCtrlList.Values
                    If ctrl IsNot Nothing Then
                        ctrl.Close()
                        ctrl = Nothing
                    End If
                Next
                m_ClipCamCtrlList.Clear()
            Catch ex As Exception
            Finally
                m_ClipCamCtrlList = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Must run only after the worker threads have stopped, since ProcessImages writes into and
    ''' reads from this buffer.
    ''' </summary>
    Private Sub CleanBuffers()
        If IntPtr.Zero <> m_AllImagesBuf Then
            Try
                System.Runtime.InteropServices.Marshal.FreeCoTaskMem(m_AllImagesBuf)
            Catch ex As Exception

            Finally
                m_AllImagesBuf = IntPtr.Zero
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Closes only the writer of the chosen format; the field is cleared even if Close throws.
    ''' </summary>
    Private Sub CloseWriter()
        If m_bUseMP4File Then
            If m_MP4Writer IsNot Nothing Then
                Try
                    m_MP4Writer.Close(0.0, False)
                Catch ex As Exception
                Finally
                    m_MP4Writer = Nothing
                End Try
            End If
            Return
        End If

        If m_Writer IsNot Nothing Then
            Try
                m_Writer.Close(0.0, False)
            Catch ex As Exception
            Finally
                m_Writer = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Gives each thread up to 500 ms to finish after m_bGo was cleared, then aborts it; the field
    ''' is cleared either way.
    ''' </summary>
    Private Sub ReleaseThreads()
        If m_ThreadLoadFrames IsNot Nothing Then
            Try
                If (Not m_ThreadLoadFrames.Join(500)) Then m_ThreadLoadFrames.Abort(500)
            Catch ex As Exception
            Finally
                m_ThreadLoadFrames = Nothing
            End Try
        End If

        If m_ThreadGenerateClip IsNot Nothing Then
            Try
                If (Not m_ThreadGenerateClip.Join(500)) Then m_ThreadGenerateClip.Abort(500)
            Catch ex As Exception
            Finally
                m_ThreadGenerateClip = Nothing
            End Try
        End If
    End Sub

    Public Sub Close() Implements IClipCreator.Close
        ' Clearing m_bGo first lets both worker loops leave at their next check. The 500 ms sleep
        ' and the joins in ReleaseThreads give them time to stop before the canvas and loaders are
        ' freed. The writer is not closed here; ProcessImages closes it as it exits.
        m_bGo = False 'stop loading thread
        Thread.Sleep(500)
        ReleaseThreads()
        CleanBuffers()
        CleanCtrls()

        If m_LogoBurner IsNot Nothing Then
            m_LogoBurner.Close()
            m_LogoBurner = Nothing
        End If
        If m_CamWaterMark IsNot Nothing Then
            m_CamWaterMark.Close()
            m_CamWaterMark = Nothing
        End If
    End Sub
    ''' <summary>
    ''' With a non-empty rectangle table, the camera must have an entry with positive width and
    ''' height; an unknown ID throws inside the Try and the function returns False. With no table,
    ''' or for an ID of 0 or less, the whole canvas is returned with True.
    ''' </summary>
    Private Function GetCamPosition(ByVal lCamID As Integer, ByRef lRec As Rectangle) As Boolean
        Dim bRet As Boolean = False

        If lCamID > 0 AndAlso (m_CamWindowRectList IsNot Nothing AndAlso m_CamWindowRectList.Count > 0) Then
            Try
                lRec = m_CamWindowRectList(lCamID)
                If lRec.Width > 0 AndAlso lRec.Height > 0 Then
                    bRet = True
                End If
            Catch ex As Exception

            End Try
        Else
            lRec = New Rectangle(0, 0, m_ClipWidth, m_ClipHeight)
            bRet = True
        End If

        Return bRet
    End Function
    ''' <summary>
    ''' Creates one loader for each positive camera ID that has a position, sized to that camera's
    ''' rectangle and limited to m_StartTime..m_EndTime. It applies that camera's ROI, 360
    ''' parameters and rotation when they are given, and a repeated ID replaces the earlier loader
    ''' in the dictionary.
    ''' </summary>
    Private Sub ConstructCamCtrlList()
        If m_CamIDList Is Nothing OrElse m_CamIDList.Count = 0 Then Return
        Dim i As Integer, camID As Integer
        Dim clipCamCtrl As ClipLoader
        Dim lRec As Rectangle
        Dim roi As New NormalizedRect
        Dim lUnit360Param As Unit360CamParam

        For i = 0 To m_CamIDList.Count - 1
            camID = CType(m_CamIDList(i), Integer)

            If camID > 0 Then
                If GetCamPosition(camID, lRec) Then
                    clipCamCtrl = New ClipLoader(camID, _ServerAddress, _ServerPort, _UserName, _UserPassword, _SessionID, Nothing, 0, Me.m_StartTime, Me.m_EndTime, lRec.Width, lRec.Height)
                    If m_ROIList IsNot Nothing AndAlso m_ROIList.ContainsKey(camID) Then
                        roi = m_ROIList(camID)
                        clipCamCtrl.SetROI(roi.s_x, roi.s_y, roi.width, roi.height)
                    End If
                    If m_Unit360CamParamList IsNot Nothing AndAlso m_Unit360CamParamList.ContainsKey(camID) Then
                        lUnit360Param = m_Unit360CamParamList(camID)
                        clipCamCtrl.Set360Params(lUnit360Param)
                    End If

                    'support to rotate output image (initial version for H/PTZ camera)
                    If m_RotateList IsNot Nothing AndAlso m_RotateList.ContainsKey(camID) Then
                        clipCamCtrl.RotateType = m_RotateList(camID)
                    End If

                    If m_ClipCamCtrlList.ContainsKey(camID) Then m_ClipCamCtrlList.Remove(camID)
                    m_ClipCamCtrlList.Add(camID, clipCamCtrl)
                End If
            End If
        Next
    End Sub

    '***** Thread method that loads data from loading stream *******
    Private Sub LoadData()
        ' Loader thread: on each pass it asks every loader whether it needs data and loads it if
        ' so, until every loader reports end of clip or m_bGo is cleared. After 50 passes it
        ' sleeps 10 ms to yield the processor.
        Dim clipCamCtrl As ClipLoader = Nothing
        Dim bAllReachEnd As Boolean
        If m_ClipCamCtrlList.Count = 0 Then Return
        Dim loopcount As Long = 0
        While (m_bGo = True)
            bAllReachEnd = True
            'use next loaded frame
            For Each clipCamCtrl In m_ClipCamCtrlList.Values
                If m_bGo = False Then
                    GoTo normal_exit
                End If

                If (clipCamCtrl IsNot Nothing) Then
                    'load data only when the loader needs it
                    If (clipCamCtrl.bNeedLoadData()) Then
                        clipCamCtrl.LoadData()
                    End If

                    'a flag to indicate whether clip loading reaches the end
                    If clipCamCtrl.bReachEndOfClip = False Then bAllReachEnd = False
                End If
            Next

            If bAllReachEnd Then Exit While
            loopcount += 1
            If loopcount >= cSleepModS Then
                Thread.Sleep(10)
                loopcount = 0
            End If
        End While

' Both the all-ended exit and a cleared m_bGo arrive here, so the thread field is cleared either
' way.
normal_exit:
        m_ThreadLoadFrames = Nothing
    End Sub
    'get camera that has the smallest frame time from all cameras
    Private Function GetNextEarliestTime(ByRef rEarliestTime As DateTime, ByRef bAllReachClipEnd As Boolean) As Boolean
        ' The first pass finds the loader whose next frame time is smallest, with a zero-tick time
        ' meaning "none yet"; bAllReachClipEnd stays True only if every loader reports end. The
        ' second pass adds, after the earliest loader, each other camera whose next frame is
        ' within m_FrameGapThreshold ms of it. With a threshold of 100 and the earliest frame at
        ' 12.000 s, a camera at 12.080 s joins and one at 12.150 s waits. The function returns
        ' False when every loader has ended or none has a frame, and the list is then empty.
        If m_ClipCamCtrlList Is Nothing OrElse m_ClipCamCtrlList.Count = 0 Then Return False

        Dim clipCamCtrl As ClipLoader
        Dim bRet As Boolean = False
        Dim bReachEndOfClip As Boolean = False

        Dim curLoadTime As DateTime
        Dim earliestTime As DateTime
        Dim earliestCam As ClipLoader = Nothing

        'optimize to use local ArrayList
        If m_localCamCtrlList Is Nothing Then m_localCamCtrlList = New ArrayList Else m_localCamCtrlList.Clear()

        earliestCam = Nothing
        bAllReachClipEnd = True
        For Each clipCamCtrl In m_ClipCamCtrlList.Values
            If (clipCamCtrl IsNot Nothing) Then
                bReachEndOfClip = False
                If clipCamCtrl.GetNextLoadFrameTime(curLoadTime, bReachEndOfClip) Then
                    If earliestTime.Ticks = 0 OrElse DateTime.Compare(earliestTime, curLoadTime) > 0 Then
                        earliestTime = curLoadTime
                        earliestCam = clipCamCtrl
                    End If
                End If
                If bReachEndOfClip = False Then bAllReachClipEnd = False
            End If
        Next

        ' When every loader is at its end, the caller gets False with bAllReachClipEnd True and
        ' stops.
        If bAllReachClipEnd Then Return bRet
        If earliestTime.Ticks > 0 AndAlso earliestCam IsNot Nothing Then
            rEarliestTime = earliestTime
            'need to locate cameras that fall into the threshold interval
            m_localCamCtrlList.Add(earliestCam)

            For Each clipCamCtrl In m_ClipCamCtrlList.Values
                ' Cameras are compared by CameraID, so the earliest camera is not added twice.
                If (clipCamCtrl IsNot Nothing AndAlso clipCamCtrl.CameraID <> earliestCam.CameraID) Then
                    If clipCamCtrl.GetNextLoadFrameTime(curLoadTime, bReachEndOfClip) Then
                        If (Math.Abs(curLoadTime.Subtract(earliestTime).TotalMilliseconds) <= m_FrameGapThreshold) Then
                            m_localCamCtrlList.Add(clipCamCtrl)
                        End If
                    End If
                End If
            Next
            bRet = True
        End If
        Return bRet
    End Function

    '***** A thread method that processes each loaded image (if necessary) *******
    Private Sub ProcessImages()
        ' Writer thread: each pass takes the cameras chosen by GetNextEarliestTime and gets one
        ' frame from each. A plain single camera supplies original compressed data; otherwise a
        ' decoded RGB24 image is copied into the canvas. The pass then writes one output frame
        ' and, for single-camera audio, the audio up to that time. The thread ends at end of clip,
        ' when m_bGo is cleared, or on an exception, then closes the writer and sets the final
        ' progress.
        Dim curRelativeTime As DateTime
        Dim preCaptureTime As DateTime
        Dim curCaptureTime As DateTime
        Dim frameCaptureTime As DateTime
        Dim bRet As Boolean = False
        Dim clipCamCtrl As ClipLoader = Nothing
        Dim lImgData As Byte() = Nothing
        Dim rRoi As Rectangle
        Dim bIsKeyFrame As Boolean = False
        Dim SameVideoFcc As FourCCValue = Integer.MaxValue
        Dim pLayoutImgData As IntPtr = IntPtr.Zero
        Dim lOrigDataLen As Integer
        Dim lImgDataLen As Integer
        Dim lImgWidth As Integer
        Dim lImgHeight As Integer
        Dim bEndOfClip As Boolean = False

        Dim nMilliSecSpan As Double = m_EndTime.Subtract(m_StartTime).TotalMilliseconds

        Dim loopcount As Long = 0
        Dim i As Integer
        Dim bWithAudio As Boolean = False
        Dim lLayoutFrameObj As Object = Nothing
        Dim lLayoutFrameDataLen As Integer = 0
        Dim bHasIndexData As Boolean = False
        Dim bHasLegacyMultipleCamera As Boolean = False

        LogDebugInfo("Starting Processing Images")
        m_NumFramesWrittenToClip = 0

        Try
            While (m_bGo)
                'recording video
                loopcount += 1
                ' Sleeps 10 ms every 100 passes so the loop does not hold a processor core.
                If loopcount >= cSleepModL Then
                    Thread.Sleep(10)
                    loopcount = 0
                End If

                If GetNextEarliestTime(curCaptureTime, bEndOfClip) Then
                    bRet = False
                    bWithAudio = False

                    If m_localCamCtrlList IsNot Nothing AndAlso m_localCamCtrlList.Count > 0 Then
                        For i = 0 To m_localCamCtrlList.Count - 1
                            If m_bGo = False Then GoTo normal_exit
                            clipCamCtrl = CType(m_localCamCtrlList(i), ClipLoader)
                            If clipCamCtrl IsNot Nothing Then
                                'we had to apply this for user's view control
                                If 1 = m_CamIDList.Count AndAlso clipCamCtrl.bIsSingleLayout = False Then clipCamCtrl.bIsSingleLayout = True

                                'for .mp4 clips, keep original video only for H.264 ("H264") and "DIVX" video
                                If clipCamCtrl.bIsSingleLayout AndAlso bHasLegacyMultipleCamera = False AndAlso m_bUseMP4File Then
                                    If clipCamCtrl.SameVideoFcc <> FourCCValue.H264 AndAlso clipCamCtrl.SameVideoFcc <> CType(1482049860, FourCCValue) Then
                                        bHasLegacyMultipleCamera = True
                                    End If
                                End If

                                'supported single layout rotation
                                If clipCamCtrl.bIsSingleLayout AndAlso clipCamCtrl.bKeepOriginalVideoFormat AndAlso (m_EnBurnTimeStamp = False AndAlso m_EnCompanyLogoWaterMark = False) AndAlso (m_ROIList Is Nothing OrElse m_ROIList.Count = 0) AndAlso 1 = m_CamIDList.Count AndAlso bHasLegacyMultipleCamera = False Then
                                    bHasIndexData = True
                                    If clipCamCtrl.GetOneOrigFrame(lImgData, lOrigDataLen, lImgWidth, lImgHeight, curRelativeTime, bIsKeyFrame, SameVideoFcc, bWithAudio) Then
                                        lLayoutFrameObj = lImgData
                                        lLayoutFrameDataLen = lOrigDataLen
                                        bRet = True
                                    End If
                                Else
                                    ' Decode path: the loader returns a pointer to an RGB24 image
                                    ' and its size.
                                    If clipCamCtrl.GetOneRecFrame(pLayoutImgData, lImgDataLen, lImgWidth, lImgHeight, curRelativeTime, bWithAudio) Then
                                        ' The first decoded frame of a one-camera clip resizes the
                                        ' canvas to that frame's size, once. Setting bHasIndexData
                                        ' also makes WriteOneFrameToClip treat later frames as
                                        ' single layout.
                                        If 1 = m_CamIDList.Count AndAlso bHasIndexData = False Then
                                            'at this stage, we know clip width & height already
                                            AdjustSingleLayout(lImgWidth, lImgHeight)
                                            'make sure only adjust once
                                            bHasIndexData = True
                                        End If

                                        ' An image is copied only when its time lies inside the
                                        ' clip range. An empty image that comes with audio still
                                        ' counts as a frame, so a null video sample keeps the
                                        ' audio in step.
                                        If (0 < lImgDataLen) OrElse bWithAudio = False Then
                                            'make sure current time stamp is within clip time range
                                            If DateTime.Compare(curRelativeTime, m_StartTime) >= 0 AndAlso DateTime.Compare(curRelativeTime, m_EndTime) <= 0 Then
                                                If GetCamPosition(clipCamCtrl.CameraID, rRoi) Then
                                                    'mutex object on m_AllImagesBuf
                                                    SyncLock (m_AllImageBufLocker)
                                                        bRet = UpdateOneImage(pLayoutImgData, lImgDataLen, rRoi.Left, rRoi.Top, rRoi.Width, rRoi.Height)
                                                    End SyncLock
                                                End If
                                            End If
                                        Else
                                            bRet = True
                                        End If
                                        ' With several cameras this ends up holding the last
                                        ' camera's pointer. In the composed path,
                                        ' WriteOneFrameToClip only checks it for Nothing and a
                                        ' positive length, then writes the canvas.
                                        lLayoutFrameObj = pLayoutImgData
                                        lLayoutFrameDataLen = lImgDataLen
                                    End If
                                End If
                            End If
                        Next

                        'Write one frame to the clip
                        If (bRet) Then
                            ' Output times must rise. The first frame keeps its time, and a time
                            ' that is not later than the previous one is moved one frame interval
                            ' past it: a previous time of 5.500 s, a new time of 5.480 s and a 40
                            ' ms interval give 5.540 s.
                            If (preCaptureTime.Ticks = 0) Then
                                preCaptureTime = curCaptureTime
                                frameCaptureTime = curCaptureTime
                            Else
                                If DateTime.Compare(preCaptureTime, curCaptureTime) < 0 Then
                                    frameCaptureTime = curCaptureTime
                                Else
                                    'clip server may not sort the data correctly
                                    If m_MinIntervalMs > 0 Then
                                        frameCaptureTime = preCaptureTime.AddMilliseconds(m_MinIntervalMs)
                                    Else
                                        frameCaptureTime = preCaptureTime.AddMilliseconds(33) 'default frame rate at worst case 30 fps
                                    End If
                                End If
                            End If

                            If Not m_bGo Then Exit While
                            ' The count rises after every call whether or not a frame was stored,
                            ' for example when frames before the first key frame are skipped.
                            bRet = WriteOneFrameToClip(preCaptureTime, frameCaptureTime, bHasIndexData, lLayoutFrameObj, lLayoutFrameDataLen, SameVideoFcc, bIsKeyFrame, bWithAudio)
                            m_NumFramesWrittenToClip += 1

                            m_CaptureTimeOfLastFrameWritten = frameCaptureTime

                            'INSERT audio sample only if capture time is same as video capture time
                            'only insert audio samples when layout has one camera
                            'and original video is kept
                            If (bHasIndexData AndAlso bWithAudio) Then bRet = WriteAudioSamplesToClip()
                            preCaptureTime = frameCaptureTime
                        End If
                    End If
                End If

                'trim the start time and end time whenever possible
                If bEndOfClip Then
                    ' End of clip sets 99. The value 100 is written only after the writer is
                    ' closed below, so Complete is not reported while the file is still open.
                    m_Progress = 99
                    Exit While
                End If

                'Update export progress
                Dim bCheckForProgress As Boolean = False
                ' Progress is recomputed only when the writer's frame index is a positive multiple
                ' of 20. It is the share of the clip range covered by the last frame time, minus
                ' one and at least 1; 60 s into a 120 s range gives 50 - 1 = 49.
                If m_bUseMP4File Then
                    If m_MP4Writer IsNot Nothing AndAlso m_MP4Writer.FrameIndex > 0 AndAlso (m_MP4Writer.FrameIndex Mod 20 = 0) Then bCheckForProgress = True
                Else
                    If m_Writer IsNot Nothing AndAlso m_Writer.FrameIndex > 0 AndAlso (m_Writer.FrameIndex Mod 20 = 0) Then bCheckForProgress = True
                End If
                If bCheckForProgress Then
                    Dim nMilliSecPassed As Double = frameCaptureTime.Subtract(m_StartTime).TotalMilliseconds
                    If nMilliSecSpan > 0 Then
                        m_Progress = Math.Max(CType(nMilliSecPassed * 100 / nMilliSecSpan, Integer) - 1, 1) 'percentage
                    End If
                End If
            End While

normal_exit:
        Catch ex As Exception
            ' Any exception in the loop marks the clip as failed; the writer is still closed
            ' below.
            m_Progress = -1
            LogDebugInfo("Exception Processing Images: " & ex.Message)
        End Try

        '*****  Current reading frame has reached end of clip. Now release avi file writer  *******
        LogDebugInfo("About to close the writer. . . ")

        ' The file name is read before CloseWriter clears the writer reference.
        Dim strClipFileName As String = Nothing
        If m_MP4Writer IsNot Nothing OrElse m_Writer IsNot Nothing Then
            If m_bUseMP4File Then
                strClipFileName = m_MP4Writer.FileName
            Else
                strClipFileName = m_Writer.FileName
            End If
            CloseWriter()
            If m_bAttachFileEndWatermark Then BurnAVICheckSum(strClipFileName)
        End If

        ' write final progress value (a failed clip keeps -1)
        If m_Progress <> -1 Then m_Progress = 100
        'adjust progress to make overall progress linear
        If m_bMakeExe Then
            ' With a self-extractor, 100 becomes 125 so that Progress reports 125*0.8 = 100. A
            ' value of -1 becomes -1.25, which is stored as -1, so the failure is kept.
            m_Progress = CType((m_Progress / ExeProgressScaler), Integer)
        End If
        ' Clearing m_bGo here makes IsProcessing False once the file is closed.
        m_bGo = False
        m_ThreadGenerateClip = Nothing
    End Sub

    ''' <summary>
    ''' Copies a decoded image into the canvas at its camera rectangle, height rows of width*3 bytes
    ''' each, so the source must hold at least width*height*3 bytes in that row order. The first
    ''' source row goes to the canvas row at the rectangle's bottom edge in the bottom-up buffer,
    ''' and rows advance without flipping. A 640x480 image at left 640, top 0 in a 1280x960 canvas
    ''' starts at byte 1845120 and steps 3840 bytes per row. The function returns False on a null
    ''' pointer or a copy error.
    ''' </summary>
    Private Function UpdateOneImage(ByVal cImage As IntPtr, ByVal cImageSize As Integer, ByVal sX As Integer, ByVal sY As Integer, ByVal width As Integer, ByVal height As Integer) As Boolean
        If cImage = IntPtr.Zero OrElse m_AllImagesBuf = IntPtr.Zero Then Return False
        Dim bRet As Boolean = False

        Dim y As Integer
        Dim imgSrcOffset As Integer
        Dim imgDestOffset As Integer

        Dim linesize As Integer = width * 3
        imgSrcOffset = 0
        Dim destLinesize As Integer
        Dim lDestOffset As IntPtr
        Dim lSrcOffset As IntPtr

        destLinesize = m_ClipWidth * 3
        y = 0

        Try
            imgDestOffset = (Math.Max(0, m_ClipHeight - sY - height) * destLinesize + sX * 3)

            While y < height
                'split copy by dest pointer + offset
                lDestOffset = New IntPtr(m_AllImagesBuf.ToInt64 + imgDestOffset)
                lSrcOffset = New IntPtr(cImage.ToInt64 + imgSrcOffset)
                CopyMemory(lDestOffset, lSrcOffset, linesize)

                imgSrcOffset += linesize
                imgDestOffset += destLinesize
                y += 1
            End While

            bRet = True
            ' Marks that the canvas has received at least one camera image.
            m_bAllImageBufRefreshed = True
        Catch ex As Exception
            'ignore Exception
        End Try

        Return bRet
    End Function
    Private Function WriteAudioSamplesToClip() As Boolean
        ' Writes audio only for a one-camera frame. Starting from the loader's next audio time, it
        ' writes samples while their time is earlier than the last written video frame. It stops
        ' when a sample cannot be fetched, a write fails or no next time exists. It returns True
        ' once it gets past the first time check, even if no sample was written, and flags the
        ' loader for a split when the file has reached m_lMaxFileSize.
        Dim bRet As Boolean = False

        'won't write audio samples when clip contains multiple cameras
        If (m_Writer Is Nothing AndAlso m_MP4Writer Is Nothing) OrElse m_localCamCtrlList Is Nothing OrElse m_localCamCtrlList.Count <> 1 Then Return bRet
        Dim lLayoutAudioSample As AudioSample = Nothing
        Dim lFrameIndex As Integer

        If m_bUseMP4File Then
            lFrameIndex = m_MP4Writer.FrameIndex
        Else
            lFrameIndex = m_Writer.FrameIndex
        End If

        Dim clipCamCtrl As ClipLoader = Nothing
        'optimized to fetch the one with the earliest time stamp
        clipCamCtrl = CType(m_localCamCtrlList(0), ClipLoader)
        If clipCamCtrl Is Nothing Then Return bRet
        Dim curCaptureTime As DateTime
        Dim bReachEndOfClip As Boolean
        If clipCamCtrl.GetNextLoadAudioSampleTime(curCaptureTime, bReachEndOfClip) = False Then Return bRet

        Dim bAudioWriteFailed As Boolean = False
        'Check that this audio sample is not in the future. If so, do not retrieve the audio sample. Just return for now.
        While (DateTime.Compare(curCaptureTime, m_CaptureTimeOfLastFrameWritten) < 0)
            If clipCamCtrl.GetOneAudioSample(lLayoutAudioSample) = False Then
                Exit While
            End If

            If m_bUseMP4File Then
                bAudioWriteFailed = Not m_MP4Writer.WriteAudioSamplesToMP4File(lLayoutAudioSample.AudioData, lLayoutAudioSample.AudioDataLen, 1, lLayoutAudioSample.WFormat)
            Else
                bAudioWriteFailed = Not m_Writer.WriteAudioSamplesToAviFile(lLayoutAudioSample.AudioData, lLayoutAudioSample.AudioDataLen, 1, lLayoutAudioSample.WFormat)
            End If
            If bAudioWriteFailed Then
                Exit While
            Else
                If m_bIsAudioDataWritten = False Then m_bIsAudioDataWritten = True
            End If

            'should verify whether audio sample time has reached the end of clip
            If Not clipCamCtrl.GetNextLoadAudioSampleTime(curCaptureTime, bReachEndOfClip) Then Exit While
        End While

        'Whether this need clip split
        bRet = True
        ' The split itself happens in WriteOneFrameToClip on a later frame, which reads and clears
        ' bNeedClipSplit.
        If m_bUseMP4File Then
            If m_MP4Writer.FileSize >= m_lMaxFileSize Then clipCamCtrl.bNeedClipSplit = True
        Else
            If m_Writer.FileSize >= m_lMaxFileSize Then clipCamCtrl.bNeedClipSplit = True
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Writes one output frame. It creates the writer on first use or after a split, inserts null
    ''' samples across gaps in multi-camera clips, burns the timestamp, then writes either the
    ''' original compressed frame or the whole canvas. preCaptureTime and curCaptureTime are the
    ''' previous and current output times from ProcessImages, and bSingleLayout is ProcessImages'
    ''' bHasIndexData. Returns False without writing when no camera was chosen or the canvas is not
    ''' allocated.
    ''' </summary>
    Private Function WriteOneFrameToClip(ByVal preCaptureTime As Date, ByVal curCaptureTime As DateTime, ByVal bSingleLayout As Boolean, ByVal lData As Object, ByVal lDataLen As Integer, _
                            ByVal sVideoFcc As FourCCValue, ByVal bIsKeyFrm As Boolean, ByVal bWithAudio As Boolean) As Boolean

        Dim bRet As Boolean = False

        If m_localCamCtrlList Is Nothing OrElse m_localCamCtrlList.Count = 0 Then Return bRet
        If IntPtr.Zero = m_AllImagesBuf Then Return bRet

        Dim lDataOutLen As Integer = 0
        Dim clipCamCtrl As ClipLoader = Nothing
        ' Until the first split, the reference name follows m_FileName; after it, m_FileName holds
        ' the _Split_0 name while m_RefFilename keeps the base name.
        If m_ClipFileSplitIndex = 0 Then
            m_RefFilename = m_FileName
        End If
        Dim strNewFileName As String = m_RefFilename
        Dim bHasToSplit As Boolean = False

        ' A requested split is taken only for a single-camera, single-layout frame, and the
        ' loader's flag is cleared here.
        If m_localCamCtrlList.Count = 1 AndAlso m_CamIDList.Count = 1 Then
            clipCamCtrl = CType(m_localCamCtrlList(0), ClipLoader)
            If clipCamCtrl IsNot Nothing AndAlso clipCamCtrl.bIsSingleLayout Then
                If clipCamCtrl.bNeedClipSplit Then
                    bHasToSplit = True
                    clipCamCtrl.bNeedClipSplit = False
                End If

                If clipCamCtrl.bExcludeInxFileInExe Then m_bExcludeInxFileInExe = True
            End If
        End If

        'Whether creating new clip due to clip size reaching the limit
        Dim bFileSizeReached As Boolean = False

        ' MP4 parts are cut only at key frames, at 4000000000 bytes or on request. AVI parts are
        ' cut at a key frame, or at any frame when the writer uses MJPG, at the 1.5 GB limit or on
        ' request.
        If m_bUseMP4File Then
            m_lMaxFileSize = 4000000000 '4 GB
            If m_MP4Writer IsNot Nothing Then
                If (bIsKeyFrm AndAlso (m_MP4Writer.FileSize >= m_lMaxFileSize OrElse bHasToSplit)) Then bFileSizeReached = True
            End If
        Else
            '.avi clip file becomes corrupted when >= 4 GB. So set it to 1.5 GB
            m_lMaxFileSize = 1610612736 '1.5 GB
            If (m_Writer IsNot Nothing) AndAlso (m_Writer.VideoCodecFcc = FourCCValue.MJPG OrElse bIsKeyFrm) AndAlso (m_Writer.FileSize >= m_lMaxFileSize OrElse bHasToSplit) Then bFileSizeReached = True '"MJPG"
        End If

        ' Closes the current part, then names parts after the base name. The first split renames
        ' the existing file: "C:\Clips\cam.mp4" with audio already written becomes
        ' "cam_Split_0_Audio.mp4", and its .inx companion is renamed to match. The next part is
        ' "cam_Split_1_Audio.mp4" when the current frame carries audio, or "cam_Split_1.mp4"
        ' otherwise. A failed rename is ignored.
        If bFileSizeReached Then
            Dim strOldName As String
            Dim bHasAudio As Boolean = False
            Dim iDotLoc As Integer
            Dim prefixName As String
            Dim strFileExtName As String
            Dim strFileNameWithoutExt As String

            If m_bUseMP4File Then
                strOldName = m_MP4Writer.FileName
                If m_MP4Writer.TotalAudioSampleIndex > 0 Then bHasAudio = True
                m_MP4Writer.Close(0.0, False)
            Else
                strOldName = m_Writer.FileName
                If m_Writer.TotalAudioSampleIndex > 0 Then bHasAudio = True
                m_Writer.Close(0.0, False)
            End If

            ' The finished part gets its end watermark before the next part is opened.
            If m_bAttachFileEndWatermark Then BurnAVICheckSum(strOldName)
            'support clip split when needed
            If bHasToSplit AndAlso clipCamCtrl IsNot Nothing Then clipCamCtrl.bNeedClipSplit = False

            strNewFileName = m_RefFilename
            m_Writer = Nothing
            m_MP4Writer = Nothing

            iDotLoc = strNewFileName.LastIndexOf(".")
            strFileExtName = strNewFileName.Substring(iDotLoc + 1, strNewFileName.Length - iDotLoc - 1)
            strFileNameWithoutExt = strNewFileName.Substring(0, iDotLoc)

            Dim strNewName2 As String = Nothing
            If bHasAudio Then
                prefixName = strFileNameWithoutExt & "_Split_" & CType(m_ClipFileSplitIndex, String) & "_Audio."
            Else
                prefixName = strFileNameWithoutExt & "_Split_" & CType(m_ClipFileSplitIndex, String) & "."
            End If

            If m_ClipFileSplitIndex = 0 Then
                Try
                    System.IO.File.Move(m_FileName, prefixName & strFileExtName)
                    m_FileName = prefixName & strFileExtName
                    ' The companion file checked is .inx for avi and mp4 and .vidx for vida; it is
                    ' renamed only if it exists.
                    If strFileExtName.ToLower = "avi" OrElse strFileExtName.ToLower = "mp4" Then
                        Dim strExtInxName As String = strFileNameWithoutExt & ".inx"
                        If File.Exists(strExtInxName) Then System.IO.File.Move(strExtInxName, prefixName & "inx")
                    ElseIf strFileExtName.ToLower = "vida" Then
                        'for vida file, need to rename .vidx file if necessary
                        Dim strExtInxName As String = strFileNameWithoutExt & ".vidx"
                        If File.Exists(strExtInxName) Then System.IO.File.Move(strExtInxName, prefixName & "vidx")
                    End If
                Catch ex As Exception

                End Try
            End If
            ' The index advances after the rename, so the new part is numbered 1 after the first
            ' split, 2 after the second, and so on.
            m_ClipFileSplitIndex += 1

            If bWithAudio Then
                strNewName2 = strFileNameWithoutExt & "_Split_" & CType(m_ClipFileSplitIndex, String) & "_Audio." & strFileExtName
            Else
                strNewName2 = strFileNameWithoutExt & "_Split_" & CType(m_ClipFileSplitIndex, String) & "." & strFileExtName
            End If
            strNewFileName = strNewName2

        End If


        ' A writer is created when none is open, which happens at the first frame or right after a
        ' split; the keep-original decision is made anew each time.
        If (m_bUseMP4File AndAlso m_MP4Writer Is Nothing) OrElse (m_bUseMP4File = False AndAlso m_Writer Is Nothing) Then
            m_bKeepOriginalData = False
            Dim tIntFrameRate As Double = -1.0
            Dim camCtrl As ClipLoader
            'use the 1st camera frame rate when single layout
            clipCamCtrl = CType(m_localCamCtrlList(0), ClipLoader)
            ' A single layout takes the first chosen camera's rate; otherwise the highest positive
            ' rate among all loaders is used.
            If bSingleLayout AndAlso clipCamCtrl IsNot Nothing Then
                tIntFrameRate = clipCamCtrl.RoundedMaxFrameRate
            Else
                For Each camCtrl In m_ClipCamCtrlList.Values
                    If camCtrl IsNot Nothing AndAlso camCtrl.RoundedMaxFrameRate > 0 Then
                        If camCtrl.RoundedMaxFrameRate > tIntFrameRate Then
                            tIntFrameRate = camCtrl.RoundedMaxFrameRate
                        End If
                    End If
                Next
            End If

            ' At 25 fps this gives a 40 ms interval, a grouping threshold of max(100, min(500,
            ' 80)) = 100 and a null-sample bound of min(1000, 200) = 200. At 5 fps the values are
            ' 200, 400 and 1000, and with no rate they are 30 fps, 33 ms, 100 and 1000.
            If tIntFrameRate > 0 Then
                m_IntFrameRate = Math.Min(60, Math.Max(1, tIntFrameRate))
                m_MinIntervalMs = CType(1000.0 / m_IntFrameRate, Integer)
                'to avoid continuous clip frames due to frame time gaps between cameras
                m_FrameGapThreshold = Math.Max(100, Math.Min(500, 2 * m_MinIntervalMs))
                m_FrameGapUpperBound = Math.Min(1000, 5 * m_MinIntervalMs)
            Else
                m_IntFrameRate = 30.0
                m_MinIntervalMs = CType(1000.0 / m_IntFrameRate, Integer)
                m_FrameGapThreshold = 100
                m_FrameGapUpperBound = 1000
            End If

            ' A single camera without ROI lets the writer take the loader's original format and
            ' size.
            If bSingleLayout AndAlso clipCamCtrl IsNot Nothing AndAlso clipCamCtrl.bIsROIClip = False Then
                Dim sTargetFcc As FourCCValue = 0
                Dim sVideoFormatFcc As FourCCValue = FourCCValue.MJPG
                Dim lWidth As Integer = m_ClipWidth
                Dim lHeight As Integer = m_ClipHeight

                ' The original format is kept when no timestamp, logo or decoding is needed, or
                ' when the camera's panorama type is one of the two flat-view types tested here.
                ' It applies only if the loader reports one common FourCC (not Integer.MaxValue).
                ' Timestamp and logo burning are then switched off for the rest of the clip,
                ' because the canvas is no longer written.
                If Not ((m_EnBurnTimeStamp OrElse m_EnCompanyLogoWaterMark OrElse clipCamCtrl.bKeepOriginalVideoFormat = False) AndAlso clipCamCtrl.PanoramaType <> PanoramaCameraType.ePanoCameraFlatView2P) OrElse clipCamCtrl.PanoramaType = PanoramaCameraType.ePanoCameraFlatView2PPlus2PlusVerticalImage Then
                    If clipCamCtrl.SameVideoFcc <> Integer.MaxValue Then
                        sVideoFormatFcc = clipCamCtrl.SameVideoFcc
                        m_OrigVideoFcc = sVideoFormatFcc
                        sTargetFcc = sVideoFormatFcc
                        lWidth = clipCamCtrl.SameWidth
                        lHeight = clipCamCtrl.SameHeight
                        m_bKeepOriginalData = True
                        'force m_EnBurnTimeStamp False
                        m_EnBurnTimeStamp = False
                        'force m_EnCompanyLogoWaterMark False
                        m_EnCompanyLogoWaterMark = False
                    End If
                End If

                Dim bHasAudio As Boolean = False
                Dim lNewFileFormat As FileFormat = MediaShare.GetVideoFormat(CInt(sVideoFormatFcc), 0)
                ' MP4 keeps original data only for H.264 or the other FourCC listed. Anything else
                ' is encoded as H.264 from the canvas, with target FourCC 0 and keep-original off.
                If m_bUseMP4File Then
                    'keep original data in MP4 only for H.264 ("H264") and "DIVX" video
                    If sTargetFcc <> FourCCValue.H264 AndAlso sTargetFcc <> CType(1482049860, FourCCValue) Then
                        lNewFileFormat = FileFormat.H264
                        sTargetFcc = 0
                        m_bKeepOriginalData = False
                    End If

                    Dim lAudioFmt As WAVEFORMATEX
                    ' Audio is declared only when the frame carries audio and the loader returns a
                    ' wave format; otherwise lAudioFmt stays at its default values.
                    If clipCamCtrl IsNot Nothing AndAlso bWithAudio Then
                        If clipCamCtrl.CurAudioWaveFormat(lAudioFmt) Then
                            bHasAudio = True
                        End If
                    End If
                    ' The frame rate is passed as rate*1000 over a scale of 1000, so 25 fps
                    ' becomes 25000/1000.
                    m_MP4Writer = New VIMP4Writer(strNewFileName, lWidth, lHeight, CType((m_IntFrameRate * 1000.0), Integer), 1000, sTargetFcc, 24, lNewFileFormat, FileTypeFormat.MP4, 0, bHasAudio, lAudioFmt.nSamplesPerSec, CType(lAudioFmt.wFormatTag, AudioFormatTag), PanoramaCameraType.NONE, Nothing, False)
                Else
                    'pass panorama type to GenWriter ctor
                    m_Writer = New GenWriter(strNewFileName, lWidth, lHeight, CInt(m_IntFrameRate * 1000.0), 1000, sTargetFcc, 24, lNewFileFormat, FileTypeFormat.AVI, m_Quality, False, 0, 0, clipCamCtrl.PanoramaType, Nothing, False)
                    ' For AVI, panorama cameras also pass their orientation and the panomorph or
                    ' fisheye model values to GenWriter.
                    If clipCamCtrl.PanoramaType <> PanoramaCameraType.NONE Then
                        m_Writer.PanoramaOrientation = clipCamCtrl.CamPosition
                        m_OrigPanoramaType = clipCamCtrl.PanoramaType
                        'add support for 360 modeling
                        If clipCamCtrl.PanoramaType = PanoramaCameraType.ePanoCameraPanomorph Then
                            m_Writer.PanoramaModelType = clipCamCtrl.CamRPLIndex
                        End If

                        'add support for PTZ camera modeling
                        If clipCamCtrl.PanoramaType = PanoramaCameraType.ePanoCameraFishEye OrElse clipCamCtrl.PanoramaType = PanoramaCameraType.ePanoFisheyeSourceCamH264Box Then
                            m_Writer.CenterX = clipCamCtrl.CenterX
                            m_Writer.CenterY = clipCamCtrl.CenterY
                            m_Writer.Radius = clipCamCtrl.Radius
                        End If
                    End If
                End If
            Else
                ' Multi-camera or ROI clips encode the canvas at canvas size: H.264 in MP4, MJPG
                ' in AVI.
                If (m_bUseMP4File) Then
                    m_MP4Writer = New VIMP4Writer(strNewFileName, m_ClipWidth, m_ClipHeight, CInt(m_IntFrameRate * 1000.0), 1000, 0, 24, FileFormat.H264, FileTypeFormat.MP4, 0, False, 0, 0, PanoramaCameraType.NONE, Nothing, False)
                Else
                    m_Writer = New GenWriter(strNewFileName, m_ClipWidth, m_ClipHeight, CInt(m_IntFrameRate * 1000.0), 1000, 0, 24, FileFormat.MJPG, FileTypeFormat.AVI, m_Quality, False, 0, 0, PanoramaCameraType.NONE, Nothing, False)
                End If
            End If

            m_ClipFrameSize = m_ClipWidth * m_ClipHeight * 3
        End If

        ' The writer is never handed more bytes than were allocated.
        Dim lAllFrameBufSize As Integer = Math.Min(m_ClipFrameSize, m_AllImagesBufSize)

        'insert null samples first so that the following frame keeps its time
        If m_CamIDList.Count > 1 Then
            'insert null video samples between two video frames if they are too far apart for N cameras layout
            Dim dbSpan As Double = curCaptureTime.Subtract(preCaptureTime).TotalMilliseconds
            ' With a 40 ms interval and a 200 ms bound, frames 150 ms apart (at least 60) get null
            ' samples at +40, +80 and +120 ms. Frames more than 200 ms apart get none, so long
            ' gaps are not filled with empty samples.
            If dbSpan <= m_FrameGapUpperBound AndAlso dbSpan >= (m_MinIntervalMs + (m_MinIntervalMs >> 1)) Then
                Dim tTime As DateTime = preCaptureTime.AddMilliseconds(m_MinIntervalMs)
                While (DateTime.Compare(tTime, curCaptureTime) < 0)
                    If m_bUseMP4File Then
                        bRet = m_MP4Writer.InsertNullVideoSample()
                    Else
                        bRet = m_Writer.InsertNullVideoSample(tTime)
                    End If
                    tTime = tTime.AddMilliseconds(m_MinIntervalMs)
                End While
            End If
        End If

        ' Multi-camera canvases get the bitmap timestamp from AddTimeStamp in their bottom-right
        ' corner, while single-camera canvases use the camera title watermark; both draw into the
        ' canvas under the buffer lock.
        If m_EnBurnTimeStamp Then
            SyncLock (m_AllImageBufLocker)
                If m_CamIDList.Count > 1 Then
                    bRet = AddTimeStamp(m_AllImagesBuf, lAllFrameBufSize, curCaptureTime)
                Else
                    WatermarkTimeStamp(m_AllImagesBuf, lAllFrameBufSize, m_ClipWidth, m_ClipHeight, curCaptureTime)
                End If
            End SyncLock
        End If

        If m_EnCompanyLogoWaterMark Then
        End If

        ' In the original-data path, non-key frames are dropped with True until the writer holds a
        ' frame, so each file or part starts with a key frame. With audio, an empty frame becomes
        ' a null video sample so the audio keeps its timing; without audio it is skipped.
        If (m_bKeepOriginalData) Then
            If (m_bUseMP4File) Then
                If m_MP4Writer.FrameIndex = 0 AndAlso bIsKeyFrm = False Then Return True

                If bWithAudio Then
                    If lData IsNot Nothing AndAlso lDataLen > 0 Then
                        bRet = m_MP4Writer.WriteOneFrameToMP4File(lData, lDataLen, curCaptureTime, bIsKeyFrm, sVideoFcc)
                    Else
                        bRet = m_MP4Writer.InsertNullVideoSample()
                    End If
                Else
                    If lData IsNot Nothing AndAlso lDataLen > 0 Then
                        bRet = m_MP4Writer.WriteOneFrameToMP4File(lData, lDataLen, curCaptureTime, bIsKeyFrm, sVideoFcc)
                    End If
                End If
            Else
                If m_Writer.FrameIndex = 0 AndAlso bIsKeyFrm = False Then Return True

                If bWithAudio Then
                    If lData IsNot Nothing AndAlso lDataLen > 0 Then
                        bRet = m_Writer.WriteOneFrame(lData, lDataLen, sVideoFcc, curCaptureTime, bIsKeyFrm, m_FrameIndex, 0)
                    Else
                        bRet = m_Writer.InsertNullVideoSample(curCaptureTime)
                    End If
                Else
                    If lData IsNot Nothing AndAlso lDataLen > 0 Then
                        bRet = m_Writer.WriteOneFrame(lData, lDataLen, sVideoFcc, curCaptureTime, bIsKeyFrm, m_FrameIndex, 0)
                    End If
                End If
            End If
        Else
            ' In the composed path, the whole canvas is written as a key frame under the lock
            ' whenever the chosen cameras supplied data. Without data, a null sample is inserted
            ' only when the frame carries audio.
            If (m_bUseMP4File) Then
                If lData IsNot Nothing AndAlso lDataLen > 0 Then
                    SyncLock (m_AllImageBufLocker)
                        bRet = m_MP4Writer.WriteOneFrame(m_AllImagesBuf, lAllFrameBufSize, 0, curCaptureTime, True, m_FrameIndex, 0)
                    End SyncLock
                Else
                    If bWithAudio Then bRet = m_MP4Writer.InsertNullVideoSample()
                End If
            Else
                If lData IsNot Nothing AndAlso lDataLen > 0 Then
                    SyncLock (m_AllImageBufLocker)
                        bRet = m_Writer.WriteOneFrame(m_AllImagesBuf, lAllFrameBufSize, 0, curCaptureTime, True, m_FrameIndex, 0)
                    End SyncLock

                Else
                    If bWithAudio Then bRet = m_Writer.InsertNullVideoSample(curCaptureTime)
                End If
            End If
        End If

        Return bRet
    End Function
    ''' <summary>
    ''' Runs once, and only with timestamps enabled. It prepares a 144x12 bitmap with a 9-point
    ''' font, or 288x24 with 16 points when the canvas is taller than 480 rows. A failure leaves it
    ''' uninitialized, and AddTimeStamp then returns False.
    ''' </summary>
    Private Sub InitTimeBurner()
        If m_bInitTimeBurner Then Return
        If m_EnBurnTimeStamp Then
            Try

                m_tBurnWidth = 144
                m_tBurnHeight = 12
                m_fontSize = 9
                If m_ClipHeight > 480 Then
                    m_tBurnWidth += 144
                    m_tBurnHeight *= 2
                    m_fontSize = 16

                End If
                m_Font = New System.Drawing.Font("Arial", CType(m_fontSize, Single), FontStyle.Bold)
                m_BlackBrush = New SolidBrush(Color.Black)
                m_WhiteBrush = New SolidBrush(Color.White)

                m_TimeBackground = New System.Drawing.Bitmap(m_tBurnWidth, m_tBurnHeight, PixelFormat.Format24bppRgb)
                m_bInitTimeBurner = True
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Copies the timestamp bitmap to the right end of the canvas's first buffer rows, which form
    ''' the bottom of the picture, flipping its rows as the other overload does. On a 1280-wide
    ''' canvas a 288-pixel bitmap has a stride of 864, so copying starts 3840 - 864 = 2976 bytes
    ''' into the row, at pixel column 992.
    ''' </summary>
    Private Function BurnTimeStamp_RGB24(ByVal ImageAddr As IntPtr, ByVal sTimestamp As Bitmap) As Boolean
        Dim i As Integer
        Dim LogoWidthBytes As Integer
        Dim ImageWidthBytes As Integer
        Dim LogoBitAddr As Long, ImageBitAddr As Long
        Dim bmData As BitmapData = Nothing
        Dim ret As Boolean
        Dim tBurnHeight As Integer = sTimestamp.Height
        Dim tBurnWidth As Integer = sTimestamp.Width
        Dim BPP As Integer = 3

        Try
            'Lock bitmap for reading. To lock the complete bitmap, a rectangle of full size is used.
            bmData = sTimestamp.LockBits(New Rectangle(0, 0, tBurnWidth, tBurnHeight), ImageLockMode.ReadOnly, sTimestamp.PixelFormat)

            'Width of image (including padding) in bytes.
            LogoWidthBytes = bmData.Stride
            ImageWidthBytes = m_ClipWidth * BPP

            'Pointer to first line in image where the logo shall be repeatedly written vertically.

            LogoBitAddr = bmData.Scan0.ToInt64 + (tBurnHeight - 1) * LogoWidthBytes
            ImageBitAddr = ImageAddr.ToInt64 + ImageWidthBytes - LogoWidthBytes
            For i = 0 To tBurnHeight - 1
                CopyMemory(New IntPtr(ImageBitAddr), New IntPtr(LogoBitAddr), LogoWidthBytes)
                ImageBitAddr += ImageWidthBytes
                LogoBitAddr -= LogoWidthBytes
            Next 'next row
            ret = True
        Catch ex As Exception
            ret = False
        Finally
            'Unlock logo bitmap

            sTimestamp.UnlockBits(bmData)
        End Try

        Return ret
    End Function

    'call m_CamWaterMark methods
    Private Sub WatermarkTimeStamp(ByVal lImgData As Object, ByVal lImgSize As Integer, ByVal width As Integer, ByVal height As Integer, ByVal cTime As DateTime)
        ' The watermark object is created on the first call with that call's width and height and
        ' reused for every later frame; the canvas pointer is passed boxed as an Object.
        If lImgData Is Nothing OrElse lImgSize <= 0 OrElse width <= 0 OrElse height <= 0 Then Return
        If m_CamWaterMark Is Nothing Then
            m_CamWaterMark = New CameraTitleWatermark(width, height, 0, 24, " ", m_CamWaterMarkPosition, m_CamWaterMarkColor, True, False)
        End If

        m_CamWaterMark.BurnTitle(lImgData, cTime, width, height, False)
    End Sub
    'need to call InitTimeBurner() before AddTimeStamp, but m_Font, m_TimeBackground are initialized twice.
    Private Function AddTimeStamp(ByVal ImageAddr As IntPtr, ByVal ImageSize As Integer, ByVal cTime As DateTime) As Boolean
        ' Draws the capture time as white text on black in the shared background bitmap, then
        ' copies it into the canvas. The text is month/day/year and 24-hour time, with
        ' milliseconds after a third colon. A zero-tick time or any failure returns False, and the
        ' Graphics object is disposed in every case.
        Dim g As Graphics = Nothing
        Dim tStr As String
        If cTime.Ticks = 0 Then Return False

        Try
            If Not m_bInitTimeBurner Then
                InitTimeBurner()
            End If

            g = Graphics.FromImage(m_TimeBackground)
            If m_bInitTimeBurner Then
                'Set timestamp burn to milliseconds
                tStr = cTime.ToString("MM/dd/yyyy HH:mm:ss:fff")
                If tStr IsNot Nothing Then
                    g.FillRectangle(m_BlackBrush, New Rectangle(0, 0, m_TimeBackground.Width, m_TimeBackground.Height))

                    g.DrawString(tStr, m_Font, m_WhiteBrush, 0, 0)
                    If Not BurnTimeStamp_RGB24(ImageAddr, m_TimeBackground) Then
                        Return False
                    Else
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
        Finally
            If g IsNot Nothing Then
                g.Dispose()
            End If
        End Try
        Return False
    End Function
    Private Sub AttachOneCfgItem(ByVal lCfgFn As String, ByVal lParam As Byte(), ByVal lParamLen As Integer)
        ' Appends exactly lParamLen bytes to the named file, creating it if needed. It does
        ' nothing when the array is missing, its length differs from lParamLen, or the name is
        ' shorter than 8 characters, and write errors are ignored.
        If lParam Is Nothing OrElse lParam.Length <> lParamLen OrElse Len(lCfgFn) < 8 Then Return

        Dim fIndex As IO.FileStream = Nothing
        Dim bwIndex As IO.BinaryWriter = Nothing
        Try
            fIndex = New IO.FileStream(lCfgFn, FileMode.Append, FileAccess.Write, FileShare.Write)
            bwIndex = New IO.BinaryWriter(fIndex)

            bwIndex.Write(lParam, 0, lParamLen)
        Catch ex As Exception
        Finally
            If bwIndex IsNot Nothing Then
                bwIndex.Close()
            End If
            If fIndex IsNot Nothing Then
                fIndex.Close()
            End If
        End Try
    End Sub
    Public Sub SetROI(ByVal CamID As Integer, ByVal nsx As Double, ByVal nsy As Double, ByVal nw As Double, ByVal nh As Double)
        ' Changes the ROI of each existing loader with that camera ID; it does nothing for ID 0 or
        ' after the loaders were released.
        If CamID = 0 OrElse m_ClipCamCtrlList Is Nothing OrElse m_ClipCamCtrlList.Count = 0 Then Return
        Dim camCtrl As ClipLoader = Nothing
        For Each camCtrl In m_ClipCamCtrlList.Values
            If camCtrl IsNot Nothing AndAlso camCtrl.CameraID = CamID Then
                camCtrl.SetROI(nsx, nsy, nw, nh)
            End If
        Next

    End Sub
    Public Shared Sub LogDebugInfo(ByVal strMessage As String)
        ' Writes through the library's SaveToLog, prefixed with the local time in long format; the
        ' method is shared, so it serves all instances.
        If m_bDebug = False Then Return

        Elvivex.LIB.VI.SaveToLog(Now.ToLongTimeString & " - " & strMessage, MP4ClipCreator.m_strDebugFile)
    End Sub
    Public ReadOnly Property IsProcessing() As Boolean Implements IClipCreator.IsProcessing
        Get
            ' True from StartClipProcessing until ProcessImages finishes or Close is called.
            Return m_bGo
        End Get
    End Property

    Public ReadOnly Property NumFramesWrittenToClip() As Integer Implements IClipCreator.NumFramesWrittenToClip
        Get
            ' Counts WriteOneFrameToClip calls, which can exceed the number of frames actually
            ' stored.
            Return m_NumFramesWrittenToClip
        End Get
    End Property

    'often clip shows 100% yet clip is not ready
    Public ReadOnly Property Progress() As Integer Implements IClipCreator.Progress
        Get
            ' During creation with a self-extractor, the reported value reaches at most 79
            ' (99*0.8). A raw -1 stays -1 after scaling, so ClipStatus still reports Error.
            If m_bMakeExe Then
                Return CType((m_Progress * ExeProgressScaler), Integer)
            Else
                Return m_Progress
            End If
        End Get
    End Property
    Public ReadOnly Property UserName() As String Implements IClipCreator.UserName
        Get
            Return _UserName
        End Get
    End Property
End Class
