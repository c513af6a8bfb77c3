' Defines a permission base with an ID and creation audit fields, plus three data-contract
' subclasses: one for a user or group on a typed resource, one with per-camera rights, and one for
' administrators whose rights are fixed. The base constructor assigns PermissionID from
' VI.GetUniqueLongID and runs before each subclass constructor. KnownType on the base lets a
' serializer accept any of the subclasses where a Permission is declared.
Imports System.Runtime.Serialization
Imports Elvivex.LIB
Imports Elvivex.LIB.VI

<DataContract()>
<KnownType(GetType(CameraPermission))>
<KnownType(GetType(ResourcePermission))>
<KnownType(GetType(AdminPermission))>
Public Class Permission
    Private _PermissionID As Int64
    Private _CreatedDate As DateTime
    Private _CreatedBy As String
    ''' <summary>
    ''' Also runs for every subclass, since each derived constructor implicitly calls it first.
    ''' </summary>
    Public Sub New()
        Me.PermissionID = VI.GetUniqueLongID
    End Sub
    <DataMember()>
    Public Property PermissionID() As Int64
        Get
            Return _PermissionID
        End Get
        Set(value As Int64)
            _PermissionID = value
        End Set
    End Property
    <DataMember()>
    Public Property CreatedDate() As Date
        Get
            Return _CreatedDate
        End Get
        Set(value As Date)
            _CreatedDate = value
        End Set
    End Property
    <DataMember()>
    Public Property CreatedBy() As String
        Get
            Return _CreatedBy
        End Get
        Set(value As String)
            _CreatedBy = value
        End Set
    End Property
End Class
<DataContract()>
Public Class ResourcePermission
    Inherits Permission
    Private _ResourceID As Integer
    Private _IsGroup As Boolean
    Private _UserOrGroup_ID As Int64
    Private _ResourceType As Integer
    ''' <summary>
    ''' Only the base constructor's ID assignment happens here; every other field keeps its type
    ''' default, such as 0 or False.
    ''' </summary>
    Public Sub New()
    End Sub
    <DataMember()>
    Public Property ResourceID As Integer
        Get
            Return _ResourceID
        End Get
        Set(value As Integer)
            _ResourceID = value
        End Set
    End Property
    <DataMember()>
    Public Property IsGroup As Boolean
        Get
            Return _IsGroup
        End Get
        Set(value As Boolean)
            _IsGroup = value
        End Set
    End Property
    <DataMember()>
    Public Property UserOrGroupID As Int64
        Get
            Return _UserOrGroup_ID
        End Get
        Set(value As Int64)
            _UserOrGroup_ID = value
        End Set
    End Property
    <DataMember()>
    Public Property ResourceType As Integer
        Get
            Return _ResourceType
        End Get
        Set(value As Integer)
            _ResourceType = value
        End Set
    End Property

End Class


<DataContract()> _
Public Class CameraPermission
    Inherits Permission
    ''' <summary>
    ''' The base constructor has already assigned an ID, and this line replaces it with a second
    ''' GetUniqueLongID value. A new camera permission starts with every right allowed, camera 0 and
    ''' user or group 0; ServerID stays 0.
    ''' </summary>
    Public Sub New(Optional ForGroup As Boolean = False)
        PermissionID = GetUniqueLongID()
        _IsGroup = ForGroup
        _UserOrGroupID = 0
        _CameraID = 0
        _AllowPlayback = True
        _AllowViewing = True
        _AllowPTZ = True
        _AllowAudio = True
        _AllowClip = True
    End Sub

    ''' <summary>
    ''' These members mirror IsGroup and UserOrGroupID in ResourcePermission but are declared
    ''' separately, because the two classes share only the Permission base.
    ''' </summary>
    <DataMember()> _
    Public Property IsGroup() As Boolean
        Get
            Return _IsGroup
        End Get
        Set(ByVal value As Boolean)
            _IsGroup = value
        End Set
    End Property

    <DataMember()> _
    Public Property UserOrGroupID() As Long
        Get
            Return _UserOrGroupID
        End Get
        Set(ByVal value As Long)
            _UserOrGroupID = value
        End Set
    End Property

    <DataMember()> _
    Public Property ServerID() As Integer
        Get
            Return _ServerID
        End Get
        Set(ByVal value As Integer)
            _ServerID = value
        End Set
    End Property

    <DataMember()> _
    Public Property CameraID() As Integer
        Get
            Return _CameraID
        End Get
        Set(ByVal value As Integer)
            _CameraID = value
        End Set
    End Property

    <DataMember()> _
    Public Property AllowPlayback() As Boolean
        Get
            Return _AllowPlayback
        End Get
        Set(ByVal value As Boolean)
            _AllowPlayback = value
        End Set
    End Property

    <DataMember()> _
    Public Property AllowViewing() As Boolean
        Get
            Return _AllowViewing
        End Get
        Set(ByVal value As Boolean)
            _AllowViewing = value
        End Set
    End Property

    <DataMember()> _
    Public Property AllowPTZ() As Boolean
        Get
            Return _AllowPTZ
        End Get
        Set(ByVal value As Boolean)
            _AllowPTZ = value
        End Set
    End Property

    <DataMember()> _
    Public Property AllowAudio() As Boolean
        Get
            Return _AllowAudio
        End Get
        Set(ByVal value As Boolean)
            _AllowAudio = value
        End Set
    End Property

    <DataMember()> _
