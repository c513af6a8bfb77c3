' Stand-in for the external video library: minimal forms of the types the clip code names only
' on branches the service never takes (layout display windows, watermarks and logos, regions of
' interest, 360/panorama dewarping, rotation, file-end checksums). They compile; the operations
' refuse with NotSupportedException.

Partial Public Class IPCType
    Public Const NumSupported360Cameras As Integer = 9

    Public Enum PanoramaCameraType
        NONE = 0
        ePanoCameraNA = 0
        ePanoCameraFishEye = 1
        ePanoCameraPanomorph = 2
        ePanoCameraFlatView2P = 3
        ePanoCameraPanomorphCylinder = 4
        ePanoCameraDualDome = 5
        ePanoCameraFlatView4P = 6
        ePanoFisheyeSourceCamH264Box = 7
        ePanoCameraFlatView2PPlus2PlusVerticalImage = 8
        ePanoCameraFishEyePlus3MixReMap = 9
        ePanoCameraVR1X4 = 10
    End Enum

    Public Enum CameraOrientation
        CAMERA_CEILING = 0
        CAMERA_WALL = 1
        CAMERA_FLOOR = 2
    End Enum
End Class

''' <summary>A region of a frame in 0..1 coordinates.</summary>
Public Class NormalizedRect
    Public s_x, s_y, width, height As Double
End Class

Public Class VI360CtrlBase
End Class

Public Class MediaStreamingTrace
End Class

''' <summary>Per-camera 360 view parameters.</summary>
Public Class Unit360CamParam
    Public PanoramaType As IPCType.PanoramaCameraType
    Public CamPosition As IPCType.CameraOrientation
    Public iViewSelected, OutputQuality, DownSampleRatio, CamRPLIndex, CenterX, CenterY, Radius, H264IfrmLen As Integer
    Public pan, tilt, zoom, yaw, pitch, roll As Double
    Public External360Ctrl As VI360CtrlBase
    Public H264Ifrm As Byte()
End Class

Public Class DispWindow
    Public DisplayLeft, DisplayTop, DisplayWidth, DisplayHeight As Integer

    Public Sub New(ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer)
        Throw New NotSupportedException("Layout display windows are not part of this stand-in.")
    End Sub

    Public Sub DrawNew(ByVal layoutID As Integer, ByVal slot As Integer, ByVal height As Integer, ByVal width As Integer, ByVal bKeepAspect As Boolean, ByVal aspect As Double)
    End Sub

    Public Sub Close()
    End Sub
End Class

Public Class LogoBurner
    Public Sub Close()
    End Sub
End Class

Public Class CameraTitleWatermark
    Public Enum WatermarkPosition
        TopLeft = 0
    End Enum

    Public Sub New(ByVal width As Integer, ByVal height As Integer, ByVal fcc As Integer, ByVal bpp As Integer, ByVal title As String,
                   ByVal position As WatermarkPosition, ByVal color As System.Drawing.Color, ByVal bTime As Boolean, ByVal bTopDown As Boolean)
        Throw New NotSupportedException("Watermarks are not part of this stand-in.")
    End Sub

    Public Function BurnTitle(ByVal image As Object, ByVal time As DateTime, ByVal width As Integer, ByVal height As Integer, ByVal bTopDown As Boolean) As Boolean
        Return False
    End Function

    Public Sub Close()
    End Sub
End Class

Public Class GenDeWarpOneViewClipHandler
    Public Sub New(ByVal panoramaType As IPCType.PanoramaCameraType, ByVal position As IPCType.CameraOrientation, ByVal view As Integer, ByVal downSample As Integer,
                   ByVal ctrl As VI360CtrlBase, ByVal quality As Integer, ByVal rplIndex As Integer, ByVal centerX As Integer, ByVal centerY As Integer, ByVal radius As Integer)
        Throw New NotSupportedException("Dewarping is not part of this stand-in.")
    End Sub

    Public Sub SetH264Ifrm(ByVal frame As Byte(), ByVal frameLen As Integer)
    End Sub

    Public Function GetDeWarpImageFromPTZ(ByVal src As IntPtr, ByVal srcLen As Integer, ByVal w As Integer, ByVal h As Integer, ByVal fcc As Integer, ByVal bpp As Short,
                                          ByVal pan As Double, ByVal tilt As Double, ByVal zoom As Double, ByRef dst As IntPtr, ByRef dstLen As Integer,
                                          ByRef dstW As Integer, ByRef dstH As Integer, ByRef dstFcc As Integer, ByRef dstBpp As Short) As Boolean
        Return False
    End Function

    Public Function GetDeWarpImageFromYPRZ(ByVal src As IntPtr, ByVal srcLen As Integer, ByVal w As Integer, ByVal h As Integer, ByVal fcc As Integer, ByVal bpp As Short,
                                           ByVal yaw As Double, ByVal pitch As Double, ByVal roll As Double, ByVal zoom As Double, ByRef dst As IntPtr, ByRef dstLen As Integer,
                                           ByRef dstW As Integer, ByRef dstH As Integer, ByRef dstFcc As Integer, ByRef dstBpp As Short) As Boolean
        Return False
    End Function

    Public Sub Close()
    End Sub
End Class

Public Class RotateImage
    Public Sub New()
        Throw New NotSupportedException("Rotation is not part of this stand-in.")
    End Sub

    Public Function RotateImage(ByRef image As Object, ByRef imageLen As Integer, ByRef w As Integer, ByRef h As Integer, ByVal bpp As Short, ByVal fcc As Integer,
                                ByVal method As Integer) As Boolean
        Return False
    End Function

    Public Sub Close()
    End Sub
End Class

Partial Public Module VI
    Public Sub BurnAVICheckSum(ByVal fileName As String)
        Throw New NotSupportedException("File-end checksums are not part of this stand-in.")
    End Sub
End Module
