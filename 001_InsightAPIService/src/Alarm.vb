' Holds one alarm's identifiers, frame numbers and times as a WCF data contract whose values are
' fixed when it is built. Only the constructor writes the backing fields. Every serialized
' property returns its field, and its setter ignores the value it is given. The setter exists for
' the serializer, but a deserialized instance therefore keeps default values. The alarm type is
' stored, but it is neither exposed nor serialized.
Imports System.Runtime.Serialization
Imports Elvivex.LIB

''' <summary>
''' Data container for Alarm information.
''' </summary>
<DataContract()>
Public Class Alarm


    ''' <summary>
    ''' Assigning AlarmID, or any other property here, has no effect; a different value needs a new
    ''' instance.
    ''' </summary>
    <DataMember()>
    Public Property AlarmID As Int32
        Get
            Return _AlarmID
        End Get
        Set(ByVal value As Int32)
            'DO NOTHING
        End Set
    End Property
    Dim _AlarmID As Int32


    <DataMember()>
    Public Property FileID As Int32
        Get
            Return _FileID
        End Get
        Set(ByVal value As Int32)
            'DO NOTHING
        End Set
    End Property
    Dim _FileID As Int32


    <DataMember()>
    Public Property ServerID As Int32
        Get
            Return _ServerID
        End Get
        Set(ByVal value As Int32)
            'DO NOTHING
        End Set
    End Property
    Dim _ServerID As Int32

    <DataMember()>
    Public Property CameraID As Int32
        Get
            Return _CameraID
        End Get
        Set(ByVal value As Int32)
            'DO NOTHING
        End Set
    End Property
    Dim _CameraID As Int32

    ''' <summary>
    ''' Set only by the constructor; with no property and no DataMember it never appears in
    ''' serialized output.
    ''' </summary>
    Dim _AlarmType As Int32

    <DataMember()>
    Public Property StartFrame As Int32
        Get
            Return _StartFrame
        End Get
        Set(ByVal value As Int32)
            'DO NOTHING
        End Set
    End Property
    Dim _StartFrame As Int32

    <DataMember()>
    Public Property KeyFrame As Int32
        Get
            Return _KeyFrame
        End Get
        Set(ByVal value As Int32)
            'DO NOTHING
        End Set
    End Property
    Dim _KeyFrame As Int32

    <DataMember()>
    Public Property EndFrame As Int32
        Get
            Return _EndFrame
        End Get
        Set(ByVal value As Int32)
            'DO NOTHING
        End Set
    End Property
    Dim _EndFrame As Int32

    <DataMember()>
    Public Property StartTime As Date
        Get
            Return _StartTime
        End Get
        Set(ByVal value As Date)
            'DO NOTHING
        End Set
    End Property
    Dim _StartTime As Date

    <DataMember()>
    Public Property KeyTime As Date
        Get
            Return _KeyTime
        End Get
        Set(ByVal value As Date)
            'DO NOTHING
        End Set
    End Property
    Dim _KeyTime As Date

    <DataMember()>
    Public Property EndTime As Date
        Get
            Return _EndTime
        End Get
        Set(ByVal value As Date)
            'DO NOTHING
        End Set
    End Property
    Dim _EndTime As Date


    ''' <summary>
    ''' Parameters come in a different order from the properties: camera before server, and the
    ''' three times before the three frames. Positional callers must follow this list, e.g. New
    ''' Alarm(1, 2, 3, 4, ...) sets CameraID to 3 and ServerID to 4.
    ''' </summary>
    Public Sub New(
                alarmID As Int32,
                fileID As Int32,
                cameraID As Int32,
                serverID As Int32,
                alarmType As Int32,
                startTime As Date,
                keyTime As Date,
                endTime As Date,
                startFrame As Int32,
                keyFrame As Int32,
                endFrame As Int32)


        _AlarmID = alarmID
        _FileID = fileID
        _CameraID = cameraID
        _ServerID = serverID
        _AlarmType = alarmType

        _StartFrame = startFrame
        _KeyFrame = keyFrame
        _EndFrame = endFrame

        _StartTime = startTime
        _KeyTime = keyTime
        _EndTime = endTime
    End Sub


End Class
