' Holds one camera's connection settings, fixed at construction, and turns client PTZ requests
' into command headers sent to the camera's server. The constructor stores the settings, resolves
' a host name to an address once, and derives the PTZ and 360 flags from the camera type and two
' inputs it does not keep. Only members marked DataMember are part of the serialized contract, so
' the account name, password, port and streaming details are not. ProcessPtzRequest maps a
' PtzRequest value to a command, finds the server's first network profile in CacheManager.Servers,
' and hands off to one of the PTZ_ senders. GetCameraPresets does the same lookup for a request
' whose reply is read back. An optional automatic stop is sent from a separate thread after a
' delay.
Imports System.Runtime.Serialization
Imports System.Text
Imports Elvivex

<DataContract()>
Public Class Camera

    ''' <summary>
    ''' Each setting below is set by the constructor; afterwards only _ServerID and
    ''' _CameraVideoStreamingMode can change, through their property setters.
    ''' </summary>
    Private _AccountPassword As String = String.Empty
    Private _AccountUserName As String = String.Empty
    Private _CameraID As Integer = 0
    Private _CameraName As String = String.Empty
    Private _CameraNumber As Integer = 0
    Private _FrameRate As Double = 5.0
    Private _IPAddress As String = String.Empty
    Private _Port As Integer = 0
    Private _ServerID As Integer = 0

    Private _StreamFromServer As Boolean = False
    Private _Type As String = String.Empty
    Private _IsPtz As Boolean = False
    Private _Is360 As Boolean = False
    Private _UrlPattern As String = String.Empty
    Private _RtpPort As Integer = 0
    Private _UseCameraMD As Boolean = False
    ''' <summary>
    ''' Kept as an Integer and handed out as eImageTransformMethod by the ImageTransform property on
    ''' each read.
    ''' </summary>
    Private _ImageTransform As Integer
    Private _RecordingPath As String
    Private _CameraVideoStreamingMode As [LIB].MediaShare.FourCCValue
    Private _DisplayOrder As Integer

    'PTZ Threading
    Private _ParamThreadStart As System.Threading.ParameterizedThreadStart
    ''' <summary>
    ''' Hold only the most recent automatic-stop thread; each new request replaces them while an
    ''' earlier thread keeps running to completion.
    ''' </summary>
    Private _PtzThread As System.Threading.Thread
    ''' <summary>
    ''' Delay in milliseconds before SendPTZStop sends the automatic stop, so a pan started now is
    ''' stopped about 500 ms later.
    ''' </summary>
    Private Const PTZ_CMD_TIMEOUT As Integer = 500

    Sub New(ByVal cameraID As Integer, ByVal cameraName As String, ByVal cameraNumber As Integer,
                   ByVal frameRate As Double, ByVal ipAddress As String, ByVal port As Integer,
            ByVal serverID As Integer, ByVal streamFromServer As Boolean,
            ByVal cameraType As String, ByVal accountName As String,
            ByVal accountPassword As String, ByVal vsPtzPort As Integer,
            ByVal MultiBroadCastIP As String, ByVal urlPattern As String,
            ByVal rtpPort As Integer, ByVal useCameraMD As Boolean,
            ByVal imageTransform As Integer, ByVal recordingPath As String,
            ByVal IPCameraVideoStreamingMode As [LIB].MediaShare.FourCCValue, ByVal displayOrder As Integer)
        _AccountPassword = accountPassword
        _AccountUserName = accountName
        _CameraID = cameraID
        _CameraName = cameraName
        _CameraNumber = cameraNumber
        _FrameRate = frameRate
        ' ipAddress must not be Nothing, because IsValidIP trims it. A host name is resolved once,
        ' here. If the lookup fails, the raw text is stored unchanged, as is empty or blank text.
        If IsValidIP(ipAddress) OrElse ipAddress.Trim = String.Empty Then
            _IPAddress = ipAddress
        Else
            _IPAddress = ResolveDnsName(ipAddress)
        End If
        _Port = port
        _ServerID = serverID
        _StreamFromServer = streamFromServer
        _Type = cameraType
        _UrlPattern = urlPattern
        _RtpPort = rtpPort
        _UseCameraMD = useCameraMD
        _ImageTransform = imageTransform
        _RecordingPath = recordingPath
        _CameraVideoStreamingMode = IPCameraVideoStreamingMode
        ' IsPtz needs both a PTZ-capable camera type and a vsPtzPort other than -1. Neither
        ' vsPtzPort nor MultiBroadCastIP is stored; they only feed these two flags.
        Dim ipcm = [LIB].IPCType.GetIPCType(_Type)
        _IsPtz = ipcm.IsPTZ AndAlso vsPtzPort <> -1
        _Is360 = [LIB].Camera.IsPanomorphCameraEx(MultiBroadCastIP)
        _DisplayOrder = displayOrder
    End Sub
