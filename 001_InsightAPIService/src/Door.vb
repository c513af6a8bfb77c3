' Holds one door's ID, description, server, camera and device ID, set once by the constructor and
' read through properties that have no setters.
Imports System.Runtime.Serialization

<DataContract()>
Public Class Door

    Private _DoorID As Integer
    Private _Description As String
    Private _ServerID As Integer
    Private _CameraID As Integer
    Private _DeviceID As String

    Public Sub New(ByVal doorID As Integer, ByVal description As String, ByVal serverID As Integer, ByVal cameraID As Integer, ByVal deviceID As String)
        _DoorID = doorID
        _Description = description
        _ServerID = serverID
        _CameraID = cameraID
        _DeviceID = deviceID
    End Sub

#Region "Properties"
    ReadOnly Property ID() As Integer
        Get
            Return _DoorID
        End Get
    End Property

    ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property

    ReadOnly Property CameraID() As Integer
        Get
            Return _CameraID
        End Get
    End Property

    ReadOnly Property ServerID() As Integer
        Get
            Return _ServerID
        End Get
    End Property

    ReadOnly Property DeviceID() As String
        Get
            Return _DeviceID
        End Get
    End Property

    ''' <summary>
    ''' Returns the same field as Description.
    ''' </summary>
    ReadOnly Property Name As String
        Get
            Return _Description
        End Get
    End Property

    ''' <summary>
    ''' The only member marked DataMember, so the contract carries just the fixed tag "d", while
    ''' Camera returns "c" from its own DataType. Values assigned to it are ignored.
    ''' </summary>
    <DataMember()>
    Public Property DataType() As String
        Get
            Return "d"
        End Get
        Set(value As String)

        End Set
    End Property
#End Region
End Class