Public Property AllowClip() As Boolean
        Get
            Return _AllowClip
        End Get
        Set(ByVal value As Boolean)
            _AllowClip = value
        End Set
    End Property

    ''' <summary>
    ''' The backing fields are declared after the properties, which VB allows. The constructor
    ''' writes them directly rather than through the setters.
    ''' </summary>
    Private _IsGroup As Boolean

    Private _UserOrGroupID As Long

    Private _ServerID As Integer

    Private _CameraID As Integer

    Private _AllowPlayback As Boolean

    Private _AllowViewing As Boolean

    Private _AllowPTZ As Boolean

    Private _AllowAudio As Boolean

    Private _AllowClip As Boolean

End Class

<DataContract()> _
Public Class AdminPermission
    Inherits Permission
    ''' <summary>
    ''' Apart from the ID reassignment, as in CameraPermission, only IsGroup and UserOrGroupID are
    ''' actually stored. The CameraID and Allow* assignments reach setters that discard their
    ''' values.
    ''' </summary>
    Public Sub New(Optional ForGroup As Boolean = False)
        PermissionID = GetUniqueLongID()
        IsGroup = ForGroup
        UserOrGroupID = 0
        CameraID = CStr(0)
        AllowPlayback = True
        AllowViewing = True
        AllowPTZ = True
        AllowAudio = True
        AllowClip = True
    End Sub

    <DataMember()> _
    Public Property IsGroup() As Boolean
        Get
            Return _IsGroup
        End Get
        Set(ByVal value As Boolean)
            _IsGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the rights below, UserOrGroupID and ServerID keep what is assigned.
    ''' </summary>
    <DataMember()> _
    Public Property UserOrGroupID() As Long
        Get
            Return _UserOrGroupID
        End Get
        Set(ByVal value As Long)
            _UserOrGroupID = value
        End Set
    End Property

    <DataMember()> _
    Public Property ServerID() As Integer
        Get
            Return _ServerID
        End Get
        Set(ByVal value As Integer)
            _ServerID = value
        End Set
    End Property

    ''' <summary>
    ''' Always reads '*'; writes are discarded.
    ''' </summary>
    <DataMember()> _
    Public Property CameraID() As String
        Get
            Return "*"
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' Returns a literal True, so playback reads as allowed even on an instance created without a
    ''' constructor.
    ''' </summary>
    <DataMember()> _
    Public Property AllowPlayback() As Boolean
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Reads a field that only its initializer sets, and writes are ignored. A DataContract
    ''' serializer skips constructors and field initializers, so a deserialized instance reads False
    ''' here, as it does for PTZ, audio and clip. AllowPlayback still reads True.
    ''' </summary>
    <DataMember()> _
    Public Property AllowViewing() As Boolean
        Get
            Return _AllowViewing
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    <DataMember()> _
    Public Property AllowPTZ() As Boolean
        Get
            Return _AllowPTZ
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    <DataMember()> _
    Public Property AllowAudio() As Boolean
        Get
            Return _AllowAudio
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    <DataMember()> _
Public Property AllowClip() As Boolean
        Get
            Return _AllowClip
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Private _IsGroup As Boolean

    Private _UserOrGroupID As Long

    Private _ServerID As Integer

    Private _CameraID As Integer

    ''' <summary>
    ''' Apart from AllowPlayback's literal, these initializers are the only source of True for the
    ''' Allow* getters above.
    ''' </summary>
    Private _AllowPlayback As Boolean = True

    Private _AllowViewing As Boolean = True

    Private _AllowPTZ As Boolean = True

    Private _AllowAudio As Boolean = True

    Private _AllowClip As Boolean = True

End Class
