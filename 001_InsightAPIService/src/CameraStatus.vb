Imports System.Runtime.Serialization
Imports Elvivex
''' <summary>
''' Read-only view of a HealthCamera for clients. Every property reads the wrapped status. The
''' setters exist only for the data contract and discard incoming values.
''' </summary>
<DataContract()>
Public Class CameraStatus

    ''' <summary>
    ''' The only state in the class; each getter reads a member of this object when it runs, and
    ''' nothing in the class assigns it after construction.
    ''' </summary>
    Private _Status As Elvivex.LIB.HealthCamera

    ''' <summary>
    ''' Leaves _Status as Nothing, so reading any property of such an instance throws
    ''' NullReferenceException.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' A Nothing argument is stored without a check, so the failure appears at the first property
    ''' read, usually during serialization, not here.
    ''' </summary>
    Sub New(ByVal status As [LIB].HealthCamera)
        _Status = status
    End Sub

    ''' <summary>
    ''' With no Name given, the property name is the serialized name. DataContractSerializer builds
    ''' instances without running a constructor, and these setters discard values, so a deserialized
    ''' CameraStatus has _Status Nothing and its getters throw.
    ''' </summary>
    <DataMember()>
    Public Property VideoFormat() As String
        Get
            ' The serialized name VideoFormat carries the HealthCamera FourCC value unchanged.
            Return _Status.FourCC
        End Get
        Set(value As String)

        End Set
    End Property


    ''' <summary>
    ''' Serialized as IsDisabled, although the source member is named Disabled.
    ''' </summary>
    <DataMember()>
    Public Property IsDisabled() As Boolean
        Get
            Return _Status.Disabled
        End Get
        Set(value As Boolean)

        End Set
    End Property

    <DataMember()>
    Public Property CameraName() As String
        Get
            Return _Status.CameraName
        End Get
        Set(value As String)

        End Set
    End Property

    <DataMember()>
    Public Property FrameRate() As Double
        Get
            Return _Status.FrameRate
        End Get
        Set(value As Double)

        End Set
    End Property

    ''' <summary>
    ''' Passed through with no unit conversion; whatever unit HealthCamera uses is what clients
    ''' receive.
    ''' </summary>
    <DataMember()>
    Public Property NetworkBandwidth() As Double
        Get
            Return _Status.NetworkBandwidth
        End Get
        Set(value As Double)

        End Set
    End Property

    ''' <summary>
    ''' Height and width are separate members, so a client rebuilds the resolution from both.
    ''' </summary>
    <DataMember()>
    Public Property FrameHeight() As Integer
        Get
            Return _Status.FrameHeight
        End Get
        Set(value As Integer)

        End Set
    End Property

    <DataMember()>
    Public Property FrameWidth() As Integer
        Get
            Return _Status.FrameWidth
        End Get
        Set(value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' The four SecondStream members map to the Second-prefixed members of HealthCamera, with
    ''' Stream added only to the serialized names.
    ''' </summary>
    <DataMember()>
    Public Property SecondStreamBandwidth() As Double
        Get
            Return _Status.SecondBandwidth
        End Get
        Set(value As Double)

        End Set
    End Property

    <DataMember()>
    Public Property SecondStreamFrameRate() As Double
        Get
            Return _Status.SecondFrameRate
        End Get
        Set(value As Double)

        End Set
    End Property

    <DataMember()>
    Public Property SecondStreamFrameHeight() As Integer
        Get
            Return _Status.SecondFrameHeight
        End Get
        Set(value As Integer)

        End Set
    End Property

    <DataMember()>
    Public Property SecondStreamFrameWidth() As Integer
        Get
            Return _Status.SecondFrameWidth
        End Get
        Set(value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Receiving and writing are reported as separate flags, each with its own timestamp in
    ''' LastRecievedTime and LastWrite.
    ''' </summary>
    <DataMember()>
    Public Property IsReceivingVideo() As Boolean
        Get
            Return _Status.IsReceivingVideo
        End Get
        Set(value As Boolean)

        End Set
    End Property

    <DataMember()>
    Public Property IsWritingVideo() As Boolean
        Get
            Return _Status.IsWritingVideo
        End Get
        Set(value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' The member name, spelling included, is the serialized name. Renaming it changes what clients
    ''' receive.
    ''' </summary>
    <DataMember()>
    Public Property LastRecievedTime() As DateTime
        Get
            Return _Status.LastRecievedTime
        End Get
        Set(value As DateTime)

        End Set
    End Property

    ''' <summary>
    ''' Returned as HealthCamera holds it; this class applies no time-zone conversion to either
    ''' DateTime.
    ''' </summary>
    <DataMember()>
    Public Property LastWrite() As DateTime
        Get
            Return _Status.LastWrite
        End Get
        Set(value As DateTime)

        End Set
    End Property

    ''' <summary>The camera's ID (Camera.ID), which joins a status to its camera.</summary>
    <DataMember()>
    Public Property CameraId() As Integer
        Get
            ' The serialized name CameraId exposes the member called ID.
            Return _Status.ID
        End Get
        Set(value As Integer)

        End Set
    End Property

End Class
