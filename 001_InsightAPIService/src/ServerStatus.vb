' Presents a server health snapshot as a data contract by reading through to a wrapped
' HealthMonitorStatus on every property get. The wrapped object is held by reference and read at
' each get, so serialization reflects its state at that moment. Setters discard their input except
' for NetworkStatus, which is kept separately as an integer.
Imports System.Runtime.Serialization
Imports Elvivex.LIB

<DataContract()> _
Public Class ServerStatus

    ''' <summary>
    ''' Starts with an empty health record and network state Unknown (-1).
    ''' </summary>
    Public Sub New()
        _Status = New HealthMonitorStatus()
        _NetworkStatus = NetworkStatusEnum.Unknown
    End Sub

    ''' <summary>
    ''' Keeps the given status object, but leaves the network state at the integer default 0, which
    ''' reads back as Offline rather than Unknown. The getters dereference this object, so it must
    ''' not be Nothing.
    ''' </summary>
    Public Sub New(status As HealthMonitorStatus)
        _Status = status
    End Sub

    <DataMember()> _
Public Property AvailableCameras() As Integer
        Get
            Return _Status.AvialableCameras
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' Builds a new list on each read by wrapping every camera of the health record, so changes to
    ''' the returned list do not reach the record.
    ''' </summary>
    <DataMember()> _
    Public Property CameraStatus() As List(Of CameraStatus)
        Get
            Dim cs As New List(Of CameraStatus)
            For Each hc In _Status.Cameras
                cs.Add(New CameraStatus(hc))
            Next
            Return cs
        End Get
        Set(value As List(Of CameraStatus))
            'nothing to do here since it is readonly
        End Set
    End Property

    <DataMember()> _
    Public Property CPUUsage() As Double
        Get
            Return _Status.CPUUsage
        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    <DataMember()> _
Public Property DiskSpace() As String
        Get
            Return _Status.DiskSpace
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ''' <summary>
    ''' Appends the unit to the figure from GetTotalMemoryInMB, so 2048 becomes "2048MB".
    ''' </summary>
    <DataMember()> _
Public Property TotalMemory() As String
        Get
            Return _Status.GetTotalMemoryInMB() & "MB"
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    <DataMember()> _
    Public Property MaxCameras() As Integer
        Get
            Return _Status.MaxCameras
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    <DataMember()> _
    Public Property MemoryUsage() As Double
        Get
            Return _Status.MemoryUsage
        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    <DataMember()> _
    Public Property SerialNumber() As String
        Get
            Return _Status.SerialNumber
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    <DataMember()> _
Public Property Version() As String
        Get
            Return _Status.Version
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Enum NetworkStatusEnum
        Unknown = -1
        Offline = 0
        Online = 1
    End Enum

    <DataMember()> _
    Public Property NetworkStatus As NetworkStatusEnum
        Get
            Return CType(_NetworkStatus, NetworkStatusEnum)
        End Get
        Set(value As NetworkStatusEnum)
            _NetworkStatus = value
        End Set
    End Property


    Private _Status As New HealthMonitorStatus()

    Private _NetworkStatus As Integer
End Class
