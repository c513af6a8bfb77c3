' Describes a recording server as a data contract for clients of the service. The constructor
' stores the connection settings, loads the server's network profiles through DataAccess and puts
' a built-in Default profile at the front of that list. Most properties only read back the
' constructor's fields, and their setters discard values. ServerStatus is the only member that can
' be replaced after construction, while TimezoneOffsetSeconds and DataType are computed on each
' read rather than stored.
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports System.Net

<DataContract()> _
Public Class Server
    ''' <summary>
    ''' Every argument is stored as given; ip may be a dotted address or a host name, and a host
    ''' name leads to a DNS lookup through ResolveDnsName.
    ''' </summary>
    Public Sub New(id As Integer, name As String, securityEnabled As Boolean, ip As String, dataPort As Integer, commandPort As Integer, recordingPath As String)
        _ID = id
        _Name = name
        _SecurityEnabled = securityEnabled
        _IP = ip
        _DataPort = dataPort
        _CommandPort = commandPort
        _RecordingPath = recordingPath
        Dim resolvedAddress As String = ip
        If IsValidIP(ip) Then
            resolvedAddress = ip
        Else
            resolvedAddress = ResolveDnsName(ip)
        End If
        ' Profiles come from DataAccess keyed by the server id, and the returned list is the one
        ' this object keeps and exposes through NetworkProfiles.
        _NetworkProfiles = DataAccess.GetServerProfiles(id)

        ' Inserting at index 0 puts the Default profile, built from the constructor's own ip and
        ' ports with id 0, ahead of every stored profile, so a server with two stored profiles
        ' ends up with three.
        _NetworkProfiles.Insert(0, New NetworkProfile(0, "Default", 10, ip, dataPort, commandPort))
    End Sub

    <DataMember()> _
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    <DataMember()> _
    Public Property IPAddress() As String
        Get
            Return _IP
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    <DataMember()> _
    Public Property CommandPort() As Integer
        Get
            Return _CommandPort
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    <DataMember()> _
    Public Property DataPort() As Integer
        Get
            Return _DataPort
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    <DataMember()> _
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
        End Set
    End Property


    <DataMember()> _
    Public Property NetworkProfiles() As List(Of NetworkProfile)
        Get
            Return _NetworkProfiles
        End Get
        Set(ByVal value As List(Of NetworkProfile))
        End Set
    End Property

    <DataMember()> _
    Public Property SecurityEnabled() As Boolean
        Get
            Return _SecurityEnabled
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    <DataMember()> _
    Public Property RecordingPath() As String
        Get
            Return _RecordingPath
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' This is the only setter here that stores its value, so a status gathered elsewhere can be
    ''' attached after the server is built; until then it holds a fresh ServerStatus.
    ''' </summary>
    <DataMember()> _
Public Property ServerStatus() As ServerStatus
        Get
            Return _ServerStatus
        End Get
        Set(ByVal value As ServerStatus)
            _ServerStatus = value
        End Set
    End Property

    ''' <summary>
    ''' This always serializes as "s", whatever is assigned.
    ''' </summary>
    <DataMember()> _
    Public Property DataType() As String
        Get
            Return "s"
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Private _ServerStatus As New ServerStatus()

    ''' <summary>
    ''' Computed from the local time zone of the machine running this service at the moment of each
    ''' read, daylight saving included; a host at UTC minus five hours gives -18000.
    ''' </summary>
    <DataMember()> _
    Public Property TimezoneOffsetSeconds() As Integer
        Get
            Return CInt(TimeZoneInfo.Local.GetUtcOffset(DateTime.Now).TotalSeconds)
        End Get
        Set(ByVal value As Integer)
            'read only
        End Set
    End Property


    ''' <summary>
    ''' Returns the first address the lookup yields; if the lookup throws or yields an empty address
    ''' list, the original untrimmed string is returned instead.
    ''' </summary>
    Private Function ResolveDnsName(ByVal URL As String) As String
        Dim address As String
        Dim trimmedUrl As String = URL.Trim()

        Try
            Dim hostEntry As IPHostEntry = Dns.GetHostEntry(trimmedUrl)
            address = hostEntry.AddressList(0).ToString
        Catch ex As Exception
            address = URL
        End Try
        Return address
    End Function

    ''' <summary>
    ''' Blank or whitespace-only input returns False before any pattern matching.
    ''' </summary>
    Private Function IsValidIP(ByVal address As String) As Boolean
        'Test for empty
        If (address.Trim() = String.Empty) Then
            Return False
        End If

        ' now evaluate the IP to determine if it is a valid address
        Dim regexIP As String = "^([1-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])(\.([0-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])){3}$"

        Dim match As Regex = New Regex(regexIP)
        Dim IsValid As Boolean = False

        ' first test against simple regular expression
        IsValid = match.IsMatch(address, 0)

        If (Not IsValid) Then
            ' if the regex validation fails try parsing the address
            Try
                Dim IPA As System.Net.IPAddress = Nothing
                IsValid = System.Net.IPAddress.TryParse(address, IPA)
            Catch
            End Try
        End If

        Return IsValid
    End Function


    Private _Name As String

    Private _RecordingPath As String

    Private _ID As Integer

    Private _SecurityEnabled As Boolean

    Private _IP As String

    Private _DataPort As Integer

    Private _CommandPort As Integer

    ''' <summary>
    ''' This starts as an empty list, but the constructor replaces it with the list from DataAccess.
    ''' </summary>
    Private _NetworkProfiles As New List(Of NetworkProfile)


End Class