#Region "Properties"
    ''' <summary>
    ''' Assigning ID has no effect because the setter drops the value, as do the setters of Name,
    ''' IPAddress, CameraType, DataType, Is360 and IsPtz.
    ''' </summary>
    <DataMember()>
    Public Property ID() As Integer
        Get
            Return _CameraID
        End Get
        Set(value As Integer)
        End Set
    End Property

    <DataMember()>
    Public Property Name() As String
        Get
            Return _CameraName
        End Get
        Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' Like the other properties without DataMember, CameraNumber is left out when the object is
    ''' serialized.
    ''' </summary>
    Public ReadOnly Property CameraNumber() As Integer
        Get
            Return _CameraNumber
        End Get
    End Property

    Public ReadOnly Property FrameRate() As Double
        Get
            Return _FrameRate
        End Get
    End Property
    <DataMember()>
    Public Property IPAddress() As String
        Get
            Return _IPAddress
        End Get
        Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' Password and UserName return the camera account credentials given to the constructor;
    ''' neither carries DataMember, so serialization leaves them out.
    ''' </summary>
    Public ReadOnly Property Password() As String
        Get
            Return _AccountPassword
        End Get
    End Property


    Public ReadOnly Property Port() As Integer
        Get
            Return _Port
        End Get
    End Property
    ''' <summary>
    ''' One of two settings that can change after construction; ProcessPtzRequest and
    ''' GetCameraPresets use its current value as the key into CacheManager.Servers.
    ''' </summary>
    <DataMember()>
    Public Property ServerID As Integer
        Get
            Return _ServerID
        End Get
        Set(value As Integer)
            _ServerID = value
        End Set
    End Property

    ReadOnly Property StreamFromServer As Boolean
        Get
            Return _StreamFromServer
        End Get
    End Property
    Public ReadOnly Property UserName() As String
        Get
            Return _AccountUserName
        End Get
    End Property
    <DataMember()>
    Public Property CameraType() As String
        Get
            Return _Type
        End Get
        Set(value As String)
        End Set
    End Property
    ''' <summary>
    ''' Always the fixed tag "c", while Door returns "d" from its own DataType; incoming values are
    ''' ignored.
    ''' </summary>
    <DataMember()>
    Public Property DataType() As String
        Get
            Return "c"
        End Get
        Set(value As String)

        End Set
    End Property

    ReadOnly Property UrlPattern As String
        Get
            Return _UrlPattern
        End Get
    End Property
    ReadOnly Property RtpPort As Integer
        Get
            Return _RtpPort
        End Get
    End Property
    ReadOnly Property UseCameraMD As Boolean
        Get
            Return _UseCameraMD
        End Get
    End Property
    ReadOnly Property ImageTransform As [LIB].VITypes.eImageTransformMethod
        Get
            Return _ImageTransform
        End Get
    End Property

    Public Property CameraVideoStreamingMode As [LIB].MediaShare.FourCCValue
        Get
            Return _CameraVideoStreamingMode
        End Get
        Set(value As [LIB].MediaShare.FourCCValue)
            _CameraVideoStreamingMode = value
        End Set
    End Property
    ''' <summary>
    ''' Computed once in the constructor from MultiBroadCastIP and never recalculated.
    ''' </summary>
    <DataMember()>
    Public Property Is360 As Boolean
        Get
            Return _Is360
        End Get
        Set(value As Boolean)
        End Set
    End Property
    ''' <summary>
    ''' Reflects the type and vsPtzPort at construction. ProcessPtzRequest does not read it and
    ''' checks the camera type again instead, so a camera built with vsPtzPort -1 still accepts
    ''' commands there.
    ''' </summary>
    <DataMember()>
    Public Property IsPtz As Boolean
        Get
            Return _IsPtz
        End Get
        Set(value As Boolean)
        End Set
    End Property
