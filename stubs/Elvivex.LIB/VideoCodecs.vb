' Stand-in for the external video library: the decoder (JPEG to bottom-up BGR24 with
' System.Drawing), the down-sampler, the codec/format lookups of MediaShare and VI.CopyMemory.

Partial Public Class MediaShare
    ''' <summary>Container/codec kind of a recorded or written file.</summary>
    Public Enum FileFormat
        Unknown = 0
        MJPG = 2
        H264 = 9
    End Enum

    Public Enum FileTypeFormat
        AVI = 0
        MP4 = 3
    End Enum

    Public Enum AudioFormatTag
        None = 0
        PCM = 1
    End Enum

    Public Enum ScalableQuality
        eScalableQualityDefault = 0
    End Enum

    ''' <summary>The FourCC of a recorded file's format (0 when it has none).</summary>
    Public Shared Function FileFormat2Fourcc(ByVal format As Integer) As Integer
        Select Case format
            Case FileFormat.MJPG : Return FourCCValue.MJPG
            Case FileFormat.H264 : Return FourCCValue.H264
        End Select
        Return 0
    End Function

    ''' <summary>The file format that carries video of the given FourCC.</summary>
    Public Shared Function GetVideoFormat(ByVal fcc As Integer, ByVal reserved As Integer) As FileFormat
        Select Case fcc
            Case FourCCValue.MJPG : Return FileFormat.MJPG
            Case FourCCValue.H264 : Return FileFormat.H264
        End Select
        Return FileFormat.Unknown
    End Function

    Public Shared Function GetDecoder(ByVal refWidth As Integer, ByVal refHeight As Integer, ByVal srcBpp As Integer, ByVal dstBpp As Integer,
                                      ByVal srcFcc As Integer, ByVal dstFcc As Integer, ByVal numThreads As Integer, ByVal numBuffers As Integer,
                                      ByVal codecs As VI_Decoder.CodecsType, ByVal bScalable As Boolean, ByVal bDeinterlace As Boolean,
                                      ByVal bLowDelay As Boolean, ByVal hwCodec As HWCodecSupportConfig.HWCodecTypes) As VI_Decoder
        Return New VI_Decoder(refWidth, refHeight, dstBpp, dstFcc)
    End Function
End Class

Public Class HWCodecSupportConfig
    Public Enum HWCodecTypes
        eHWCodecNone = 0
    End Enum
End Class

''' <summary>Decodes compressed frames (JPEG and the other still formats GDI+ reads) to BGR24.</summary>
Public Class VI_Decoder
    Public Enum CodecsType
        CODECALL = 0
    End Enum

    Public ReadOnly RefWidth As Integer
    Public ReadOnly RefHeight As Integer
    Public FrameWidth As Integer
    Public FrameHeight As Integer
    Public ReadOnly RecBpp As Short
    Public ReadOnly RecVideoFcc As Integer
    Public ScaleQuality As MediaShare.ScalableQuality = MediaShare.ScalableQuality.eScalableQualityDefault
    Private m_Out As IntPtr = IntPtr.Zero
    Private m_OutSize As Integer

    Public Sub New(ByVal refWidth As Integer, ByVal refHeight As Integer, ByVal bpp As Integer, ByVal dstFcc As Integer)
        Me.RefWidth = refWidth
        Me.RefHeight = refHeight
        FrameWidth = refWidth
        FrameHeight = refHeight
        RecBpp = CShort(bpp)
        RecVideoFcc = dstFcc
    End Sub

    ''' <summary>
    ''' Decodes one frame into this decoder's buffer (valid until the next call or Close): packed
    ''' BGR24 rows, bottom row first unless bTopDown.
    ''' </summary>
    Public Function DecodingOneFrm(ByVal data As Byte(), ByVal dataLen As Integer, ByRef outAddr As IntPtr, ByVal bKeyFrame As Boolean,
                                   ByRef outLen As Integer, ByRef width As Integer, ByRef height As Integer, ByVal bTopDown As Boolean,
                                   ByVal quality As MediaShare.ScalableQuality) As Boolean
        Try
            Using ms As New MemoryStream(data, 0, dataLen), bmp As New System.Drawing.Bitmap(ms)
                Dim w As Integer = bmp.Width, h As Integer = bmp.Height, stride As Integer = w * 3
                If m_OutSize < stride * h Then
                    Close()
                    m_OutSize = stride * h
                    m_Out = Runtime.InteropServices.Marshal.AllocCoTaskMem(m_OutSize)
                End If
                Dim bd = bmp.LockBits(New System.Drawing.Rectangle(0, 0, w, h), System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
                Try
                    For y As Integer = 0 To h - 1
                        Dim srcRow As Integer = If(bTopDown, y, h - 1 - y)
                        VI.CopyMemory(New IntPtr(m_Out.ToInt64 + y * stride), New IntPtr(bd.Scan0.ToInt64 + srcRow * bd.Stride), stride)
                    Next
                Finally
                    bmp.UnlockBits(bd)
                End Try
                FrameWidth = w
                FrameHeight = h
                width = w
                height = h
                outAddr = m_Out
                outLen = stride * h
                Return True
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Close()
        If m_Out <> IntPtr.Zero Then Runtime.InteropServices.Marshal.FreeCoTaskMem(m_Out)
        m_Out = IntPtr.Zero
        m_OutSize = 0
    End Sub
End Class

''' <summary>Scales packed 24-bit frames (nearest pixel); row order is kept.</summary>
Public Class DownSampler
    Private ReadOnly m_SrcW, m_SrcH, m_SrcPitch As Integer
    Private ReadOnly m_DstPitch As Integer
    Private m_Out As IntPtr = IntPtr.Zero
    Private m_OutSize As Integer

    ''' <param name="srcPitch">Bytes per source row; 0 for packed rows.</param>
    ''' <param name="dstPitch">Bytes per output row; 0 for packed rows.</param>
    Public Sub New(ByVal srcW As Integer, ByVal srcH As Integer, ByVal srcFcc As Integer, ByVal srcBpp As Integer,
                   ByVal dstFcc As Integer, ByVal dstBpp As Integer, ByVal srcPitch As Integer, ByVal dstPitch As Integer)
        m_SrcW = srcW
        m_SrcH = srcH
        m_SrcPitch = If(srcPitch > 0, srcPitch, srcW * 3)
        m_DstPitch = dstPitch
    End Sub

    Public Function GetThumbNailImage(ByVal src As IntPtr, ByVal srcLen As Integer, ByVal dstW As Integer, ByVal dstH As Integer,
                                      ByRef outAddr As IntPtr, ByRef outLen As Integer, ByRef outW As Integer, ByRef outH As Integer,
                                      ByVal bFlip As Boolean) As Boolean
        If src = IntPtr.Zero OrElse dstW <= 0 OrElse dstH <= 0 OrElse srcLen < m_SrcPitch * m_SrcH Then Return False
        Dim s(m_SrcPitch * m_SrcH - 1) As Byte
        Runtime.InteropServices.Marshal.Copy(src, s, 0, s.Length)
        Dim pitch As Integer = If(m_DstPitch > 0, m_DstPitch, dstW * 3)
        Dim d(pitch * dstH - 1) As Byte
        For y As Integer = 0 To dstH - 1
            Dim sy As Integer = (y * m_SrcH) \ dstH
            If bFlip Then sy = m_SrcH - 1 - sy
            For x As Integer = 0 To dstW - 1
                Array.Copy(s, sy * m_SrcPitch + ((x * m_SrcW) \ dstW) * 3, d, y * pitch + x * 3, 3)
            Next
        Next
        If m_OutSize < d.Length Then
            Close()
            m_OutSize = d.Length
            m_Out = Runtime.InteropServices.Marshal.AllocCoTaskMem(m_OutSize)
        End If
        Runtime.InteropServices.Marshal.Copy(d, 0, m_Out, d.Length)
        outAddr = m_Out
        outLen = d.Length
        outW = dstW
        outH = dstH
        Return True
    End Function

    Public Sub Close()
        If m_Out <> IntPtr.Zero Then Runtime.InteropServices.Marshal.FreeCoTaskMem(m_Out)
        m_Out = IntPtr.Zero
        m_OutSize = 0
    End Sub
End Class

Partial Public Module VI
    <ThreadStatic> Private t_CopyBuf As Byte()

    ''' <summary>Copies len bytes of unmanaged memory from src to dst.</summary>
    Public Sub CopyMemory(ByVal dst As IntPtr, ByVal src As IntPtr, ByVal len As Integer)
        If len <= 0 Then Return
        If t_CopyBuf Is Nothing OrElse t_CopyBuf.Length < len Then t_CopyBuf = New Byte(len - 1) {}
        Runtime.InteropServices.Marshal.Copy(src, t_CopyBuf, 0, len)
        Runtime.InteropServices.Marshal.Copy(t_CopyBuf, 0, dst, len)
    End Sub

    ''' <summary>Appends one line to a log file.</summary>
    Public Sub SaveToLog(ByVal message As String, ByVal fileName As String)
        File.AppendAllText(fileName, message & Environment.NewLine)
    End Sub
End Module
