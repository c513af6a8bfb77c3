' Describes a network location profile, with its ID, name, maximum frames per second, server
' address and data and command ports, as a data contract. Every contract property reads the field
' the constructor set and discards writes.
Imports System.Runtime.Serialization
Imports Elvivex.LIB

<DataContract()> _
Public Class NetworkProfile
    ''' <summary>
    ''' The single constructor always assigns both ports, so these initializer values are always
    ''' replaced.
    ''' </summary>
    Private _CommandPort As Integer = 4011
    Private _DataPort As Integer = 4010
    Private _IpAddress As String = String.Empty
    Private _LocationID As Integer = 0
    Private _LocationName As String = String.Empty
    Private _MaxFPS As Integer = 0
    Private _VideoResolution As VITypes.Resolution = Nothing
    Private _VideoQuality As VITypes.VideoQuality = Nothing
    Public Sub New(locationID As Integer, locationName As String, maxFPS As Integer, serverIP As String, dataPort As Integer, commandPort As Integer)
        _LocationID = locationID
        _LocationName = locationName
        _MaxFPS = maxFPS
        _IpAddress = serverIP
        _DataPort = dataPort
        _CommandPort = commandPort
    End Sub
    <DataMember()> _
    Public Property CommandPort() As Integer
        Get

            Return _CommandPort
        End Get
        Set(value As Integer)
        End Set
    End Property
    <DataMember()> _
    Public Property DataPort() As Integer
        Get
            Return _DataPort
        End Get
        Set(value As Integer)
        End Set
    End Property
    <DataMember()> _
    Public Property MaximumFramesPerSecond() As Integer
        Get
            Return _MaxFPS
        End Get
        Set(value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' ID and Name expose the location fields, so the contract names differ from the constructor's
    ''' locationID and locationName.
    ''' </summary>
    <DataMember()> _
    Public Property ID() As Integer
        Get
            Return _LocationID
        End Get
        Set(value As Integer)
        End Set
    End Property
    ''' <summary>
    ''' Holds whatever string was passed as serverIP, without parsing.
    ''' </summary>
    <DataMember()> _
    Public Property IPAddress() As String
        Get
            Return _IpAddress
        End Get
        Set(value As String)
        End Set
    End Property

    <DataMember()> _
    Public Property Name() As String
        Get
            Return _LocationName
        End Get
        Set(value As String)
        End Set
    End Property
End Class