#End Region
#Region "Checking IP"
    ''' <summary>
    ''' Trims URL and looks it up through DNS, keeping only the first entry of AddressList, which
    ''' may be an IPv6 address. A name with several addresses maps to whichever the resolver lists
    ''' first. Any failure, such as an unknown name, returns URL as passed, untrimmed. The
    ''' constructor waits until the lookup finishes.
    ''' </summary>
    Private Function ResolveDnsName(ByVal URL As String) As String
        Dim finalIP As String
        Dim ipAddr As String = URL.Trim
        Try
            Dim ipHost As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(ipAddr)
            finalIP = ipHost.AddressList(0).ToString()
        Catch ex As Exception
            finalIP = URL
        End Try
        Return finalIP

    End Function

    ''' <summary>
    ''' Tries dotted IPv4 text against the pattern first, then falls back to IPAddress.TryParse; the
    ''' constructor resolves a name only when both reject the text.
    ''' </summary>
    Private Function IsValidIP(ByVal address As String) As Boolean
        ' Empty or whitespace-only input counts as not an address.
        If address.Trim = String.Empty Then Return False

        Dim exp_IP As String = "^([1-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])(\.([0-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])){3}$"
        Dim rx_IP As New System.Text.RegularExpressions.Regex(exp_IP)
        Dim bIsCorrect As Boolean = False
        bIsCorrect = rx_IP.IsMatch(address)
        If bIsCorrect = False Then
            Try
                Dim objIP As System.Net.IPAddress = Nothing
                bIsCorrect = System.Net.IPAddress.TryParse(address, objIP)
            Catch ex As Exception
            End Try
        End If
        Return bIsCorrect
    End Function
