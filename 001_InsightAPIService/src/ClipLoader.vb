' Loads one camera's recorded clip between two times from a server and hands it out frame by
' frame. The constructor asks for the recording files that overlap the clip and for their stats. A
' caller then loops on bNeedLoadData and LoadData, which walk the files in start-time order and
' fill a video queue and an audio queue. GetOneRecFrame or GetOneOrigFrame and GetOneAudioSample
' drain those queues, and both sides share one reader-writer lock. Decoded frames may be rotated,
' dewarped, cropped to a region of interest and scaled to the target size, and Close releases the
' decoder, scalers and the unmanaged ROI buffer.
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.IO
Imports Elvivex
Imports Elvivex.LIB
Imports Elvivex.LIB.IPCType
Imports Elvivex.LIB.VITypes
Imports Elvivex.LIB.MediaShare
Imports Elvivex.LIB.VISPlayer

Public Class ClipLoader
    ''' <summary>
    ''' Holds one parsed frame, or a zero-length placeholder, together with its source file's size,
    ''' codec, frame rate and audio format. Readers can then decode it and compare consecutive
    ''' frames without going back to the file list.
    ''' </summary>
    Public Class VideoFrameUnit
        ''' <summary>
        ''' Filled only by AddDstFrame; the constructor leaves it Nothing with length 0.
        ''' </summary>
        Public gDstData As Byte()
        Public gOrigData As Byte()
        Public gDstDataLen As Integer
        Public gOrigDataLen As Integer
        Public gWidth As Integer
        Public gHeight As Integer
        Public gDstWidth As Integer
        Public gDstHeight As Integer
        Public gVideoFcc As FourCCValue
        Public gDstVideoFcc As FourCCValue
        Public gDstBpp As Short
        ''' <summary>
        ''' Zero-based frame index within its file, after ParserStreaming has removed any delay
        ''' offset.
        ''' </summary>
        Public gFileFrameIndex As Integer
        ''' <summary>
        ''' Position of the source file in the clip's file list at the time the frame was parsed.
        ''' </summary>
        Public gFileListIndex As Integer
        Public gFrameTime As DateTime
        Public gbIsKeyFrame As Boolean
        ''' <summary>
        ''' Created per unit in the constructor, so each frame has its own instance.
        ''' </summary>
        Private m_Tamper As VideoDataTamper
        Public gbRecordedWithAudio As Boolean
        Public gfps As Double
        Public gWfx As WAVEFORMATEX

        Public Sub New(ByVal OrigData() As Byte, ByVal OrigDataLen As Integer, ByVal OrigW As Integer, ByVal OrigH As Integer, _
                       ByVal bIsKeyFrm As Boolean, ByVal DstW As Integer, ByVal DstH As Integer, ByVal captureTime As DateTime, _
                       ByVal FrameIndex As Integer, ByVal videofcc As FourCCValue, ByVal RecVideoFcc As FourCCValue, ByVal bpp As Short, _
                       ByVal FileListIndex As Integer, ByVal bRecordedWithAudio As Boolean, ByVal fps As Double, ByVal Wfx As WAVEFORMATEX)
            gbRecordedWithAudio = bRecordedWithAudio
            gfps = fps
            gWfx = Wfx

            gOrigDataLen = 0
            gOrigData = Nothing
            ' A non-positive length leaves gOrigData Nothing and gOrigDataLen 0, which
            ' GetOneRecFrame treats as a frame without video bytes. Copying makes the unit
            ' independent of the caller's buffer, which ParserStreaming reuses for the next
            ' record.
            If (OrigDataLen > 0) Then
                ReDim gOrigData(OrigDataLen - 1)
                System.Array.Copy(OrigData, 0, gOrigData, 0, OrigDataLen)
                gOrigDataLen = OrigDataLen
            End If
            If m_Tamper Is Nothing Then
                m_Tamper = New VideoDataTamper()
            End If
            ' Detection and reversal both run in place on the private copy, so the caller's buffer
            ' is untouched and readers only see the restored bytes.
            If (Not gOrigData Is Nothing AndAlso gOrigDataLen > 0) Then
                If (m_Tamper.IsVideoTampering(gOrigData, gOrigDataLen)) Then
                    m_Tamper.DataDeTamper(gOrigData, gOrigDataLen)
                End If
            End If

            gDstData = Nothing
            gDstDataLen = 0

            gbIsKeyFrame = bIsKeyFrm
            gWidth = OrigW
            gHeight = OrigH
            gDstWidth = DstW
            gDstHeight = DstH
            gFrameTime = captureTime
            gVideoFcc = videofcc
            gDstVideoFcc = RecVideoFcc
            gDstBpp = bpp
            gFileFrameIndex = FrameIndex
            gFileListIndex = FileListIndex
        End Sub

        ''' <summary>
        ''' Copies DstDataLen bytes from unmanaged memory into a new managed array. A zero pointer
        ''' or a non-positive length leaves any earlier destination data as it was.
        ''' </summary>
        Public Sub AddDstFrame(ByVal DstDataAddr As IntPtr, ByVal DstDataLen As Integer, ByVal DstW As Integer, ByVal DstH As Integer)
            If (IntPtr.Zero = DstDataAddr OrElse DstDataLen <= 0) Then
                Return
            End If
            ReDim gDstData(DstDataLen - 1)
            Marshal.Copy(DstDataAddr, gDstData, 0, DstDataLen)
            gDstDataLen = DstDataLen
            ' The stored destination size changes only when both new values are positive and at
            ' least one of them differs. For example, 0 x 480 keeps the size given to the
            ' constructor.
            If (DstW > 0 AndAlso DstH > 0 AndAlso (DstW <> gDstWidth OrElse DstH <> gDstHeight)) Then
                gDstWidth = DstW
                gDstHeight = DstH
            End If
        End Sub
    End Class

    Dim m_CamID As Integer
    Dim m_VideoFileList As List(Of SP_VideoFileEx)
    Dim m_StartTime, m_EndTime As DateTime
    ''' <summary>
    ''' File currently being streamed. It is Nothing before the first LoadData and after
    ''' ErrorFileHandling moves past a failed file.
    ''' </summary>
    Dim m_cVideoFile As SP_VideoFileEx
    ''' <summary>
    ''' Index table of the current file: an Int64 start time in ticks at offset 0, then Int32
    ''' millisecond offsets for frames 1 onward, as read by GetFrameTime and
    ''' Get43UpServerFileStreamingInfo.
    ''' </summary>
    Dim m_cInx() As Byte
    ''' <summary>
    ''' Position of m_cVideoFile in m_VideoFileList; it only ever increases.
    ''' </summary>
    Dim m_FileListIndex As Integer
    ''' <summary>
    ''' Last frame index queued from the current file. A value of -1 means none, so the next request
    ''' starts at frame 0.
    ''' </summary>
    Dim m_LastLoadFrameIndex As Integer

    ''' <summary>
    ''' Last audio sample index queued; it is used only to choose the first sample of a
    ''' single-layout request.
    ''' </summary>
    Dim m_LastLoadSampleIndex As Integer
    Dim m_LastLoadTime As DateTime

    Dim m_DownSampler As DownSampler
    Dim m_DstWidth As Integer
    Dim m_DstHeight As Integer

    Dim m_Decoder As VI_Decoder

    ''' <summary>
    ''' bNeedLoadData asks for more data while fewer than this many frames are queued.
    ''' </summary>
    Dim m_cQueueThreshold As Integer = 20
    Dim m_VideoFrameQueue As Queue
    Dim m_AudioSampleQueue As Queue
    Dim m_bReachEndOfClip As Boolean

    ''' <summary>
    ''' Set by every frame read, so that GetNextLoadFrameTime re-reads the time of the frame now at
    ''' the head of the queue.
    ''' </summary>
    Dim m_bNeedUpdateNextLoadTime As Boolean = False
    ''' <summary>
    ''' Time of the next frame to hand out. ParserStreaming seeds it from the first frame it parses
    ''' while the value is still zero.
    ''' </summary>
    Dim m_NextLoadTime As DateTime
    ''' <summary>
    ''' Created only when the constructor finds files. Methods that take it first return early on an
    ''' empty file list or an empty queue.
    ''' </summary>
    Dim m_Locker As System.Threading.ReaderWriterLock
    ''' <summary>
    ''' Highest per-file frame rate found in the stats reply; it starts at 1.0 and is capped at 60.
    ''' </summary>
    Dim m_RoundedMaxFrameRate As Double
    '--{ Params for Dewarping
    Dim m_PanoramaType As PanoramaCameraType = PanoramaCameraType.ePanoCameraNA
    Dim m_CamPosition As CameraOrientation = CameraOrientation.CAMERA_CEILING
    Dim m_OutputQuality As Integer = 1
    Dim m_iViewSelected As Integer = 0
    Dim m_CamRPLIndex As Integer = 0

    Dim m_CenterX As Integer
    Dim m_CenterY As Integer
    Dim m_Radius As Integer
    Dim m_Pan As Double
    Dim m_Tilt As Double
    Dim m_Zoom As Double
    Dim m_Yaw As Double
    Dim m_Pitch As Double
    Dim m_Roll As Double
    ''' <summary>
    ''' Set by Set360Params once a panorama type that needs dewarping is given. GetROI_Image_RGB24
    ''' dewarps only while it is set.
    ''' </summary>
    Dim m_bDewarpParamSetFlag As Boolean = False
    Dim m_DeWarpClipHandler As GenDeWarpOneViewClipHandler = Nothing
    Dim m_DownSampleRatio As Integer = 0
    Dim m_External360Ctrl As VI360CtrlBase = Nothing
    Dim m_RotateType As eImageTransformMethod = eImageTransformMethod.eImageTransformNone
    Dim m_Rotate As RotateImage = Nothing
    Dim m_bIsSingleLayout As Boolean = False
    Dim m_bKeepOriginalVideoFormat As Boolean = False
    ''' <summary>
    ''' Int32.MaxValue marks that the files do not share one codec and size; see
    ''' bCanUseTheOriginalVideoFormat.
    ''' </summary>
    Dim m_SameVideoFcc As FourCCValue = Int32.MaxValue
    Dim m_SameWidth As Integer
    Dim m_SameHeight As Integer
    Dim m_H264Ifrm() As Byte = Nothing
    Dim m_H264IfrmLen As Integer = 0 'Total Bytes for 4 frames in H264Ifrm

    Dim m_bNeedClipSplit As Boolean = False

    Dim m_bExcludeInxFileInExe As Boolean = False

    Dim _ServerAddress As String
    Dim _ServerPort As Integer
    Dim _UserName As String
    Dim _UserPassword As String
    Dim _SessionID As Long
    Dim _ServerKey() As Byte
    Dim _ServerUTCOffsetSeconds As Long

    Public ReadOnly Property bKeepOriginalVideoFormat() As Boolean
        Get
            Return m_bKeepOriginalVideoFormat
        End Get
    End Property

    ''' <summary>
    ''' Set by LoadData when two consecutive files with audio have matching rates and wave formats;
    ''' it is never cleared afterwards.
    ''' </summary>
    Public ReadOnly Property bExcludeInxFileInExe() As Boolean
        Get
            Return m_bExcludeInxFileInExe
        End Get
    End Property

    Public ReadOnly Property SameVideoFcc() As FourCCValue
        Get
            Return m_SameVideoFcc
        End Get
    End Property

    Public ReadOnly Property SameWidth() As Integer
        Get
            Return m_SameWidth
        End Get
    End Property

    Public ReadOnly Property SameHeight() As Integer
        Get
            Return m_SameHeight
        End Get
    End Property

    Public ReadOnly Property RoundedMaxFrameRate() As Double
        Get
            Dim dRet As Double = m_RoundedMaxFrameRate
            ' In single layout with audio, the current file's own rate is used instead of the
            ' clip maximum. Before LoadData has opened a file, the clip maximum is used.
            If (m_bIsSingleLayout AndAlso m_cVideoFile IsNot Nothing AndAlso m_cVideoFile.bHasAudio) Then
                dRet = m_cVideoFile.FrameRate
            End If
            Return dRet
        End Get
    End Property

    Public ReadOnly Property CameraID() As Integer
        Get
            Return m_CamID
        End Get
    End Property

    ''' <summary>
    ''' Set by bNeedLoadData, LoadData, ParserStreaming and ErrorFileHandling. Only the constructor
    ''' ever sets it False.
    ''' </summary>
    Public ReadOnly Property bReachEndOfClip() As Boolean
        Get
            Return m_bReachEndOfClip
        End Get
    End Property

    Public Property RotateType() As eImageTransformMethod
        Get
            Return m_RotateType
        End Get
        Set(ByVal value As eImageTransformMethod)
            m_RotateType = value
        End Set
    End Property

    Public Property bIsSingleLayout() As Boolean
        Get
            Return m_bIsSingleLayout
        End Get
        Set(ByVal value As Boolean)
            m_bIsSingleLayout = value
            ' Zeroing the target size lets GetOneRecFrame adopt the first decoded and cropped
            ' frame's size, so single-layout output is not scaled.
            If (m_bIsSingleLayout) Then
                m_DstWidth = 0
                m_DstHeight = 0
            End If
        End Set
    End Property

    Public Property bNeedClipSplit() As Boolean
        Get
            Return m_bNeedClipSplit
        End Get
        Set(ByVal value As Boolean)
            m_bNeedClipSplit = value
        End Set
    End Property

    ''' <summary>
    ''' True once SetROI has been given anything other than the full frame.
    ''' </summary>
    Public ReadOnly Property bIsROIClip() As Boolean
        Get
            Return m_bROISetFlag
        End Get
    End Property

    Public Property bEnableAudio() As Boolean
        Get
            Return m_bEnableAudio
        End Get
        Set(ByVal value As Boolean)
            m_bEnableAudio = value
        End Set
    End Property

    Public ReadOnly Property PanoramaType() As PanoramaCameraType
        Get
            Return m_PanoramaType
        End Get
    End Property

    Public ReadOnly Property CamPosition() As CameraOrientation
        Get
            Return m_CamPosition
        End Get
    End Property

    Public ReadOnly Property CamRPLIndex() As Integer
        Get
            Return m_CamRPLIndex
        End Get
    End Property

    Public ReadOnly Property CenterX() As Integer
        Get
            Return m_CenterX
        End Get
    End Property

    Public ReadOnly Property CenterY() As Integer
        Get
            Return m_CenterY
        End Get
    End Property

    Public ReadOnly Property Radius() As Integer
        Get
            Return m_Radius
        End Get
    End Property

    Public Sub Set360Params(ByVal lUnit360CamParam As Unit360CamParam)
        ' Nothing changes when the parameter set is missing or its type is NA.
        If (lUnit360CamParam Is Nothing OrElse lUnit360CamParam.PanoramaType = PanoramaCameraType.ePanoCameraNA) Then Return
        ' Dual-dome and VR1X4 cameras are steered by yaw, pitch, roll and zoom; every other type
        ' is steered by pan, tilt and zoom.
        Select Case (lUnit360CamParam.PanoramaType)
            Case PanoramaCameraType.ePanoCameraDualDome, PanoramaCameraType.ePanoCameraVR1X4
                Set360Params_YPRZ(lUnit360CamParam.PanoramaType, lUnit360CamParam.iViewSelected, lUnit360CamParam.CamPosition, lUnit360CamParam.OutputQuality, _
                                  lUnit360CamParam.yaw, lUnit360CamParam.pitch, lUnit360CamParam.roll, lUnit360CamParam.zoom, _
                                  lUnit360CamParam.DownSampleRatio, lUnit360CamParam.External360Ctrl)
            Case Else
                Set360Params_PTZ(lUnit360CamParam.PanoramaType, lUnit360CamParam.iViewSelected, lUnit360CamParam.CamPosition, lUnit360CamParam.OutputQuality, _
                                 lUnit360CamParam.pan, lUnit360CamParam.tilt, lUnit360CamParam.zoom, lUnit360CamParam.External360Ctrl, _
                                 lUnit360CamParam.DownSampleRatio, lUnit360CamParam.CamRPLIndex, lUnit360CamParam.CenterX, lUnit360CamParam.CenterY, _
                                 lUnit360CamParam.Radius, lUnit360CamParam.H264Ifrm, lUnit360CamParam.H264IfrmLen)
        End Select
    End Sub

    Private Sub Set360Params_PTZ(ByVal PanoramaType As PanoramaCameraType, ByVal iViewSelected As Integer, ByVal CamPosition As CameraOrientation, _
                                 ByVal OutputQuality As Integer, ByVal pan As Double, ByVal tilt As Double, ByVal zoom As Double, _
                                 Optional ByVal External360Ctrl As VI360CtrlBase = Nothing, Optional ByVal DownSampleRatio As Integer = 0, _
                                 Optional ByVal CamRPLIndex As Integer = 0, Optional ByVal CenterX As Integer = 0, Optional ByVal CenterY As Integer = 0, _
                                 Optional ByVal Radius As Integer = 0, Optional ByVal H264Ifrm() As Byte = Nothing, Optional ByVal H264Ifrmlen As Integer = 0)
        ' Stores the view for the pan-tilt-zoom dewarping path. Center and radius are divided by
        ' two to the power DownSampleRatio to match a downsampled image, e.g. CenterX 1280 with
        ' ratio 1 becomes 640.
        If (m_PanoramaType <> PanoramaType) Then
            m_PanoramaType = PanoramaType
        End If
        m_iViewSelected = iViewSelected
        m_CamPosition = CamPosition
        m_OutputQuality = OutputQuality
        m_CamRPLIndex = CamRPLIndex
        m_External360Ctrl = External360Ctrl
        m_DownSampleRatio = DownSampleRatio
        m_CenterX = CenterX >> DownSampleRatio
        m_CenterY = CenterY >> DownSampleRatio
        m_Radius = Radius >> DownSampleRatio
        m_Pan = pan
        m_Tilt = tilt
        m_Zoom = zoom
        ' Any type other than NA and the two yaw-pitch-roll types turns dewarping on. Nothing in
        ' this class turns it off again.
        If (m_PanoramaType <> PanoramaCameraType.ePanoCameraNA AndAlso _
            m_PanoramaType <> PanoramaCameraType.ePanoCameraDualDome AndAlso _
            m_PanoramaType <> PanoramaCameraType.ePanoCameraVR1X4) Then
            m_bDewarpParamSetFlag = True
        End If
        ' The I-frame buffer is kept only for ePanoFisheyeSourceCamH264Box. It is handed to the
        ' dewarp handler when that handler is created.
        If (m_PanoramaType = PanoramaCameraType.ePanoFisheyeSourceCamH264Box) Then
            m_H264Ifrm = H264Ifrm
            m_H264IfrmLen = H264Ifrmlen
        End If
    End Sub

    Private Sub Set360Params_YPRZ(ByVal PanoramaType As PanoramaCameraType, ByVal iViewSelected As Integer, ByVal CamPosition As CameraOrientation, _
                                  ByVal OutputQuality As Integer, ByVal yaw As Double, ByVal pitch As Double, ByVal roll As Double, ByVal zoom As Double, _
                                  Optional ByVal DownSampleRatio As Integer = 0, Optional ByVal External360Ctrl As VI360CtrlBase = Nothing)
        ' Stores the view for the yaw-pitch-roll-zoom path. Dewarping is enabled only for the
        ' dual-dome and VR1X4 types, so any other type passed here stores its values without
        ' turning it on.
        If (m_PanoramaType <> PanoramaType) Then
            m_PanoramaType = PanoramaType
        End If
        m_iViewSelected = iViewSelected
        m_CamPosition = CamPosition
        m_OutputQuality = OutputQuality
        m_Yaw = yaw
        m_Pitch = pitch
        m_Roll = roll
        m_Zoom = zoom
        m_DownSampleRatio = DownSampleRatio
        m_External360Ctrl = External360Ctrl
        If (m_PanoramaType = PanoramaCameraType.ePanoCameraDualDome OrElse m_PanoramaType = PanoramaCameraType.ePanoCameraVR1X4) Then
            m_bDewarpParamSetFlag = True
        End If
    End Sub

    ''' <summary>
    ''' Contruct an object to load data from a 43 Up Server
    ''' </summary>
    ''' <param name="camID"></param>
    ''' <param name="serverAddress">Server IP Address</param>
    ''' <param name="serverPort">Server Base Port</param>
    ''' <param name="userName">User's username </param>
    ''' <param name="userPassword">User's Password</param>
    ''' <param name="sessionID">User's Session ID</param>
    ''' <param name="serverKey">Server Key</param>
    ''' <param name="serverUTCOffsetSeconds">Local Time vs Server Time zone offset in seconds when server is negative</param>
    ''' <param name="sTime"></param>
    ''' <param name="eTime"></param>
    ''' <param name="DstWidth"></param>
    ''' <param name="DstHeight"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal camID As Integer, ByVal serverAddress As String, ByVal serverPort As Integer, ByVal userName As String, ByVal userPassword As String, ByVal sessionID As Long, _
                   ByVal serverKey() As Byte, ByVal serverUTCOffsetSeconds As Long, _
                   ByVal sTime As DateTime, ByVal eTime As DateTime, ByVal DstWidth As Integer, ByVal DstHeight As Integer)
        ' Stores the connection details and target size, then fetches the file list. DstWidth and
        ' DstHeight are the size GetOneRecFrame scales frames to. If sTime is not before eTime, no
        ' request is made, m_VideoFileList stays Nothing and every frame reader and loader returns
        ' at once.
        _ServerAddress = serverAddress
        _ServerPort = serverPort
        _UserName = userName
        _UserPassword = userPassword
        _SessionID = sessionID
        _ServerKey = serverKey
        _ServerUTCOffsetSeconds = serverUTCOffsetSeconds

        m_Decoder = Nothing
        m_DownSampler = Nothing
        m_VideoFileList = Nothing
        m_cVideoFile = Nothing
        m_cInx = Nothing
        m_FileListIndex = 0
        m_LastLoadFrameIndex = -1
        m_CamID = camID
        m_VideoFrameQueue = Nothing
        m_AudioSampleQueue = Nothing
        m_StartTime = sTime
        m_EndTime = eTime
        m_DstWidth = DstWidth
        m_DstHeight = DstHeight
        m_bReachEndOfClip = False
        m_VideoFrameQueue = New Queue
        m_AudioSampleQueue = New Queue
        ' The lock exists only when the file list request succeeded, which is why later methods
        ' check the file list before touching it.
        If (sTime < eTime AndAlso Me.GetFileList(sTime, eTime)) Then
            m_Locker = New System.Threading.ReaderWriterLock()
        End If
    End Sub

    Private Function GetFileList(ByVal sTime As DateTime, ByVal eTime As DateTime) As Boolean
        ' Builds m_VideoFileList in two requests. A search returns this camera's files, kept only
        ' when they overlap the clip and sorted by start time. A single stats request for all of
        ' them then fills frame rate, size, codec and audio format. Finally the clip is clamped to
        ' the files' span and a shared format is recorded. Returns True when files were found,
        ' even if the stats reply could not be used.
        Dim bRet As Boolean = False
        Dim i As Integer
        Dim cmd As CommonCMDHeader = New CommonCMDHeader()
        Dim sFile As SP_VideoFileEx = Nothing
        Dim sFileList As List(Of SP_VideoFile) = Nothing
        Dim maxLookupSeconds As Integer = DateDiff(DateInterval.Second, Now, eTime)
        Dim maxFrameRate As Double = 1.0

        cmd.IntParameter1 = m_CamID
        cmd.IntParameter2 = 1000 'client type
        ' Both times are sent as tick counts in decimal text.
        cmd.StrParameter1 = sTime.Ticks.ToString
        cmd.StrParameter2 = eTime.Ticks.ToString
        Dim ReqBuf As Byte() = VI.SetRequestHeaderObj(ClientType.eClientWinController, CommandCodes.VS_GET_ALLCAMERA_SEARCHRESULT_FW, _UserName, _UserPassword, _SessionID, cmd)
        Dim retBuf As Byte() = VI.GetRemoteRequest(_ServerAddress, ReqBuf, _ServerPort)
        ' Reusing and clearing the list means a failed reply leaves it empty rather than Nothing.
        If m_VideoFileList Is Nothing Then
            m_VideoFileList = New List(Of SP_VideoFileEx)
        Else
            m_VideoFileList.Clear()
        End If

        Try
            If retBuf IsNot Nothing Then
                sFileList = VISerialization.DeserializeObject(retBuf, 0, retBuf.Length)
                If (sFileList Is Nothing OrElse sFileList.Count <= 0) Then
                    Return bRet
                Else
                    Dim dict As SortedList = New SortedList
                    Dim j As Integer
                    For j = 0 To sFileList.Count - 1
                        ' A file is kept when it starts no later than the clip end and ends no
                        ' earlier than the clip start. For example, a file from 09:55 to 10:02 is
                        ' kept for a clip from 10:00 to 10:30.
                        If sFileList(j).StartTime <= m_EndTime AndAlso _
                            Not sFileList(j).EndTime < m_StartTime Then
                            sFile = New SP_VideoFileEx()
                            sFile.DeepCopyFromBase(sFileList(j))
                            ' SortedList orders the files by start time. Two files with the same
                            ' start time make Add throw; the exception is caught and the list
                            ' stays empty, because nothing has been added to it yet.
                            dict.Add(sFile.StartTime, sFile)
                        End If
                    Next
                    For Each sFile In dict.Values
                        If (Not sFile Is Nothing) Then
                            m_VideoFileList.Add(sFile)
                        End If
                    Next
                    bRet = True
                End If

            End If
        Catch ex As Exception

        End Try
        ' File names are joined with semicolons in list order, so the file indexes in the reply
        ' refer to positions in m_VideoFileList.
        If (m_VideoFileList.Count > 0) Then
            cmd.IntParameter1 = m_CamID
            cmd.StrParameter1 = ""
            cmd.StrParameter1 = m_VideoFileList(0).FileName
            For i = 1 To m_VideoFileList.Count - 1
                cmd.StrParameter1 = cmd.StrParameter1 & ";" & m_VideoFileList(i).FileName
            Next
            ReqBuf = VI.SetRequestHeaderObj(ClientType.eClientWinController, CommandCodes.VS_GET_FILESTATS_RANGE1_FW, _UserName, _UserPassword, _SessionID, cmd)
            retBuf = VI.GetRemoteRequest(_ServerAddress, ReqBuf, _ServerPort)

            ' Each record is a 2-byte file index; then Int32 frame rate in thousandths, width,
            ' height and codec; then a one-byte audio flag. When the flag is 1, a 20-byte
            ' wave-format block follows. 18 is the minimum accepted reply length.
            If (retBuf IsNot Nothing AndAlso retBuf.Length >= 18) Then
                i = 0
                Dim FileIndex As Integer
                Dim iLastIndex As Integer = -1
                Dim FrameRate, Width, Height, VideofccValue, dwAudioSamples As Integer
                Dim WaveFormat As WAVEFORMATEX
                Try
                    While (i < retBuf.Length)
                        FileIndex = BitConverter.ToInt16(retBuf, i)
                        i += 2
                        ' Only strictly increasing, in-range indexes are applied. Any other record
                        ' is skipped by its length so the parser stays aligned.
                        If (FileIndex >= 0 AndAlso iLastIndex < FileIndex AndAlso FileIndex < m_VideoFileList.Count) Then
                            FrameRate = BitConverter.ToInt32(retBuf, i)
                            i += 4
                            Width = BitConverter.ToInt32(retBuf, i)
                            i += 4
                            Height = BitConverter.ToInt32(retBuf, i)
                            i += 4
                            VideofccValue = BitConverter.ToInt32(retBuf, i)
                            i += 4
                            'Here add logic for audio
                            '--{
                            If (retBuf(i) = 1) Then 'has audio
                                m_VideoFileList(FileIndex).bHasAudio = True
                                i += 1
                                ' Wave-format fields arrive as format tag, channels, sample rate,
                                ' average byte rate, block align and bits per sample, followed by
                                ' the total sample count.
                                WaveFormat.wFormatTag = BitConverter.ToInt16(retBuf, i)
                                i += 2
                                WaveFormat.nChannels = BitConverter.ToInt16(retBuf, i)
                                i += 2
                                WaveFormat.nSamplesPerSec = BitConverter.ToInt32(retBuf, i)
                                i += 4
                                WaveFormat.nAvgBytesPerSec = BitConverter.ToInt32(retBuf, i)
                                i += 4
                                WaveFormat.nBlockAlign = BitConverter.ToInt16(retBuf, i)
                                i += 2
                                WaveFormat.wBitsPerSample = BitConverter.ToInt16(retBuf, i)
                                i += 2
                                dwAudioSamples = BitConverter.ToInt32(retBuf, i)
                                i += 4
                                m_VideoFileList(FileIndex).WaveFormat = WaveFormat
                                m_VideoFileList(FileIndex).TotalAudioSamples = dwAudioSamples
                            Else
                                m_VideoFileList(FileIndex).bHasAudio = False
                                i += 1
                            End If

                            '--}
                            If (FrameRate > 0.0 AndAlso Width > 0 AndAlso Height > 0 AndAlso VideofccValue <> 0) Then
                                m_VideoFileList(FileIndex).FrameRate = FrameRate / 1000.0
                                If (maxFrameRate < m_VideoFileList(FileIndex).FrameRate) Then
                                    maxFrameRate = m_VideoFileList(FileIndex).FrameRate
                                End If
                                m_VideoFileList(FileIndex).Width = Width
                                m_VideoFileList(FileIndex).Height = Height
                                m_VideoFileList(FileIndex).VideoFcc = VideofccValue
                            End If
                        Else
                            ' Skips the four Int32 values, then the flag byte, plus 20 more bytes
                            ' when the flag signals audio, matching the layout read above.
                            i += 16
                            ' The skipped record's audio flag, and its wave-format block.
                            If (retBuf(i) = 1) Then i += 20
                            i += 1
                        End If
                        If (iLastIndex < FileIndex) Then
                            iLastIndex = FileIndex
                        End If
                    End While
                    ' The clip bounds shrink to the recorded span. For files 10:00-10:05 and
                    ' 10:05-10:10 and a clip 09:58-10:07, the start becomes 10:00 and the end
                    ' stays 10:07.
                    If (m_StartTime < m_VideoFileList(0).StartTime) Then
                        m_StartTime = m_VideoFileList(0).StartTime
                    End If
                    If (m_EndTime > m_VideoFileList(m_VideoFileList.Count - 1).EndTime) Then
                        m_EndTime = m_VideoFileList(m_VideoFileList.Count - 1).EndTime
                    End If
                    ' maxFrameRate starts at 1.0, so files below one frame per second still report
                    ' 1.0; anything above 60 is capped at 60.
                    If (maxFrameRate > 0) Then
                        maxFrameRate = Math.Min(60.0, maxFrameRate)
                        m_RoundedMaxFrameRate = maxFrameRate
                    End If
                    bRet = True
                Catch ex As Exception

                End Try
            End If
        End If

        ' Runs whether or not the requests succeeded, so the Same... properties always reflect the
        ' current list.
        m_bKeepOriginalVideoFormat = bCanUseTheOriginalVideoFormat()
        Return bRet
    End Function

    Private Function bCanUseTheOriginalVideoFormat() As Boolean
        ' Decides whether every file can be passed on in its recorded format. A single file always
        ' can. With several files, all must share the first file's codec and, where both sizes are
        ' positive, its width and height; a zero size counts as unknown rather than as a mismatch.
        ' On success the shared codec and size are stored; otherwise the codec becomes
        ' Int32.MaxValue and the size 0 x 0.
        Dim bRet As Boolean = False
        If (m_VideoFileList Is Nothing OrElse m_VideoFileList.Count = 0) Then Return bRet

        If (1 = m_VideoFileList.Count) Then
            bRet = True
        Else
            Dim i As Integer
            Dim cVideoFile As SP_VideoFileEx = Nothing
            Try
                bRet = True
                For i = 0 To m_VideoFileList.Count - 1
                    cVideoFile = m_VideoFileList(i)
                    If (cVideoFile IsNot Nothing) Then
                        If ((m_VideoFileList(0).Width > 0 AndAlso cVideoFile.Width > 0 AndAlso cVideoFile.Width <> m_VideoFileList(0).Width) OrElse _
                                (m_VideoFileList(0).Height > 0 AndAlso cVideoFile.Height > 0 AndAlso cVideoFile.Height <> m_VideoFileList(0).Height) OrElse _
                                Not (m_VideoFileList(0).VideoFcc = cVideoFile.VideoFcc)) Then
                            bRet = False
                            Exit For
                        End If
                    End If
                Next
            Catch ex As Exception
                bRet = False
            End Try
        End If

        Try
            If (bRet) Then
                m_SameVideoFcc = m_VideoFileList(0).VideoFcc
                m_SameWidth = m_VideoFileList(0).Width
                m_SameHeight = m_VideoFileList(0).Height
            Else
                m_SameVideoFcc = Int32.MaxValue
                m_SameWidth = 0
                m_SameHeight = 0
            End If
        Catch ex As Exception
            m_SameVideoFcc = Int32.MaxValue
        End Try
        Return bRet
    End Function

    'get the frametime with 0 based frame index
    Private Function GetFrameTime(ByVal cInx() As Byte, ByVal FrameIndex As Integer, ByVal StartTime As DateTime, ByVal FrameRate As Double) As DateTime
        ' Frame 0 is the file's start time. With an index table of 8 bytes or more, frame n is
        ' offset by the Int32 millisecond value at byte 4n+4, so frame 1 reads byte 8. Without a
        ' table, frames are spread evenly, e.g. frame 30 at 15 fps is 2000 ms after the start. A
        ' zero or negative rate, or an index past the table, returns the default DateTime.
        Dim frameTime As DateTime = Nothing
        Try
            If (FrameIndex = 0) Then
                Return StartTime
            Else
                If (cInx Is Nothing OrElse cInx.Length < 8) Then
                    If (FrameRate > 0) Then
                        frameTime = StartTime.AddMilliseconds((1000.0 * FrameIndex) / FrameRate)
                    End If
                Else
                    frameTime = StartTime.AddMilliseconds(BitConverter.ToInt32(cInx, 4 * FrameIndex + 4))
                End If
            End If
        Catch

        End Try
        Return frameTime
    End Function

    Private Function ParserStreaming(ByVal aReturn() As Byte) As Boolean
        ' Parses one streaming reply into the queues. The reply starts with an Int32 total length,
        ' which must equal the buffer length, and an Int16 record count. Each record holds an
        ' Int32 length that includes its 8-byte header, an Int32 index and the payload. Indexes
        ' below 67108864 are video frames and the rest are audio samples. Returns False on a short
        ' or mismatched buffer or a parse exception, which LoadData treats as a bad file.
        Dim bRet As Boolean = False
        If (aReturn.Length < 10) Then Return bRet
        Dim i, nLen, nDataLen, nIndex As Integer
        nLen = BitConverter.ToInt32(aReturn, 0)
        Dim nFrames As Integer = BitConverter.ToInt16(aReturn, 4)
        Dim iIndex As Integer = 6
        Dim cFrameData() As Byte = Nothing
        Dim cVFrameUnit As VideoFrameUnit = Nothing
        Dim cFrameTime As DateTime
        Dim cSampleTime As DateTime
        Dim cSample As AudioSample = Nothing
        Dim bDelayFrame As Boolean
        If (nLen = aReturn.Length) Then
            Try
                For i = 1 To nFrames
                    bDelayFrame = False
                    nLen = BitConverter.ToInt32(aReturn, iIndex)
                    nDataLen = nLen - 8
                    nIndex = BitConverter.ToInt32(aReturn, iIndex + 4)
                    If (nDataLen > 0) Then
                        ' One scratch buffer is grown only when a record is larger than it.
                        ' VideoFrameUnit copies the bytes it is given, so later records
                        ' overwriting the buffer do not change frames already queued.
                        If (cFrameData Is Nothing OrElse cFrameData.Length < nDataLen) Then
                            ReDim cFrameData(nDataLen - 1)
                        End If
                        System.Array.Copy(aReturn, iIndex + 8, cFrameData, 0, nDataLen)
                    End If
                    ' Indexes from 50331648 or from 16777216 upward mark a delay frame, and the
                    ' matching offset is removed, e.g. 16777221 becomes frame 5. Smaller values
                    ' are plain frame indexes.
                    If (nIndex < 67108864) Then
                        If (nIndex >= 50331648) Then
                            bDelayFrame = True
                            nIndex = nIndex - 50331648
                        ElseIf (nIndex >= 16777216) Then
                            bDelayFrame = True
                            nIndex = nIndex - 16777216 'Indicate that this is a delay frame
                        End If
                        cFrameTime = Me.GetFrameTime(m_cInx, nIndex, m_cVideoFile.StartTime, m_cVideoFile.FrameRate)
                        ' Zero ticks means no next-frame time has been recorded yet, so the first
                        ' frame parsed seeds it.
                        If (m_NextLoadTime.Ticks = 0) Then
                            m_NextLoadTime = cFrameTime
                        End If
                        m_LastLoadTime = cFrameTime
                        m_LastLoadFrameIndex = nIndex
                        ' The first frame past the clip end marks the clip finished. The rest of
                        ' this reply is dropped, including any audio records after that frame.
                        If (m_LastLoadTime > m_EndTime) Then
                            m_bReachEndOfClip = True
                            Exit For
                        Else
                            ' Carries the current file's size, codec, rate and wave format, so
                            ' readers can compare consecutive units without the file list.
                            cVFrameUnit = (New VideoFrameUnit(cFrameData, nDataLen, _
                                            m_cVideoFile.Width, m_cVideoFile.Height, bDelayFrame, _
                                            m_DstWidth, m_DstHeight, _
                                            cFrameTime, _
                                            nIndex, m_cVideoFile.VideoFcc, Nothing, 24, m_FileListIndex, m_cVideoFile.bHasAudio, m_cVideoFile.FrameRate, _
                                            m_cVideoFile.WaveFormat))
                            Try
                                ' If the writer lock is not granted within 50 ms, the exception is
                                ' caught, this frame is not queued, and the loop moves on to the
                                ' next record.
                                m_Locker.AcquireWriterLock(50)
                                Try
                                    m_VideoFrameQueue.Enqueue(cVFrameUnit)
                                Catch ex As Exception

                                Finally
                                    m_Locker.ReleaseWriterLock()
                                End Try
                            Catch ex As Exception
                            End Try
                        End If
                    Else
                        ' Sample times are spread over the file's duration. With 600000 ms and
                        ' 30000 samples, sample 150 starts 3000 ms after the file start.
                        nIndex = nIndex - 67108864
                        cSampleTime = m_cVideoFile.StartTime.AddMilliseconds((CDbl(nIndex) * m_cVideoFile.TotalDurationInMs) / m_cVideoFile.TotalAudioSamples)
                        cSample = New AudioSample()
                        cSample.SetAudioDataDeepCopy(cSampleTime, cFrameData, nDataLen, m_cVideoFile.WaveFormat, nIndex)
                        m_LastLoadSampleIndex = nIndex
                        Try
                            m_Locker.AcquireWriterLock(50)
                            Try
                                m_AudioSampleQueue.Enqueue(cSample)
                            Catch ex As Exception

                            Finally
                                m_Locker.ReleaseWriterLock()
                            End Try
                        Catch ex As Exception
                        End Try
                    End If

                    ' Advances by the record's full length, header included.
                    iIndex += nLen
                Next
                bRet = True
            Catch
            End Try
        End If
        Return bRet
    End Function

    Public Function bNeedLoadData() As Boolean
        ' Tells the load loop whether to call LoadData. An empty file list marks the clip
        ' finished. Otherwise data is wanted while fewer than 20 frames are queued, unless the
        ' last loaded frame time has reached the clip end or the last file's last frame has been
        ' queued. Both of those cases set the end flag, after which every call returns False.
        Dim bRet As Boolean = False
        If (m_VideoFileList Is Nothing OrElse m_VideoFileList.Count = 0) Then
            m_bReachEndOfClip = True
            Return False
        End If
        If (m_bReachEndOfClip) Then Return bRet
        ' An empty queue asks for data at once, skipping the end checks below, so a finished clip
        ' here relies on the end flag already being set.
        If (m_VideoFrameQueue.Count = 0) Then
            Return True
        End If
        If (m_VideoFrameQueue.Count < m_cQueueThreshold) Then
            bRet = True
        End If
        If (bRet) Then
            If (m_LastLoadTime >= m_EndTime) Then 'hit the end
                bRet = False
                m_bReachEndOfClip = True
            Else
                If (m_VideoFileList IsNot Nothing AndAlso m_FileListIndex >= m_VideoFileList.Count - 1) Then
                    If (m_cVideoFile IsNot Nothing) Then
                        If (m_LastLoadFrameIndex >= m_cVideoFile.TotalFrames - 1) Then
                            bRet = False
                            m_bReachEndOfClip = True
                        End If
                    End If
                End If
            End If
        End If
        Return bRet
    End Function

    Public Sub LoadData()
        ' Performs one load step. It picks the file to read, moving to the next one once the
        ' current file's last frame has been queued. For a new file it fetches and parses the
        ' stats. It then requests every remaining frame of that file and parses the reply into the
        ' queues. Any failure moves on to the next file through ErrorFileHandling.
        Dim bRet As Boolean = False
        If (m_VideoFileList Is Nothing OrElse m_VideoFileList.Count = 0) Then Return

        Dim bNewfile As Boolean = False
        If (m_VideoFrameQueue Is Nothing) Then
            m_VideoFrameQueue = New Queue
        End If

        Try
            If (m_cVideoFile Is Nothing) Then
                If (m_FileListIndex >= m_VideoFileList.Count) Then
                    m_bReachEndOfClip = True
                    Return
                End If
                m_cVideoFile = m_VideoFileList(m_FileListIndex)
                If (m_cVideoFile Is Nothing) Then
                    Return
                Else
                    bNewfile = True
                End If
                m_LastLoadFrameIndex = -1
            Else
                If (m_FileListIndex < m_VideoFileList.Count) Then
                    ' A file counts as finished once its last frame index has been queued. An
                    ' index past the last file makes the list access throw, and the catch below
                    ' then returns without loading.
                    If (m_LastLoadFrameIndex >= m_cVideoFile.TotalFrames - 1) Then
                        Dim lastVideoInfo As SP_VideoFileEx = m_cVideoFile
                        m_FileListIndex += 1
                        m_cVideoFile = m_VideoFileList(m_FileListIndex)
                        If (m_cVideoFile Is Nothing) Then
                            Return
                        Else
                            bNewfile = True
                        End If

                        If (lastVideoInfo IsNot Nothing) Then 'the current day playing might be not the first file. So, last[0] is null, but the current one could be not null.
                            ' When two consecutive files both carry audio, with frame rates within
                            ' 0.3 and the same format tag, sample rate, channels and block align,
                            ' m_bExcludeInxFileInExe is set.
                            If (lastVideoInfo.bHasAudio AndAlso m_cVideoFile.bHasAudio) Then
                                If (Math.Abs(lastVideoInfo.FrameRate - m_cVideoFile.FrameRate) < cDeltaFpsDiff) Then
                                    If (lastVideoInfo.WaveFormat.wFormatTag = m_cVideoFile.WaveFormat.wFormatTag AndAlso _
                                        lastVideoInfo.WaveFormat.nSamplesPerSec = m_cVideoFile.WaveFormat.nSamplesPerSec AndAlso _
                                        lastVideoInfo.WaveFormat.nChannels = m_cVideoFile.WaveFormat.nChannels AndAlso _
                                        lastVideoInfo.WaveFormat.nBlockAlign = m_cVideoFile.WaveFormat.nBlockAlign) Then
                                        m_bExcludeInxFileInExe = True
                                    End If
                                End If
                            End If
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            Return
        End Try
        Dim cmd As CommonCMDHeader = New CommonCMDHeader

        ' A new file's stats supply its size, rate, frame count, audio format and index table. A
        ' reply of 4 bytes or less, or one that fails to parse, skips the file.
        If (bNewfile) Then 'New File
            Try
                cmd.StrParameter1 = m_cVideoFile.FileName
                cmd.IntParameter1 = m_CamID
                Dim cBuf() As Byte = VI.SetRequestHeaderObj(ClientType.eClientWinController, CommandCodes.VS_GET_FILESTATS_FW, _UserName, _UserPassword, _SessionID, cmd)
                Dim statBuf() As Byte = VI.GetRemoteRequest(_ServerAddress, cBuf, _ServerPort)
                If (statBuf Is Nothing OrElse statBuf.Length <= 4) Then
                    Call ErrorFileHandling()
                    Return
                End If
                If (Not Get43UpServerFileStreamingInfo(statBuf, m_cVideoFile, m_cInx)) Then
                    Call ErrorFileHandling()
                    Return
                End If

                m_LastLoadFrameIndex = -1
                m_LastLoadSampleIndex = -1
                ' Only the first file can start before the clip, so only there is the first wanted
                ' frame searched for. The first frame that is no more than 100 ms before the clip
                ' start, or after it, is chosen, and the frame before it is treated as loaded. At
                ' 10 fps with the clip starting 1050 ms into the file, frame 9 is 150 ms early and
                ' frame 10 is 50 ms early, so loading resumes at frame 10.
                If (m_FileListIndex = 0 AndAlso m_StartTime > m_cVideoFile.StartTime) Then '---find the m_LastLoadFrameIndex within the 1st file
                    Dim i As Integer
                    Dim ctime As DateTime
                    For i = 1 To m_cVideoFile.TotalFrames - 1
                        ctime = Me.GetFrameTime(m_cInx, i, m_cVideoFile.StartTime, m_cVideoFile.FrameRate)
                        If (m_StartTime.Subtract(ctime).TotalMilliseconds <= 100 OrElse (ctime >= m_StartTime)) Then
                            m_LastLoadFrameIndex = Math.Max(0, Math.Min(m_cVideoFile.TotalFrames - 1, i)) - 1
                            If (m_cVideoFile.bHasAudio) Then
                                ' Audio resumes at the matching share of samples. With 3000
                                ' frames, 30000 samples and frame 9 as the last loaded, 10 x 10 -
                                ' 1 = 99, so the request starts at sample 100.
                                m_LastLoadSampleIndex = CInt(CDbl(m_LastLoadFrameIndex + 1) * m_cVideoFile.TotalAudioSamples / m_cVideoFile.TotalFrames) - 1
                            End If
                            Exit For
                        End If
                    Next
                End If
            Catch

            End Try
        End If
        ' The request covers from the next unloaded frame to the file's last frame, so one call
        ' streams the rest of the file.
        cmd.IntParameter1 = m_LastLoadFrameIndex + 1
        cmd.IntParameter2 = m_cVideoFile.TotalFrames - 1
        ' The audio start stays -1 unless in single layout with a file that has samples; the value
        ' is then clamped into 0 to TotalAudioSamples - 1.
        cmd.IntParameter3 = -1
        If (m_bIsSingleLayout) Then
            If (m_cVideoFile.bHasAudio AndAlso m_cVideoFile.TotalAudioSamples > 0) Then
                cmd.IntParameter3 = m_LastLoadSampleIndex + 1
                cmd.IntParameter3 = Math.Max(0, Math.Min(m_cVideoFile.TotalAudioSamples - 1, cmd.IntParameter3))
            End If
        End If
        cmd.StrParameter1 = m_cVideoFile.FileName
        cmd.StrParameter2 = "" 'Not Set header
        ' Camera id, total frame count and 0, separated by semicolons.
        cmd.StrParameter3 = m_CamID & ";" & m_cVideoFile.TotalFrames & ";0" 'Not set data ""
        Dim ReqBuf As Byte() = VI.SetRequestHeaderObj(ClientType.eClientWinController, CommandCodes.VS_GET_FILESTREAMINGEX_FW, _UserName, _UserPassword, _SessionID, cmd)
        Dim retBuf As Byte() = VI.GetRemoteRequest(_ServerAddress, ReqBuf, _ServerPort)
        ' A missing reply and a failed parse both skip to the next file.
        If (retBuf IsNot Nothing) Then
            bRet = ParserStreaming(retBuf)
            If (Not bRet) Then
                Call ErrorFileHandling()
            End If
        Else
            Call ErrorFileHandling()
        End If
    End Sub

    Private Sub ErrorFileHandling()
        ' Moves past a failed file. Beyond the last file the clip is marked finished and
        ' m_cVideoFile is left as it was. Otherwise m_cVideoFile is cleared, so the next LoadData
        ' opens the file at the new index.
        m_FileListIndex += 1
        If (Not m_VideoFileList Is Nothing) Then
            If (m_FileListIndex >= m_VideoFileList.Count) Then
                m_bReachEndOfClip = True
            Else
                m_cVideoFile = Nothing
            End If
        End If
    End Sub

    Private Function Get43UpServerFileStreamingInfo(ByVal aRetBuf() As Byte, ByRef cVideoFile As SP_VideoFileEx, ByRef pInx() As Byte) As Boolean
        ' Fills cVideoFile from a stats reply and sets pInx to the file's index table. The reply
        ' has Int32 width, height, frame rate in thousandths, total frames and file format, then a
        ' value whose top byte may carry a panorama type. Panorama fields, an Int16 audio flag
        ' with its wave format, and the index table follow. Returns True only for the accepted
        ' codecs; a reply under 24 bytes or a parse exception gives False.
        If (aRetBuf Is Nothing OrElse aRetBuf.Length < 24) Then Return False
        Dim bRet As Boolean = False
        Dim i As Integer = 0
        Dim origfcc As Integer
        Try
            cVideoFile.Width = BitConverter.ToInt32(aRetBuf, i)
            i += 4
            cVideoFile.Height = BitConverter.ToInt32(aRetBuf, i)
            i += 4
            ' The rate is clamped to 0.1-60 fps, so the frame interval lies between 1000/60 ms and
            ' 10000 ms. For example, 0 in the reply becomes 0.1 fps.
            cVideoFile.FrameRate = Math.Max(0.1, Math.Min(60.0, (BitConverter.ToInt32(aRetBuf, i) / 1000.0)))
            i += 4
            cVideoFile.FrameInterval = Math.Max(16.666666666666668, 1000 / cVideoFile.FrameRate)
            cVideoFile.TotalFrames = BitConverter.ToInt32(aRetBuf, i)
            i += 4
            cVideoFile.VideoFcc = FileFormat2Fourcc(BitConverter.ToInt32(aRetBuf, i))
            i += 4
            origfcc = BitConverter.ToInt32(aRetBuf, i)
            i += 4
            Dim tPanoType As PanoramaCameraType = PanoramaCameraType.ePanoCameraNA

            ' Values of 16777216 and up carry a panorama type in the top byte. The type is kept
            ' only when it lies between 1 and NumSupported360Cameras. The low 24 bits are stored
            ' as GopSize.
            If (origfcc >= &H1000000) Then
                Dim PanoType As Integer = (origfcc And &HFF000000) >> 24
                If (PanoType > 0 AndAlso PanoType <= IPCType.NumSupported360Cameras) Then
                    tPanoType = PanoType
                End If
                origfcc = origfcc And &HFFFFFF
            End If
            cVideoFile.GopSize = origfcc

            ' Panorama fields are read only to move past them, and their values are not stored: 12
            ' bytes for FlatView2P, 8 for PanomorphCylinder and 4 for the other listed types.
            If (tPanoType <> PanoramaCameraType.ePanoCameraNA) Then
                Try
                    Select Case (tPanoType)
                        Case PanoramaCameraType.ePanoCameraFlatView2P
                            Dim pan1 As Integer = BitConverter.ToInt32(aRetBuf, i)
                            i += 4
                            Dim pan2 As Integer = BitConverter.ToInt32(aRetBuf, i)
                            i += 4
                            Dim tilt As Integer = BitConverter.ToInt32(aRetBuf, i)
                            i += 4
                        Case PanoramaCameraType.ePanoCameraPanomorphCylinder
                            Dim centerX1 As Integer = BitConverter.ToInt32(aRetBuf, i)
                            i += 4
                            Dim centerY1 As Integer = BitConverter.ToInt32(aRetBuf, i)
                            i += 4
                        Case PanoramaCameraType.ePanoCameraDualDome, _
                            PanoramaCameraType.ePanoCameraFlatView4P, _
                            PanoramaCameraType.ePanoCameraFlatView2PPlus2PlusVerticalImage, _
                            PanoramaCameraType.ePanoCameraFishEyePlus3MixReMap, _
                            PanoramaCameraType.ePanoCameraVR1X4

                            Dim tilt0 As Integer = BitConverter.ToInt32(aRetBuf, i)
                            i += 4
                            'tilt control
                    End Select

                Catch ex As Exception

                End Try
            End If

            Dim bHasAudio As Short = BitConverter.ToInt16(aRetBuf, i)
            i += 2
            ' This audio block uses its own order: channels, bits per sample, cbSize, format tag
            ' and block align as Int16; sample rate, average byte rate, total samples and duration
            ' in ms as Int32; then the delayed-frame count as Int16.
            If (bHasAudio = 1) Then
                cVideoFile.bHasAudio = True
                cVideoFile.WaveFormat.nChannels = BitConverter.ToInt16(aRetBuf, i)
                i += 2
                cVideoFile.WaveFormat.wBitsPerSample = BitConverter.ToInt16(aRetBuf, i)
                i += 2
                cVideoFile.WaveFormat.cbSize = BitConverter.ToInt16(aRetBuf, i)
                i += 2
                cVideoFile.WaveFormat.wFormatTag = BitConverter.ToInt16(aRetBuf, i)
                i += 2
                cVideoFile.WaveFormat.nBlockAlign = BitConverter.ToInt16(aRetBuf, i)
                i += 2
                cVideoFile.WaveFormat.nSamplesPerSec = BitConverter.ToInt32(aRetBuf, i)
                i += 4
                cVideoFile.WaveFormat.nAvgBytesPerSec = BitConverter.ToInt32(aRetBuf, i)
                i += 4
                cVideoFile.TotalAudioSamples = BitConverter.ToInt32(aRetBuf, i)
                i += 4
                cVideoFile.TotalDurationInMs = BitConverter.ToInt32(aRetBuf, i)
                i += 4
                cVideoFile.NumDelayedFrames = BitConverter.ToInt16(aRetBuf, i)
                i += 2
            Else
                cVideoFile.bHasAudio = False
            End If

            If (aRetBuf.Length > i) Then
                ' The remaining bytes are rounded down to whole 4-byte entries, and exactly one
                ' leftover byte equal to 1 marks a file still being recorded. For example, 13
                ' bytes left give a 12-byte table plus the recording flag. With fewer than 4 bytes
                ' left the table is empty, and GetFrameTime falls back to the frame rate.
                Dim infolen As Integer = (((aRetBuf.Length - i) >> 2) << 2)
                If (infolen + 1 = aRetBuf.Length - i AndAlso 1 = aRetBuf(i + infolen)) Then
                    cVideoFile.bIsRecording = True
                    '-- skip the Live flag but use the inxlen
                End If
                ReDim pInx(infolen - 1)
                Array.Copy(aRetBuf, i, pInx, 0, pInx.Length)
                If (pInx.Length > 8) Then
                    Try
                        Dim fileStartTime As DateTime = New DateTime(BitConverter.ToInt64(pInx, 0))
                        ' The end time is the start plus the offset at byte 4 x TotalFrames, which
                        ' GetFrameTime reads as the last frame's offset. A shorter table uses its
                        ' last entry instead.
                        Dim fileEndTime As DateTime = fileStartTime.AddMilliseconds(BitConverter.ToInt32(pInx, Math.Min(pInx.Length - 4, cVideoFile.TotalFrames << 2)))
                        cVideoFile.StartTime = fileStartTime
                        cVideoFile.EndTime = fileEndTime
                    Catch ex As Exception
                    End Try
                End If
            Else
                pInx = Nothing
            End If

            'WMV1, WMV2, WMV3, DIVX, XVID, H264, H263, HEVC, VIP4, MJPG, MJ2C, MXPG, MXPL, or MXPR
            If (Not ((cVideoFile.VideoFcc <> 827739479) AndAlso _
                (cVideoFile.VideoFcc <> 844516695) AndAlso _
                (cVideoFile.VideoFcc <> 861293911) AndAlso _
                (cVideoFile.VideoFcc <> 1482049860) AndAlso _
                (cVideoFile.VideoFcc <> 1145656920) AndAlso _
                (cVideoFile.VideoFcc <> FourCCValue.H264) AndAlso _
                (cVideoFile.VideoFcc <> 859189832) AndAlso _
                (cVideoFile.VideoFcc <> 1129727304) AndAlso _
                (cVideoFile.VideoFcc <> 877676886) AndAlso _
                (cVideoFile.VideoFcc <> FourCCValue.MJPG) AndAlso _
                (cVideoFile.VideoFcc <> 1127369293) AndAlso _
                (cVideoFile.VideoFcc <> 1196447821) AndAlso _
                (cVideoFile.VideoFcc <> 1280333901))) OrElse _
                (cVideoFile.VideoFcc = 1380997197) Then
                ' Reached when the codec equals one of the thirteen listed values or the extra
                ' value tested after OrElse. Any other codec leaves the result False.
                bRet = True
            End If
        Catch ex As Exception
            bRet = False
        End Try
        Return bRet
    End Function

    Private Function NeedUpdateDecoder(ByVal NewWidth As Integer, ByVal NewHeight As Integer) As Boolean
        ' A new decoder is needed when none exists, or when the new size differs from both the
        ' decoder's frame size and its reference size. Matching either one keeps the current
        ' decoder.
        Dim bRet As Boolean = False
        If (m_Decoder Is Nothing) Then
            bRet = True
        Else
            If (m_Decoder.FrameWidth <> NewWidth OrElse m_Decoder.FrameHeight <> NewHeight) AndAlso _
                (m_Decoder.RefWidth <> NewWidth OrElse m_Decoder.RefHeight <> NewHeight) Then
                bRet = True
            End If
        End If
        Return bRet
    End Function

    Private Function UpdateDecoder(ByVal NewWidth As Integer, ByVal NewHeight As Integer, _
                                    ByVal srcvideoFcc As FourCCValue, _
                                    ByVal dstvideoFcc As FourCCValue) As Boolean
        Dim bRet As Boolean = False
        ' Releasing first also drops the down-sampler, so GetOneRecFrame builds a new one for the
        ' new frame size.
        ReleaseProcessors()
        m_Decoder = MediaShare.GetDecoder(NewWidth, NewHeight, 24, 24, srcvideoFcc, dstvideoFcc, 1, 1, VI_Decoder.CodecsType.CODECALL, _
                                          True, False, False, HWCodecSupportConfig.HWCodecTypes.eHWCodecNone)
        If (Not m_Decoder Is Nothing) Then
            bRet = True
        End If
        Return bRet
    End Function

    Public Function GetOneRecFrame(ByRef lRecDataAddr As IntPtr, ByRef lRecDataLen As Integer, _
                                   ByRef lRecW As Integer, ByRef lRecH As Integer, ByRef lCaptureTime As DateTime, ByRef bWithAudio As Boolean) As Boolean
        ' Takes the next queued frame, decodes it and returns a pointer to an image of the target
        ' size with its capture time. In single layout it first compares the frame with the
        ' previous one. m_bNeedClipSplit is set when audio starts or stops, when two audio frames
        ' are 2000 ms or more apart, or when their rates differ by 0.3 or more or their formats
        ' differ. The returned pointer may refer to m_RGBImgROI, which the next call overwrites.
        If (m_VideoFileList Is Nothing OrElse m_VideoFileList.Count = 0) Then Return False
        Dim bRet As Boolean = False
        Dim cVideoFrameUnit As VideoFrameUnit = Nothing
        Dim bNeedUpdateDecoder As Boolean = False
        Dim ROIDataAddr As IntPtr
        Dim ROIDataLen As Integer
        Dim ROIW, ROIH As Integer
        Dim sw, sh As Integer
        Dim quality As ScalableQuality = ScalableQuality.eScalableQualityDefault
        ' Outputs start cleared, so any failed path returns a zero pointer and length.
        lRecDataAddr = IntPtr.Zero 'set defaut zero
        lRecDataLen = 0
        If (Not m_VideoFrameQueue Is Nothing AndAlso m_VideoFrameQueue.Count > 0) Then
            Try
                m_Locker.AcquireReaderLock(50)
                cVideoFrameUnit = m_VideoFrameQueue.Dequeue()
            Catch ex As Exception
            Finally
                If m_Locker.IsReaderLockHeld Then m_Locker.ReleaseReaderLock()
            End Try

            If (Not cVideoFrameUnit Is Nothing) Then
                bWithAudio = cVideoFrameUnit.gbRecordedWithAudio
                ' This method never clears the split flag; GetOneOrigFrame clears it on each call,
                ' and callers can reset it through bNeedClipSplit.
                If (m_bIsSingleLayout) Then
                    If (Not m_PrevVUnit Is Nothing) Then
                        If (Not m_PrevVUnit.gbRecordedWithAudio) AndAlso cVideoFrameUnit.gbRecordedWithAudio Then
                            m_bNeedClipSplit = True
                        ElseIf (m_PrevVUnit.gbRecordedWithAudio) AndAlso (Not cVideoFrameUnit.gbRecordedWithAudio) Then
                            m_bNeedClipSplit = True
                        ElseIf (m_PrevVUnit.gbRecordedWithAudio AndAlso cVideoFrameUnit.gbRecordedWithAudio) Then
                            Dim durationMs As Double = 0
                            If (cVideoFrameUnit.gFrameTime.Ticks > 0 AndAlso m_PrevVUnit.gFrameTime.Ticks > 0) Then
                                durationMs = Math.Abs(cVideoFrameUnit.gFrameTime.Subtract(m_PrevVUnit.gFrameTime).TotalMilliseconds)
                                ' For example, frames at 10:00:00.0 and 10:00:02.5 are 2500 ms
                                ' apart, so a split is flagged.
                                If (durationMs >= 2000) Then
                                    m_bNeedClipSplit = True
                                End If
                            End If
                            If (Not m_bNeedClipSplit) Then 'If Frame Time is ok, we still need to check FrameRate of Audio format
                                ' For example, 15 and 15.2 fps differ by 0.2, below 0.3, so there
                                ' is no split when the four format fields also match.
                                If (Not (Math.Abs(m_PrevVUnit.gfps - cVideoFrameUnit.gfps) < cDeltaFpsDiff AndAlso m_PrevVUnit.gWfx.wFormatTag = cVideoFrameUnit.gWfx.wFormatTag AndAlso _
                                        m_PrevVUnit.gWfx.nSamplesPerSec = cVideoFrameUnit.gWfx.nSamplesPerSec AndAlso m_PrevVUnit.gWfx.nChannels = cVideoFrameUnit.gWfx.nChannels) OrElse _
                                        Not (m_PrevVUnit.gWfx.nBlockAlign = cVideoFrameUnit.gWfx.nBlockAlign)) Then
                                    m_bNeedClipSplit = True
                                End If
                            End If
                        End If
                    End If
                End If
                m_PrevVUnit = cVideoFrameUnit
                ' A unit with no video bytes still becomes m_PrevVUnit. It returns True with only
                ' the capture time when it was recorded with audio, and False otherwise.
                If (0 >= cVideoFrameUnit.gOrigDataLen) Then
                    If (bWithAudio) Then
                        lCaptureTime = cVideoFrameUnit.gFrameTime
                        Return True
                    Else
                        Return False
                    End If
                End If
                bNeedUpdateDecoder = Me.NeedUpdateDecoder(cVideoFrameUnit.gWidth, cVideoFrameUnit.gHeight)
                If (bNeedUpdateDecoder) Then
                    If (Not UpdateDecoder(cVideoFrameUnit.gWidth, cVideoFrameUnit.gHeight, _
                                          cVideoFrameUnit.gVideoFcc, cVideoFrameUnit.gDstVideoFcc)) Then
                        Return bRet
                    End If
                End If
                If (Not m_Decoder Is Nothing) Then
                    quality = m_Decoder.ScaleQuality
                    If (m_Decoder.DecodingOneFrm(cVideoFrameUnit.gOrigData, cVideoFrameUnit.gOrigDataLen, lRecDataAddr, cVideoFrameUnit.gbIsKeyFrame, _
                                             lRecDataLen, ROIW, ROIH, False, quality)) Then
                        ' Rotation applies only when no panorama type is set; panorama frames are
                        ' handled by the dewarping in GetROI_Image_RGB24.
                        If (m_RotateType <> eImageTransformMethod.eImageTransformNone AndAlso m_PanoramaType = PanoramaCameraType.ePanoCameraNA) Then
                            If (m_Rotate Is Nothing) Then
                                m_Rotate = New RotateImage
                            End If
                            Dim TmpAddr As Object = lRecDataAddr
                            Dim TmpDataLen As Integer = lRecDataLen
                            Dim TmpW As Integer = ROIW
                            Dim TmpH As Integer = ROIH
                            If (Not m_Rotate.RotateImage(TmpAddr, TmpDataLen, ROIW, ROIH, m_Decoder.RecBpp, m_Decoder.RecVideoFcc, _
                                                         m_RotateType)) Then
                                lRecDataAddr = TmpAddr
                                lRecDataLen = TmpDataLen
                                ROIW = TmpW
                                ROIH = TmpH
                            End If
                        End If
                        ' sw and sh track the size after optional cropping, and GetROI_Image_RGB24
                        ' updates them by reference.
                        sw = ROIW
                        sh = ROIH
                        If (m_bROISetFlag) Then
                            If (Me.GetROI_Image_RGB24(lRecDataAddr, lRecDataLen, ROIW, ROIH, m_Decoder.RecVideoFcc, m_Decoder.RecBpp, False, _
                                                      ROIDataAddr, ROIDataLen, sw, sh)) Then
                                lRecDataAddr = ROIDataAddr
                                lRecDataLen = ROIDataLen
                            End If
                        End If
                        ' In single layout the first frame's size becomes the target, so later
                        ' frames of that size pass through without scaling.
                        If (m_bIsSingleLayout AndAlso (m_DstWidth = 0 OrElse m_DstHeight = 0)) Then
                            m_DstWidth = sw
                            m_DstHeight = sh
                        End If
                        If (sw = m_DstWidth AndAlso sh = m_DstHeight) Then
                            lRecW = sw
                            lRecH = sh
                            bRet = True
                        Else
                            ' The down-sampler is built once, for the size of the first frame that
                            ' needed scaling. It is replaced only when UpdateDecoder releases it
                            ' along with the decoder.
                            If (m_DownSampler Is Nothing) Then
                                m_DownSampler = New DownSampler(sw, sh, m_Decoder.RecVideoFcc, m_Decoder.RecBpp, m_Decoder.RecVideoFcc, m_Decoder.RecBpp, 0, 0)
                            End If
                            If (m_DownSampler.GetThumbNailImage(lRecDataAddr, lRecDataLen, m_DstWidth, m_DstHeight, _
                                                                ROIDataAddr, ROIDataLen, lRecW, lRecH, False)) Then
                                lRecDataAddr = ROIDataAddr
                                lRecDataLen = ROIDataLen
                                bRet = True
                            End If
                        End If
                        lCaptureTime = cVideoFrameUnit.gFrameTime
                    End If
                End If
            End If

        End If
        ' Set even when nothing was dequeued.
        m_bNeedUpdateNextLoadTime = True
        Return bRet
    End Function

    Public Function GetOneOrigFrame(ByRef lData() As Byte, ByRef lDataLen As Integer, _
                                  ByRef lW As Integer, ByRef lH As Integer, ByRef lCaptureTime As DateTime, _
                                  ByRef bIsKeyFrm As Boolean, ByRef lVideoFcc As FourCCValue, ByRef bWithAudio As Boolean) As Boolean
        ' Takes the next queued frame without decoding it. It hands back the unit's own byte array
        ' (the same array object), length, size, time, key-frame flag and codec. The split flag is
        ' cleared at the start of every call and then set by the same single-layout checks as
        ' GetOneRecFrame.
        If (m_VideoFileList Is Nothing OrElse m_VideoFileList.Count = 0) Then Return False
        Dim bRet As Boolean = False
        Dim cVideoFrameUnit As VideoFrameUnit = Nothing
        m_bNeedClipSplit = False
        If (Not m_VideoFrameQueue Is Nothing AndAlso m_VideoFrameQueue.Count > 0) Then
            Try
                m_Locker.AcquireReaderLock(50)
                cVideoFrameUnit = m_VideoFrameQueue.Dequeue()
                If (Not cVideoFrameUnit Is Nothing) Then
                    lData = cVideoFrameUnit.gOrigData
                    lDataLen = cVideoFrameUnit.gOrigDataLen
                    lW = cVideoFrameUnit.gWidth
                    lH = cVideoFrameUnit.gHeight
                    lCaptureTime = cVideoFrameUnit.gFrameTime
                    bIsKeyFrm = cVideoFrameUnit.gbIsKeyFrame
                    lVideoFcc = cVideoFrameUnit.gVideoFcc
                    bWithAudio = cVideoFrameUnit.gbRecordedWithAudio
                    If (m_bIsSingleLayout) Then
                        If (Not m_PrevVUnit Is Nothing) Then
                            If (Not m_PrevVUnit.gbRecordedWithAudio) AndAlso cVideoFrameUnit.gbRecordedWithAudio Then
                                m_bNeedClipSplit = True
                            ElseIf (m_PrevVUnit.gbRecordedWithAudio) AndAlso (Not cVideoFrameUnit.gbRecordedWithAudio) Then
                                m_bNeedClipSplit = True
                            ElseIf (m_PrevVUnit.gbRecordedWithAudio AndAlso cVideoFrameUnit.gbRecordedWithAudio) Then
                                Dim durationMs As Double = 0
                                If (cVideoFrameUnit.gFrameTime.Ticks > 0 AndAlso m_PrevVUnit.gFrameTime.Ticks > 0) Then
                                    durationMs = Math.Abs(cVideoFrameUnit.gFrameTime.Subtract(m_PrevVUnit.gFrameTime).TotalMilliseconds)
                                    If (durationMs >= 2000) Then
                                        m_bNeedClipSplit = True
                                    End If
                                End If
                                If (Not m_bNeedClipSplit) Then 'If Frame Time is ok, we still need to check FrameRate of Audio format
                                    If (Not (Math.Abs(m_PrevVUnit.gfps - cVideoFrameUnit.gfps) < cDeltaFpsDiff AndAlso m_PrevVUnit.gWfx.wFormatTag = cVideoFrameUnit.gWfx.wFormatTag AndAlso _
                                            m_PrevVUnit.gWfx.nSamplesPerSec = cVideoFrameUnit.gWfx.nSamplesPerSec AndAlso m_PrevVUnit.gWfx.nChannels = cVideoFrameUnit.gWfx.nChannels) OrElse _
                                            Not (m_PrevVUnit.gWfx.nBlockAlign = cVideoFrameUnit.gWfx.nBlockAlign)) Then
                                        m_bNeedClipSplit = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    m_PrevVUnit = cVideoFrameUnit
                    bRet = True
                End If
            Catch ex As Exception
            Finally
                If m_Locker.IsReaderLockHeld Then m_Locker.ReleaseReaderLock()
            End Try
        End If
        m_bNeedUpdateNextLoadTime = True
        Return bRet
    End Function

    ''' <summary>
    ''' The previous unit returned by either frame reader, used as the reference for split checks.
    ''' </summary>
    Dim m_PrevVUnit As VideoFrameUnit = Nothing
    Public Function GetNextLoadFrameTime(ByRef nTime As DateTime, ByRef bNoMoreFrames As Boolean) As Boolean
        ' Reports the time of the next frame to hand out. With an empty queue it returns False,
        ' and sets bNoMoreFrames only once the clip has ended, so callers can tell waiting for
        ' data apart from the end. After a frame has been read it peeks at the head of the queue;
        ' otherwise it repeats the last known time.
        If (m_VideoFileList Is Nothing OrElse m_VideoFileList.Count = 0) Then
            bNoMoreFrames = True
            Return False
        End If
        Dim bRet As Boolean = False
        bNoMoreFrames = False
        If (m_VideoFrameQueue Is Nothing OrElse m_VideoFrameQueue.Count = 0) Then
            If (m_bReachEndOfClip) Then
                bNoMoreFrames = True
            End If
            Return bRet
        End If
        Dim cVideoFrameUnit As VideoFrameUnit = Nothing
        If (m_bNeedUpdateNextLoadTime) Then
            Try
                m_Locker.AcquireReaderLock(50)
                cVideoFrameUnit = m_VideoFrameQueue.Peek()
            Catch ex As Exception
            Finally
                If m_Locker.IsReaderLockHeld Then m_Locker.ReleaseReaderLock()
            End Try
            If (Not cVideoFrameUnit Is Nothing) Then
                m_NextLoadTime = cVideoFrameUnit.gFrameTime
            End If
        End If
        nTime = m_NextLoadTime
        bRet = True
        Return bRet
    End Function

    Public Function GetNextLoadAudioSampleTime(ByRef nTime As DateTime, ByRef bNoMoreSamples As Boolean) As Boolean
        ' An empty audio queue reports bNoMoreSamples True only once the clip has ended.
        If (m_AudioSampleQueue Is Nothing OrElse m_AudioSampleQueue.Count = 0) Then
            bNoMoreSamples = m_bReachEndOfClip
            Return False
        End If
        Dim bRet As Boolean = False
        bNoMoreSamples = False
        If (m_AudioSampleQueue Is Nothing OrElse m_AudioSampleQueue.Count = 0) Then
            If (m_bReachEndOfClip) Then
                bNoMoreSamples = True
            End If
            Return bRet
        End If
        ' Peeks at the head of the audio queue without removing it. If the peek fails, nTime is
        ' left unchanged and True is still returned.
        Dim cSample As AudioSample = Nothing
        Try
            m_Locker.AcquireReaderLock(50)
            cSample = m_AudioSampleQueue.Peek()
        Catch ex As Exception
        Finally
            If m_Locker.IsReaderLockHeld Then m_Locker.ReleaseReaderLock()
        End Try
        If (Not cSample Is Nothing) Then
            nTime = cSample.StartTime
        End If
        bRet = True
        Return bRet
    End Function

    Public Function GetOneAudioSample(ByRef lAS As AudioSample) As Boolean
        ' An empty queue returns False without touching lAS. Otherwise lAS is set to Nothing first
        ' and then replaced by the dequeued sample.
        If (m_AudioSampleQueue Is Nothing OrElse m_AudioSampleQueue.Count = 0) Then
            Return False
        End If
        Dim bRet As Boolean = False
        lAS = Nothing
        If (Not m_AudioSampleQueue Is Nothing AndAlso m_AudioSampleQueue.Count > 0) Then
            Try
                m_Locker.AcquireReaderLock(50)
                lAS = CType(m_AudioSampleQueue.Dequeue(), AudioSample)
                If (Not lAS Is Nothing) Then
                    bRet = True
                End If
            Catch ex As Exception
            Finally
                If m_Locker.IsReaderLockHeld Then m_Locker.ReleaseReaderLock()
            End Try
        End If
        Return bRet
    End Function

    Private Sub ReleaseProcessors()
        ' Each processor is set to Nothing even when its Close throws, so the next frame creates
        ' fresh ones.
        If (Not m_DownSampler Is Nothing) Then
            Try
                m_DownSampler.Close()
            Catch ex As Exception

            Finally
                m_DownSampler = Nothing
            End Try
        End If

        If (Not m_Decoder Is Nothing) Then
            Try
                m_Decoder.Close()
            Catch ex As Exception

            Finally
                m_Decoder = Nothing
            End Try
        End If
    End Sub

    Public Sub Close()
        ' Afterwards the file list and queues are Nothing, so the frame and audio readers and
        ' loaders return at their first checks.
        ReleaseProcessors()

        If (Not m_VideoFileList Is Nothing) Then
            m_VideoFileList.Clear()
            m_VideoFileList = Nothing
        End If
        If (Not m_VideoFrameQueue Is Nothing) Then
            m_VideoFrameQueue.Clear()
            m_VideoFrameQueue = Nothing
        End If
        If (Not m_AudioSampleQueue Is Nothing) Then
            m_AudioSampleQueue.Clear()
            m_AudioSampleQueue = Nothing
        End If

        If (Not m_GDWOVCH Is Nothing) Then
            m_GDWOVCH.Close()
            m_GDWOVCH = Nothing
        End If

        If (IntPtr.Zero <> m_RGBImgROI) Then
            Try
                ' Freed with FreeCoTaskMem to match the AllocCoTaskMem in CheckRGBImgROI.
                Marshal.FreeCoTaskMem(m_RGBImgROI)
            Catch ex As Exception
            Finally
                m_RGBImgROI = IntPtr.Zero
                m_RGBImgROISize = 0
            End Try
        End If
        If (Not m_Rotate Is Nothing) Then
            Try
                m_Rotate.Close()
            Catch ex As Exception
            Finally
                m_Rotate = Nothing
            End Try
        End If
    End Sub

#Region "Adding ROI supporting for 16:9 Dewarping"

    ''' <summary>
    ''' The region is kept as fractions of the frame: start x, start y, width and height, each
    ''' relative to the image size.
    ''' </summary>
    Private m_bROISetFlag As Boolean = False
    Private m_nsx As Double
    Private m_nsy As Double
    Private m_nw As Double
    Private m_nh As Double
    Private m_GDWOVCH As GenDeWarpOneViewClipHandler = Nothing
    Private m_RGBImgROI As IntPtr = IntPtr.Zero
    Private m_RGBImgROISize As Integer = 0
    Private m_bEnableAudio As Boolean = False
    Private b1st As Boolean = True

    ''' <summary>
    ''' Largest frame-rate difference still treated as the same rate, both for clip splits and for
    ''' m_bExcludeInxFileInExe.
    ''' </summary>
    Private cDeltaFpsDiff As Double = 0.3

    Public ReadOnly Property bROISetFlag() As Boolean
        Get
            Return m_bROISetFlag
        End Get
    End Property

    Public Sub SetROI(ByVal nsx As Double, ByVal nsy As Double, ByVal nw As Double, ByVal nh As Double)
        ' The full frame (0, 0, 1, 1) is ignored, so the flag stays off. Negative starts become 0,
        ' and once the flag is set nothing in this class clears it.
        If ((0.0 = nsx) AndAlso (0.0 = nsy) AndAlso (1.0 = nw) AndAlso (1.0 = nh)) Then Return
        m_nsx = Math.Max(0.0, nsx)
        m_nsy = Math.Max(0.0, nsy)
        m_nw = nw
        m_nh = nh
        m_bROISetFlag = True
    End Sub

    ''' <summary>
    ''' Converts the fractional region to pixels on 16-pixel boundaries and trims width and height
    ''' to stay inside the image. For 1920 x 1080 with 0.25, 0.1, 0.5, 0.5: x 480 becomes 464, y 108
    ''' becomes 96, width 960 stays 960 and height 540 becomes 544. The full frame returns at once,
    ''' leaving the outputs untouched.
    ''' </summary>
    Private Sub AdjustROI(ByVal nsx As Double, ByVal nsy As Double, ByVal nw As Double, ByVal nh As Double, ByVal SrcWidth As Integer, ByVal SrcHeight As Integer, _
                          ByRef asx As Integer, ByRef asy As Integer, ByRef aw As Integer, ByRef ah As Integer)
        If ((0.0 = nsx) AndAlso (0.0 = nsy) AndAlso (1.0 = nw) AndAlso (1.0 = nh)) Then Return
        nsx = Math.Max(0.0, nsx)
        nsy = Math.Max(0.0, nsy)

        '---adjust the sx,sy,w, and h
        Dim sx As Integer = CInt(SrcWidth * nsx)
        sx = Math.Max(0, (sx - 8) >> 4 << 4)
        Dim sy As Integer = CInt(SrcHeight * nsy)
        sy = Math.Max(0, (sy - 8) >> 4 << 4)
        Dim w As Integer = CInt(SrcWidth * nw)
        w = (w + 8) >> 4 << 4
        If ((sx + w) > SrcWidth) Then
            w = SrcWidth - sx
        End If
        Dim h As Integer = CInt(SrcHeight * nh)
        h = (h + 8) >> 4 << 4
        If ((sy + h) > SrcHeight) Then
            h = SrcHeight - sy
        End If
        asx = sx
        asy = sy
        aw = w
        ah = h
    End Sub

    ''' <summary>
    ''' Keeps one reusable unmanaged buffer of at least cROISize bytes, freeing and reallocating it
    ''' only when a larger size is needed. For example, a 500 KB request after a 1 MB one reuses the
    ''' buffer.
    ''' </summary>
    Private Sub CheckRGBImgROI(ByVal cROISize As Integer)
        If (cROISize <= 0) Then Return
        If (IntPtr.Zero <> m_RGBImgROI) Then
            If (m_RGBImgROISize > 0 AndAlso m_RGBImgROISize < cROISize) Then
                Try
                    Marshal.FreeCoTaskMem(m_RGBImgROI)
                Catch ex As Exception
                Finally
                    m_RGBImgROI = IntPtr.Zero
                    m_RGBImgROISize = 0
                End Try
            End If
        End If
        If (IntPtr.Zero = m_RGBImgROI) Then
            m_RGBImgROISize = cROISize
            If (m_RGBImgROISize > 0) Then
                m_RGBImgROI = Marshal.AllocCoTaskMem(m_RGBImgROISize)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Optionally dewarps the decoded frame, then copies the adjusted region row by row into
    ''' m_RGBImgROI. Rows are taken as width x 3 bytes with no padding, so the source must be packed
    ''' 24-bit pixels. The output points at m_RGBImgROI and is overwritten by the next call. The
    ''' full frame without flipping returns the source unchanged.
    ''' </summary>
    Private Function GetROI_Image_RGB24(ByRef SrcData As IntPtr, ByRef SrcDataLen As Integer, ByVal SrcWidth As Integer, ByVal SrcHeight As Integer, ByVal SrcVideoFcc As FourCCValue, ByVal SrcBpp As Short, ByVal bflip As Boolean, _
                                        ByRef DstData As IntPtr, ByRef DstDataLen As Integer, ByRef DstWidth As Integer, ByRef DstHeight As Integer) As Boolean
        Dim bRet As Boolean = False
        If (IntPtr.Zero = SrcData OrElse 0 >= SrcDataLen) Then
            Return False
        ElseIf ((0.0 = m_nsx) AndAlso (0.0 = m_nsy) AndAlso (1.0 = m_nw) AndAlso (1.0 = m_nh) AndAlso (bflip = False)) Then
            DstData = SrcData
            DstDataLen = SrcDataLen
            DstWidth = SrcWidth
            DstHeight = SrcHeight
            Return True
        End If
        Dim SrcDataIntl As IntPtr = IntPtr.Zero
        Dim SrcDataLenIntl As Integer = 0
        Dim SrcVideoFccIntl As FourCCValue = SrcVideoFcc
        Dim SrcBppIntl As Short = SrcBpp
        Dim SrcWidthIntl As Integer = SrcWidth
        Dim SrcHeightIntl As Integer = SrcHeight

        ' The working image starts as the source, so without dewarping the crop is taken from the
        ' decoded frame. When dewarping runs, its output and size feed the crop instead.
        SrcDataIntl = SrcData
        SrcDataLenIntl = SrcDataLen

        If (m_bDewarpParamSetFlag) Then
            ' The handler is created once, with the panorama settings current at first use; later
            ' calls pass only the view angles and zoom.
            If (m_GDWOVCH Is Nothing) Then
                m_GDWOVCH = New GenDeWarpOneViewClipHandler(m_PanoramaType, m_CamPosition, m_iViewSelected, m_DownSampleRatio, m_External360Ctrl, m_OutputQuality, _
                            m_CamRPLIndex, m_CenterX, m_CenterY, m_Radius)
                If (m_PanoramaType = PanoramaCameraType.ePanoFisheyeSourceCamH264Box) Then
                    m_GDWOVCH.SetH264Ifrm(m_H264Ifrm, m_H264IfrmLen)
                End If
            End If
            If (Not m_GDWOVCH Is Nothing) Then
                Select Case (m_PanoramaType)
                    Case PanoramaCameraType.ePanoCameraDualDome, PanoramaCameraType.ePanoCameraVR1X4
                        bRet = m_GDWOVCH.GetDeWarpImageFromYPRZ(SrcData, SrcDataLen, SrcWidth, SrcHeight, SrcVideoFcc, SrcBpp, m_Yaw, m_Pitch, m_Roll, m_Zoom, SrcDataIntl, SrcDataLenIntl, SrcWidthIntl, SrcHeightIntl, SrcVideoFccIntl, SrcBppIntl)
                    Case Else
                        bRet = m_GDWOVCH.GetDeWarpImageFromPTZ(SrcData, SrcDataLen, SrcWidth, SrcHeight, SrcVideoFcc, SrcBpp, m_Pan, m_Tilt, m_Zoom, SrcDataIntl, SrcDataLenIntl, SrcWidthIntl, SrcHeightIntl, SrcVideoFccIntl, SrcBppIntl)
                End Select
            End If
        End If

        Dim sx As Integer, sy As Integer, w As Integer, h As Integer
        AdjustROI(m_nsx, m_nsy, m_nw, m_nh, SrcWidthIntl, SrcHeightIntl, sx, sy, w, h)

        Dim SrcStride As Integer = SrcWidthIntl * 3
        Dim DstStride As Integer = w * 3
        Dim srcAddr, dstAddr As IntPtr
        Dim srcRowIndex As Integer = sy
        ' Flipped copies start at row height minus sy, clamped to the last row, and walk upward.
        ' For height 1080 and sy 96, the first row copied is 984.
        If (bflip) Then
            srcRowIndex = Math.Max(0, Math.Min(SrcHeightIntl - 1, SrcHeightIntl - sy))
        End If

        '-- init out parameters
        DstData = Nothing
        DstDataLen = 0
        DstWidth = 0
        DstHeight = 0

        ' The cropped byte count, e.g. 960 x 3 x 544 for the AdjustROI example.
        Dim CopyLen As Integer = DstStride * h
        CheckRGBImgROI(CopyLen)
        Try
            Dim i As Integer
            If (Not bflip) Then
                ' Each pass advances the destination by one cropped row and the source by one full
                ' source row.
                srcAddr = New IntPtr((SrcDataIntl.ToInt64() + (srcRowIndex * SrcStride) + (sx * 3)))
                dstAddr = m_RGBImgROI
                For i = 0 To h - 1
                    VI.CopyMemory(dstAddr, srcAddr, DstStride)
                    dstAddr = New IntPtr((dstAddr.ToInt64() + DstStride))
                    srcAddr = New IntPtr((srcAddr.ToInt64() + SrcStride))
                Next
            Else
                srcAddr = New IntPtr((SrcDataIntl.ToInt64() + (srcRowIndex * SrcStride) + (sx * 3)))
                dstAddr = m_RGBImgROI
                For i = 0 To h - 1
                    VI.CopyMemory(dstAddr, srcAddr, DstStride)
                    dstAddr = New IntPtr((dstAddr.ToInt64() + DstStride))
                    srcAddr = New IntPtr((srcAddr.ToInt64() - SrcStride))
                Next
            End If
            DstData = m_RGBImgROI
            DstDataLen = CopyLen
            DstWidth = w
            DstHeight = h
            bRet = True
        Catch
        End Try
        Return bRet
    End Function

#End Region

    Public Function CurAudioWaveFormat(ByRef lCurWFX As WAVEFORMATEX) As Boolean
        ' Reports the wave format of the file most recently opened by LoadData. That file can be
        ' ahead of the frame last handed out, because the queue still holds frames from earlier
        ' loads. Returns False when no file is open or it has no audio.
        Dim bRet As Boolean = False
        If (Not m_cVideoFile Is Nothing AndAlso m_cVideoFile.bHasAudio) Then
            lCurWFX = m_cVideoFile.WaveFormat
            bRet = True
        End If
        Return bRet
    End Function
End Class
