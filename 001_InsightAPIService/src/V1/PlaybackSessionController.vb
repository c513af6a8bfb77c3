Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.InteropServices
Imports System.Web.Http
Imports TokenAuth

Namespace V1
''' <summary>
''' Playback sessions: one play position per camera, set by GoToPlaybackTime and stepped by
''' GetNextImage, which answers the recorded frame at that position from the camera's recording
''' server as a JPEG followed by a 16-byte trailer (the frame time as little-endian UInt32 unix
''' seconds, then 12 zero bytes).
''' </summary>
<RoutePrefix("api/v1/PlaybackSession")>
Public Class PlaybackSessionController
    Inherits ApiController

    Private Shared ReadOnly _Positions As New ConcurrentDictionary(Of Integer, DateTime)

    ' POST api/v1/PlaybackSession/{id}/GoToPlaybackTime?playDateTime=&token=
    <Route("{id:int}/GoToPlaybackTime")>
    <HttpPost()>
    Public Function GoToPlaybackTime(id As Integer, <FromUri()> playDateTime As Long, <FromUri()> token As String) As HttpResponseMessage
        AuthorizePlayback(id, token)
        _Positions(id) = Utilities.GetDateFromUnixTime(playDateTime)
        Return New HttpResponseMessage(HttpStatusCode.OK)
    End Function

    ' GET api/v1/PlaybackSession/{id}/GetNextImage?direction=Forward|Backward&currentStepScale=&token=
    <Route("{id:int}/GetNextImage")>
    <HttpGet()>
    Public Function GetNextImage(id As Integer, <FromUri()> direction As String, <FromUri()> currentStepScale As Integer, <FromUri()> token As String) As HttpResponseMessage
        Dim user As User = AuthorizePlayback(id, token)
        Dim camera As Camera = CacheManager.Cameras(id)
        Dim profile As NetworkProfile = CacheManager.Servers(camera.ServerID).NetworkProfiles(0)
        Dim position As DateTime = _Positions.GetOrAdd(id, Date.Now)

        Dim frameTime As DateTime
        Dim jpeg As Byte() = GetFrameAtOrBefore(id, profile.IPAddress, profile.CommandPort, user, position, frameTime)
        If jpeg Is Nothing Then
            Return New HttpResponseMessage(HttpStatusCode.NotFound) With {.ReasonPhrase = "No recorded video at the play position."}
        End If

        Dim stepSeconds As Double = currentStepScale / camera.FrameRate
        _Positions(id) = frameTime.AddSeconds(If(String.Equals(direction, "Backward", StringComparison.OrdinalIgnoreCase), -stepSeconds, stepSeconds))

        Dim body(jpeg.Length + 15) As Byte
        jpeg.CopyTo(body, 0)
        BitConverter.GetBytes(CUInt(Utilities.GetUnixTime(frameTime))).CopyTo(body, jpeg.Length)
        Dim response As New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New ByteArrayContent(body)}
        response.Content.Headers.ContentType = New MediaTypeHeaderValue("image/jpeg")
        Return response
    End Function

    ''' <summary>The token's user, when it may play back this camera; otherwise the HTTP error the other camera routes give.</summary>
    Private Shared Function AuthorizePlayback(id As Integer, token As String) As User
        ExceptionHandler.ThrowExceptionOnInvalidCameraID(id)
        ExceptionHandler.ThrowExceptionOnInvalidToken(UserToken.Decrypt(token))
        Dim user As User = SecurityHandler.FastAuthenticate(token)
        ExceptionHandler.ThrowExceptionOnInvalidCredentials(user)
        ExceptionHandler.ThrowExceptionOnNoPlaybackPermission(id, user)
        Return user
    End Function

    ''' <summary>
    ''' Loads the two seconds of recorded video up to the position through ClipLoader and returns
    ''' the last decoded frame at or before it as JPEG, or Nothing when there is none.
    ''' </summary>
    Private Shared Function GetFrameAtOrBefore(cameraID As Integer, serverAddress As String, serverPort As Integer, user As User, position As DateTime, ByRef frameTime As DateTime) As Byte()
        Dim loader As New ClipLoader(cameraID, serverAddress, serverPort, user.UserName, user.Password, user.SessionID, Nothing, 0, position.AddSeconds(-2), position.AddMilliseconds(1), 0, 0)
        loader.bIsSingleLayout = True
        Dim jpeg As Byte() = Nothing
        Try
            Dim done As Boolean
            Do
                If loader.bNeedLoadData() Then loader.LoadData()
                done = loader.bReachEndOfClip
                Dim addr As IntPtr, length, width, height As Integer, captureTime As DateTime, withAudio As Boolean
                While loader.GetOneRecFrame(addr, length, width, height, captureTime, withAudio)
                    If captureTime > position Then
                        done = True
                        Exit While
                    End If
                    If addr <> IntPtr.Zero Then
                        jpeg = EncodeJpeg(addr, width, height)
                        frameTime = captureTime
                    End If
                End While
            Loop Until done
        Finally
            loader.Close()
        End Try
        Return jpeg
    End Function

    ''' <summary>Encodes a bottom-up BGR24 frame, as the decoder gives it, as JPEG.</summary>
    Private Shared Function EncodeJpeg(addr As IntPtr, width As Integer, height As Integer) As Byte()
        Dim stride As Integer = width * 3
        Dim row(stride - 1) As Byte
        Using bmp As New Bitmap(width, height, PixelFormat.Format24bppRgb), ms As New MemoryStream()
            Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)
            For y As Integer = 0 To height - 1
                Marshal.Copy(IntPtr.Add(addr, (height - 1 - y) * stride), row, 0, stride)
                Marshal.Copy(row, 0, IntPtr.Add(data.Scan0, y * data.Stride), stride)
            Next
            bmp.UnlockBits(data)
            bmp.Save(ms, ImageFormat.Jpeg)
            Return ms.ToArray()
        End Using
    End Function

End Class
End Namespace