#End Region
#Region "PTZ Functions"
    ''' <summary>
    ''' Values are grouped by range. 1 to 9 form a 3x3 direction grid with 5 in the center, 10 and
    ''' 11 zoom, the 20s focus, the 30s shutter, 40 recalls a preset, the 50s cycle presets, and 200
    ''' and up are stop forms of the movements. LoadPresets (0) has no branch in ProcessPtzRequest,
    ''' so it sends nothing.
    ''' </summary>
    Public Enum PtzRequest
        PtzCommand_LoadPresets = 0
        PtzCommand_UpperLeft = 1
        PtzCommand_TiltUp = 2
        PtzCommand_UpperRight = 3
        PtzCommand_PanLeft = 4
        PtzCommand_Stop = 5
        PtzCommand_PanRight = 6
        PtzCommand_LowerLeft = 7
        PtzCommand_TiltDown = 8
        PtzCommand_LowerRight = 9
        PtzCommand_ZoomIn = 10
        PtzCommand_ZoomOut = 11

        PtzCommand_FocusNear = 20
        PtzCommand_FocusFar = 21
        PtzCommand_ShutterOpen = 30
        PtzCommand_ShutterClose = 31
        PtzCommand_Preset = 40
        PtzCommand_Cycle_Stop = 50
        PtzCommand_Cycle_Slow = 51
        PtzCommand_Cycle_Med = 52
        PtzCommand_Cycle_Fast = 53

        PtzCommand_TiltUpStop = 200
        PtzCommand_TiltDownStop = 201
        PtzCommand_PanLeftStop = 202
        PtzCommand_PanRightStop = 203
        PtzCommand_LeftUpStop = 205
        PtzCommand_RightUpStop = 206
        PtzCommand_DownLeftStop = 207
        PtzCommand_DownRightStop = 208
        PtzCommand_ZoomInStop = 220
        PtzCommand_ZoomOutStop = 221
    End Enum

    ''' <summary>
    ''' Returns False only when the camera type is not PTZ; otherwise it returns True whether or not
    ''' anything was sent or delivered, so LoadPresets also returns True. ServerID must be a key of
    ''' CacheManager.Servers, because the dictionary indexer throws for a missing key. The server's
    ''' NetworkProfiles(0) supplies the address and command port for every send.
    ''' </summary>
    Public Function ProcessPtzRequest(ByVal userName As String, ByVal password As String, ByVal ptzRequest As PtzRequest, Optional ByVal presetID As String = Nothing, Optional ByVal presetName As String = Nothing, Optional ByVal params As String = Nothing, Optional ByVal ptzSpeed As Integer = 50, Optional ByVal IsAutomaticStop As Boolean = False) As Boolean
        Dim servers As Concurrent.ConcurrentDictionary(Of Integer, Server) = CacheManager.Servers
        ' Checks the type afresh from CameraType on each call rather than reading IsPtz.
        Dim ipcm = [LIB].IPCType.GetIPCType(CameraType)
        If Not ipcm.IsPTZ Then Return False
        Dim ptzCmd As String = String.Empty
        Select Case ptzRequest
            Case PtzRequest.PtzCommand_UpperLeft
                ptzCmd = "cmdLeftUp"
            Case PtzRequest.PtzCommand_TiltUp
                ptzCmd = "cmdTiltUp"
            Case PtzRequest.PtzCommand_UpperRight
                ptzCmd = "cmdRightUp"

            Case PtzRequest.PtzCommand_PanLeft
                ptzCmd = "cmdPanLeft"
            ' The Stop request sends the home command, not a stop command.
            Case PtzRequest.PtzCommand_Stop
                ptzCmd = "cmdHome"
            Case PtzRequest.PtzCommand_PanRight
                ptzCmd = "cmdPanRight"

            Case PtzRequest.PtzCommand_LowerLeft
                ptzCmd = "cmdDownLeft"
            Case PtzRequest.PtzCommand_TiltDown
                ptzCmd = "cmdTiltDown"
            Case PtzRequest.PtzCommand_LowerRight
                ptzCmd = "cmdDownRight"

            Case PtzRequest.PtzCommand_ZoomIn
                ptzCmd = "cmdZoomIn"
            Case PtzRequest.PtzCommand_ZoomOut
                ptzCmd = "cmdZoomOut"
            Case PtzRequest.PtzCommand_FocusNear
                ptzCmd = "cmdFocusNear"
            Case PtzRequest.PtzCommand_FocusFar
                ptzCmd = "cmdFocusFar"
            Case PtzRequest.PtzCommand_ShutterOpen
                ptzCmd = "cmdShutterOpen"
            Case PtzRequest.PtzCommand_ShutterClose
                ptzCmd = "cmdShutterClose"

            Case PtzRequest.PtzCommand_PanLeftStop
                ptzCmd = "cmdPanLeftStop"
            Case PtzRequest.PtzCommand_PanRightStop
                ptzCmd = "cmdPanRightStop"
            Case PtzRequest.PtzCommand_TiltDownStop
                ptzCmd = "cmdTiltDownStop"
            Case PtzRequest.PtzCommand_TiltUpStop
                ptzCmd = "cmdTiltUpStop"
            Case PtzRequest.PtzCommand_LeftUpStop
                ptzCmd = "cmdLeftUpStop"
            Case PtzRequest.PtzCommand_RightUpStop
                ptzCmd = "cmdRightUpStop"
            Case PtzRequest.PtzCommand_DownLeftStop
                ptzCmd = "cmdDownLeftStop"
            Case PtzRequest.PtzCommand_DownRightStop
                ptzCmd = "cmdDownRightStop"

            ' Preset and cycle requests go to their own senders and leave ptzCmd empty, so the
            ' PTZ_Action call and the automatic stop below are skipped for them.
            Case PtzRequest.PtzCommand_Preset
                PTZ_GoToPreset(servers(ServerID).NetworkProfiles(0).IPAddress, servers(ServerID).NetworkProfiles(0).CommandPort, ID, userName, password, presetID, presetName)
            Case PtzRequest.PtzCommand_Cycle_Stop
                PTZ_StopCycle(servers(ServerID).NetworkProfiles(0).IPAddress, servers(ServerID).NetworkProfiles(0).CommandPort, ID, userName, password)

            ' The three cycle requests differ only in the speed they pass, 10, 50 or 90; params
            ' carries the preset list through unchanged.
            Case PtzRequest.PtzCommand_Cycle_Slow
                PTZ_CyclePreset(servers(ServerID).NetworkProfiles(0).IPAddress, servers(ServerID).NetworkProfiles(0).CommandPort, ID, userName, password, params, 10)

            Case PtzRequest.PtzCommand_Cycle_Med
                PTZ_CyclePreset(servers(ServerID).NetworkProfiles(0).IPAddress, servers(ServerID).NetworkProfiles(0).CommandPort, ID, userName, password, params, 50)

            Case PtzRequest.PtzCommand_Cycle_Fast
                PTZ_CyclePreset(servers(ServerID).NetworkProfiles(0).IPAddress, servers(ServerID).NetworkProfiles(0).CommandPort, ID, userName, password, params, 90)

            Case PtzRequest.PtzCommand_ZoomInStop
                ptzCmd = "cmdZoomInStop"
            Case PtzRequest.PtzCommand_ZoomOutStop
                ptzCmd = "cmdZoomOutStop"
        End Select

        If ptzCmd <> String.Empty Then
            ' ptzSpeed is 50 when the caller omits it.
            PTZ_Action(servers(ServerID).NetworkProfiles(0).IPAddress, servers(ServerID).NetworkProfiles(0).CommandPort, ID, userName, password, ptzCmd, ptzSpeed)
        End If

        Dim ptzCmdStop As String = String.Empty
        If IsAutomaticStop Then
            ' The lowercase suffix test keeps stop commands from gaining a second suffix:
            ' "cmdPanLeft" becomes "cmdPanLeftStop", while "cmdPanLeftStop" sends no follow-up.
            If ptzCmd <> String.Empty AndAlso Not ptzCmd.ToLower.EndsWith("stop") Then
                ptzCmdStop = ptzCmd & "Stop"

                ' The thread procedure takes a single Object, so everything the delayed send needs
                ' is packed into one _PtzCommand, built from the server entry as it is now.
                Dim stopCommand As New _PtzCommand(servers(ServerID).NetworkProfiles(0).IPAddress, servers(ServerID).NetworkProfiles(0).CommandPort, ID, userName, password, ptzCmdStop)
                _ParamThreadStart = New System.Threading.ParameterizedThreadStart(AddressOf SendPTZStop)
                _PtzThread = New System.Threading.Thread(_ParamThreadStart)
                ' Start returns at once, so this method returns True before the stop is sent
                ' PTZ_CMD_TIMEOUT ms later from the new thread.
                _PtzThread.Start(stopCommand)

            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds the reply text by hand. Example for camera 7 with presets {1:"Gate", 2:"Lobby"}:
    ''' {cid:"7",ptz_msg:"ok",keys : ["1","2"],vals : ["Gate","Lobby"]}. Keys are unquoted, and
    ''' a backslash or double quote in the message or a value is escaped. With no presets the
    ''' result is {cid:"7",ptz_msg:"ok",}. presets must not be Nothing.
    ''' </summary>
    Public Function JsonFormatPtzResponse(ByVal ptzMessage As String, ByVal presets As Dictionary(Of Integer, String)) As String
        Dim returnStr As New StringBuilder
        returnStr.Append("{")
        returnStr.Append("cid:""" & ID.ToString & """,")
        returnStr.Append("ptz_msg:""" & ptzMessage.Replace("\", "\\").Replace("""", "\""") & """,")
        Dim presetIDs As New StringBuilder
        Dim presetValues As New StringBuilder

        ' Keys and values are written in the dictionary's enumeration order, so position n in keys
        ' pairs with position n in vals. A preset name of Nothing throws at pair.Value.ToString.
        For Each pair As KeyValuePair(Of Integer, String) In presets
            Dim strkey As String = pair.Key.ToString
            Dim strvalue As String = pair.Value.ToString
            presetIDs.Append("""" & strkey & """" & ",")
            presetValues.Append("""" & strvalue.Replace("\", "\\").Replace("""", "\""") & """" & ",")
        Next pair
        Dim strKeys As String
        Dim strVals As String
        If presets.Count > 0 Then
            ' Remove drops the trailing comma the loop added after the last entry; the Count > 0
            ' guard matters, because Remove at index -1 on an empty builder string would throw.
            strKeys = "keys : [" & presetIDs.ToString.Remove(presetIDs.ToString.Length - 1, 1) & "]" & ","
            strVals = "vals : [" & presetValues.ToString.Remove(presetValues.ToString.Length - 1, 1) & "]"
            returnStr.Append(strKeys)
            returnStr.Append(strVals)
        End If

        returnStr.Append("}")
        Return returnStr.ToString
    End Function

    ''' <summary>
    ''' Returns one PtzPreset per preset the server reports, with the numeric preset ID turned into
    ''' text. A Nothing, unreadable or non-ArrayList reply gives an empty list rather than Nothing,
    ''' but a ServerID missing from the cache throws at the lookup.
    ''' </summary>
    Public Function GetCameraPresets(ByVal userName As String, ByVal password As String) As List(Of PtzPreset)
        Dim Presetlst = New List(Of PtzPreset)()

        Dim serverIP As String = CacheManager.Servers(ServerID).NetworkProfiles(0).IPAddress
        Dim commandPort As Integer = CacheManager.Servers(ServerID).NetworkProfiles(0).CommandPort

        ' Each ArrayList element is cast to IPCPreset as the loop reads it, so an element of any
        ' other type throws.
        For Each p As [LIB].IPCPreset In PTZ_GetPresets(serverIP, commandPort, ID, userName, password)
            Presetlst.Add(New PtzPreset(CStr(p.PresetID), p.PresetName))
        Next
        Return Presetlst
    End Function


    ''' <summary>
    ''' Sends a GetPresets header and reads the reply bytes, which must deserialize to exactly
    ''' ArrayList; a subclass or any other type is dropped.
    ''' </summary>
    Private Function PTZ_GetPresets(sServerIP As String, iCommandPort As Integer, CameraID As Integer, sUserName As String, sPassword As String) As ArrayList
        Dim reply As Object
        Dim iCmdHeaderBytes As Byte() = Nothing
        Dim header As New [LIB].CommonCMDHeader()
        Dim presets As ArrayList = Nothing
        header.IntParameter1 = CameraID
        header.StrParameter1 = "GetPresets"
        header.StrParameter2 = "0"
        iCmdHeaderBytes = [LIB].VI.SetRequestHeaderObj([LIB].VITypes.ClientType.VICLIENT_IN, [LIB].VITypes.CommandCodes.CMD_TYPE_PTZ_COMMAND, sUserName, sPassword, 0, header)
        ' This call sits outside the Try, so its exceptions reach the caller; only deserialization
        ' errors are caught.
        Dim cmdServerBytes As Byte() = [LIB].VI.GetRemoteRequest(sServerIP, iCmdHeaderBytes, iCommandPort)
        Try
            If cmdServerBytes IsNot Nothing Then
                reply = [LIB].VISerialization.DeserializeObject(cmdServerBytes, 0, cmdServerBytes.Length)
                If reply.GetType() Is GetType(ArrayList) Then
                    presets = DirectCast(reply, ArrayList)
                End If
            End If
        Catch ex As Exception
            presets = New ArrayList()
        End Try

        ' Ensures a non-Nothing result when the reply is Nothing or of another type, so callers
        ' can loop over it without a check.
        If presets Is Nothing Then
            presets = New ArrayList()
        End If
        Return presets
    End Function

    ''' <summary>
    ''' Recalls a preset by sending both its ID and its name, with a fixed speed of 50; no reply is
    ''' read.
    ''' </summary>
    Private Sub PTZ_GoToPreset(sServerIP As String, iCommandPort As Integer, CameraID As Integer, sUserName As String, sPassword As String, sPresetID As String, sPresetName As String)
        Dim ptzheader As New [LIB].CommonCMDHeader()
        ptzheader.IntParameter1 = CameraID
        ptzheader.IntParameter2 = 50
        ptzheader.StrParameter1 = "RecallPreset"
        ptzheader.StrParameter2 = sPresetID
        ptzheader.StrParameter3 = sPresetName

        Dim ptzRequestHeader As Byte() = [LIB].VI.SetRequestHeaderObj([LIB].VITypes.ClientType.VICLIENT_IN, [LIB].VITypes.CommandCodes.CMD_TYPE_PTZ_COMMAND, sUserName, sPassword, 0, ptzheader)

        [LIB].VI.SendRemoteRequest(sServerIP, ptzRequestHeader, iCommandPort)
    End Sub

    ''' <summary>
    ''' Starts a preset tour. Speed arrives from ProcessPtzRequest as 10, 50 or 90, and
    ''' sPresetIDList is forwarded as given.
    ''' </summary>
    Private Sub PTZ_CyclePreset(sServerIP As String, iCommandPort As Integer, CameraID As Integer, sUserName As String, sPassword As String, sPresetIDList As String, Speed As Integer)
        Dim ptzheader As New [LIB].CommonCMDHeader()
        ptzheader.IntParameter1 = CameraID
        ptzheader.IntParameter2 = Speed
        ptzheader.IntParameter3 = 0
        ptzheader.StrParameter1 = "PTZCYCLE"
        ptzheader.StrParameter2 = sPresetIDList
        ptzheader.StrParameter3 = "5000"

        Dim ptzRequestHeader As Byte() = [LIB].VI.SetRequestHeaderObj([LIB].VITypes.ClientType.VICLIENT_IN, [LIB].VITypes.CommandCodes.CMD_TYPE_PTZ_COMMAND, sUserName, sPassword, 0, ptzheader)

        [LIB].VI.SendRemoteRequest(sServerIP, ptzRequestHeader, iCommandPort)
    End Sub

    ''' <summary>
    ''' Sends only the camera ID and the command name; the other header fields keep their defaults.
    ''' </summary>
    Private Sub PTZ_StopCycle(sServerIP As String, iCommandPort As Integer, CameraID As Integer, sUserName As String, sPassword As String)
        Dim ptzheader As New [LIB].CommonCMDHeader()
        ptzheader.IntParameter1 = CameraID
        ptzheader.StrParameter1 = "StopPTZCycle"

        Dim ptzRequestHeader As Byte() = [LIB].VI.SetRequestHeaderObj([LIB].VITypes.ClientType.VICLIENT_IN, [LIB].VITypes.CommandCodes.CMD_TYPE_PTZ_COMMAND, sUserName, sPassword, 0, ptzheader)

        [LIB].VI.SendRemoteRequest(sServerIP, ptzRequestHeader, iCommandPort)
    End Sub

    ''' <summary>
    ''' Shared sender for every named command from ProcessPtzRequest and for the delayed stop. speed
    ''' is the caller's ptzSpeed for direct commands and 20 for the automatic stop.
    ''' </summary>
    Private Sub PTZ_Action(sServerIP As String, iCommandPort As Integer, CameraID As Integer, sUserName As String, sPassword As String, strCommand As String, speed As Integer)
        Dim ptzheader As New [LIB].CommonCMDHeader()
        ptzheader.IntParameter1 = CameraID
        ptzheader.IntParameter2 = speed
        ptzheader.StrParameter1 = "PTZAction"
        ptzheader.StrParameter2 = strCommand

        Dim ptzRequestHeader As Byte() = [LIB].VI.SetRequestHeaderObj([LIB].VITypes.ClientType.VICLIENT_IN, [LIB].VITypes.CommandCodes.CMD_TYPE_PTZ_COMMAND, sUserName, sPassword, 0, ptzheader)

        [LIB].VI.SendRemoteRequest(sServerIP, ptzRequestHeader, iCommandPort)
    End Sub

    ''' <summary>
    ''' Carries the server address, port, credentials and command to SendPTZStop across the thread
    ''' start. The values are copied at request time, so a later change to ServerID does not
    ''' redirect a stop already scheduled.
    ''' </summary>
    Friend Class _PtzCommand
        Public IPAddress As String
        Public CommandPort As Integer
        Public CameraID As Integer
        Public UserName As String
        Public UserPassword As String
        Public Command As String

        Public Sub New(ByVal serverIP As String, ByVal cmdPort As Integer, ByVal camID As Integer, ByVal userName As String, ByVal password As String, ByVal cmd As String)
            Me.IPAddress = serverIP
            Me.CommandPort = cmdPort
            Me.CameraID = camID
            Me.UserName = userName
            Me.UserPassword = password
            Me.Command = cmd
        End Sub
    End Class

    ''' <summary>
    ''' Runs on its own thread: it waits PTZ_CMD_TIMEOUT ms, then sends the stop at speed 20. Every
    ''' exception, including a failed cast, is swallowed, because an exception left unhandled on a
    ''' worker thread would end the process.
    ''' </summary>
    Private Sub SendPTZStop(ByVal ptzCmd As Object)
        Try
            Dim stopCommand As _PtzCommand = DirectCast(ptzCmd, _PtzCommand)
            System.Threading.Thread.Sleep(PTZ_CMD_TIMEOUT)


            PTZ_Action(stopCommand.IPAddress, stopCommand.CommandPort, stopCommand.CameraID, stopCommand.UserName, stopCommand.UserPassword, stopCommand.Command, 20)
        Catch ex As Exception

        End Try
    End Sub
#End Region
End Class
