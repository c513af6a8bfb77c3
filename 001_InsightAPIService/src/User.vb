Imports System.Runtime.Serialization
Imports Elvivex.LIB.VI

''' <summary>
''' Account record. String setters turn Nothing into an empty string, but the backing fields start
''' as Nothing, so a new User returns Nothing from each string getter until it is set.
''' </summary>
<DataContract()> _
Public Class User
    ''' <summary>
    ''' Each new User gets fresh UserID and SessionID values from GetUniqueLongID. IsActive and
    ''' TaskEnabled start True, IsAdmin starts False, and the dates start at Date.MinValue.
    ''' </summary>
    Public Sub New()
        ' UserID and SessionID come from two separate GetUniqueLongID calls. Setting either
        ' property later replaces the generated value.
        _UserID = GetUniqueLongID()
        _CustomerID = 0
        _IsActive = True
        _TaskEnabled = True
        _SessionID = GetUniqueLongID()
    End Sub

    ''' <summary>
    ''' The permission functions below look up groups and camera grants by this value, so changing
    ''' UserID changes every permission result for this object.
    ''' </summary>
    <DataMember()> _
    Public Property UserID() As Long
        Get
            Return _UserID
        End Get
        Set(ByVal value As Long)
            _UserID = value
        End Set
    End Property
    <DataMember()> _
    Public Property CustomerID() As Long
        Get
            Return _CustomerID
        End Get
        Set(ByVal value As Long)
            _CustomerID = value
        End Set
    End Property
    <DataMember()> _
    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            ' Only Nothing is replaced. An empty or whitespace-only string is stored as given.
            If value Is Nothing Then
                _UserName = String.Empty
            Else
                _UserName = value
            End If
        End Set
    End Property
    <DataMember()> _
    Public Property IsActive() As Boolean
        Get
            Return _IsActive
        End Get
        Set(ByVal value As Boolean)
            _IsActive = value
        End Set
    End Property
    ''' <summary>
    ''' When IsAdmin is True, IsAdminOrAdminGroup short-circuits, and every camera permission check
    ''' returns True without reading the cache.
    ''' </summary>
    <DataMember()> _
    Public Property IsAdmin() As Boolean
        Get
            Return _IsAdmin
        End Get
        Set(ByVal value As Boolean)
            _IsAdmin = value
        End Set
    End Property
    <DataMember()> _
    Public Property FullName() As String
        Get
            Return _FullName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                _FullName = String.Empty
            Else
                _FullName = value
            End If
        End Set
    End Property
    <DataMember()> _
    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                _Email = String.Empty
            Else
                _Email = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Not a DataMember, so the password is left out of serialized output.
    ''' </summary>
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                _Password = String.Empty
            Else
                _Password = value
            End If
        End Set
    End Property
    <DataMember()> _
    Public Property FromActiveDirectory() As Boolean
        Get
            Return _FromActiveDirectory
        End Get
        Set(ByVal value As Boolean)
            _FromActiveDirectory = value
        End Set
    End Property
    <DataMember()> _
    Public Property ActiveDirectoryDomain() As String
        Get
            Return _ActiveDirectoryDomain
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                _ActiveDirectoryDomain = String.Empty
            Else
                _ActiveDirectoryDomain = value
            End If

        End Set
    End Property
    ''' <summary>
    ''' TaskEnabled starts True from the constructor, so a new User has tasks enabled unless a
    ''' caller clears it.
    ''' </summary>
    <DataMember()> _
    Public Property TaskEnabled() As Boolean
        Get
            Return _TaskEnabled
        End Get
        Set(ByVal value As Boolean)
            _TaskEnabled = value
        End Set
    End Property
    ''' <summary>
    ''' CreatedDate, LastAccessDate and LastUpdatedDate are never set automatically; callers must
    ''' fill them in.
    ''' </summary>
    <DataMember()> _
    Public Property CreatedDate() As Date
        Get
            Return _CreatedDate
        End Get
        Set(ByVal value As Date)
            _CreatedDate = value
        End Set
    End Property
    <DataMember()> _
    Public Property CreatedBy() As String
        Get
            Return _CreatedBy
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                _CreatedBy = String.Empty
            Else
                _CreatedBy = value
            End If
        End Set
    End Property
    <DataMember()> _
    Public Property LastAccessDate() As Date
        Get
            Return _LastAccessDate
        End Get
        Set(ByVal value As Date)
            _LastAccessDate = value
        End Set
    End Property
    <DataMember()> _
    Public Property LastUpdatedDate() As Date
        Get
            Return _LastUpdatedDate
        End Get
        Set(ByVal value As Date)
            _LastUpdatedDate = value
        End Set
    End Property
    <DataMember()> _
    Public Property LastUpdatedBy() As String
        Get
            Return _LastUpdatedBy
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                _LastUpdatedBy = String.Empty
            Else
                _LastUpdatedBy = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Not a DataMember either, so the session ID is left out of serialized output.
    ''' </summary>
    Public Property SessionID() As Long
        Get
            Return _SessionID
        End Get
        Set(ByVal value As Long)
            _SessionID = value
        End Set
    End Property


    ''' <summary>True for an admin, or a member of a group that is an admin group.</summary>
    Public Function IsAdminOrAdminGroup() As Boolean
        ' OrElse skips the cache entirely for an admin. Otherwise each of the user's group IDs is
        ' looked up, and the result is True if any returned group has IsAdmin. For example, with
        ' groups {5, 9} where only group 9 is an admin group, the result is True. An empty group
        ' list gives False.
        Return IsAdmin OrElse CacheManager.GetGroupIDsOfUser(UserID).Any(Function(g) CacheManager.GetGroupByID(g).Any(Function(x) x.IsAdmin))
    End Function

    Public Function HasLivePermission(cameraID As Integer) As Boolean
        ' The four public checks differ only in which CameraPermission flag their lambda reads.
        ' All of them route through HasCameraPermission.
        Return HasCameraPermission(cameraID, Function(p) p.AllowViewing)
    End Function

    Public Function HasClipPermission(cameraID As Integer) As Boolean
        Return HasCameraPermission(cameraID, Function(p) p.AllowClip)
    End Function

    Public Function HasPlaybackPermission(cameraID As Integer) As Boolean
        Return HasCameraPermission(cameraID, Function(p) p.AllowPlayback)
    End Function

    Public Function HasPTZPermission(cameraID As Integer) As Boolean
        Return HasCameraPermission(cameraID, Function(p) p.AllowPTZ)
    End Function

    ''' <summary>Admins pass; others need a grant on the camera, their own or one of their groups'.</summary>
    Private Function HasCameraPermission(cameraID As Integer, allowed As Func(Of CameraPermission, Boolean)) As Boolean
        ' The admin test comes first, so an admin passes even for a camera with no permission rows
        ' at all.
        If IsAdminOrAdminGroup() Then Return True
        ' The group list is read once here and reused for every permission row, instead of being
        ' read again for each row.
        Dim groupIDs As List(Of Long) = CacheManager.GetGroupIDsOfUser(UserID)
        ' A row grants access when its CameraID matches, the chosen flag is set, and the row
        ' belongs to this user. Group rows need UserOrGroupID among groupIDs; user rows need it to
        ' equal UserID. For example, with UserID 7 in groups {3}, a row (CameraID 12, IsGroup
        ' True, UserOrGroupID 3, AllowPTZ True) makes HasPTZPermission(12) True. With IsGroup
        ' False, the same row would need UserOrGroupID 7.
        Return CacheManager.CameraPermissions.Any(Function(p) p.CameraID = cameraID AndAlso allowed(p) AndAlso
                                                      If(p.IsGroup, groupIDs.Contains(p.UserOrGroupID), p.UserOrGroupID = UserID))
    End Function

    Private _UserID As Long
    Private _CustomerID As Long
    Private _UserName As String
    Private _IsActive As Boolean
    Private _IsAdmin As Boolean
    Private _FullName As String
    Private _Email As String
    Private _Password As String
    Private _FromActiveDirectory As Boolean
    Private _ActiveDirectoryDomain As String
    Private _TaskEnabled As Boolean
    Private _CreatedDate As Date
    Private _CreatedBy As String
    Private _LastAccessDate As Date
    Private _LastUpdatedDate As Date
    Private _LastUpdatedBy As String
    Private _SessionID As Long
End Class
