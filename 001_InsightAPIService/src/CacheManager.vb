' Holds process-wide copies of cameras, servers, layouts, maps, profiles, doors, tasks, guard
' tours, resource groups and a permission DataSet, and turns rows of that DataSet into User, Group
' and permission objects on demand. InitApplicationCache starts an hourly System.Timers.Timer and
' runs RefreshApplicationCache. That method takes a non-blocking monitor on _CacheLock, calls each
' cache's refresh in turn and ends with a server health update that reads the freshly loaded
' servers. Each refresh asks for its cache's ReaderWriterLockSlim for writing with a 100 ms
' timeout and keeps the old data when the lock is not obtained, while the public properties hand
' out the shared collections without locking. Lookups over the permission DataSet build new
' objects on every call and return an empty list or Nothing when the set or table is absent. The
' Update methods patch single entries in the live dictionaries between refreshes.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Timers
Imports InsightAPIService.InsightAPIServiceServiceReference
Imports Elvivex.LIB
Imports Elvivex.LIB.SQLDB

''' <summary>
''' Every member is Shared, so one set of caches, locks and one timer serve the whole process.
''' </summary>
Class CacheManager

    ''' <summary>
    ''' Created once by InitCacheRefreshTimer; while it is Nothing a call to that method creates it,
    ''' and once set later calls return without creating another timer.
    ''' </summary>
    Private Shared _CacheRefreshTimer As System.Timers.Timer

    '3600 seconds, 60 minutes, once an hour
    Private Const _CacheDurationInSeconds As Integer = 3600
    ''' <summary>
    ''' Milliseconds passed to every TryEnterWriteLock call; a refresh that cannot get its write
    ''' lock within 100 ms gives up, and that cache keeps its previous contents until the next
    ''' cycle.
    ''' </summary>
    Private Const _LockTimeout = 100

    ''' <summary>
    ''' These dictionaries, _ResourceGroups and _DataSet start as Nothing and are only set by the
    ''' refresh methods, so their properties return Nothing until a refresh has run; the three group
    ''' dictionaries below exist from the start and are refilled in place instead.
    ''' </summary>
    Private Shared _Cameras As ConcurrentDictionary(Of Integer, Camera)
    Private Shared _Doors As ConcurrentDictionary(Of Integer, Door)
    Private Shared _FacilityMaps As ConcurrentDictionary(Of Integer, FacilityMap)
    Private Shared _Layouts As ConcurrentDictionary(Of Integer, Layout)
    Private Shared _LayoutGroups As ConcurrentDictionary(Of Integer, LayoutGroup)
    Private Shared _Profiles As ConcurrentDictionary(Of Integer, String)
    Private Shared _Servers As ConcurrentDictionary(Of Integer, Server)
    Private Shared _Tasks As ConcurrentDictionary(Of Integer, Task)
    Private Shared _Tours As ConcurrentDictionary(Of Integer, GuardTourItem)
    ''' <summary>
    ''' Holds whatever LoadAllResourceGroups returns as untyped objects, so readers have to cast the
    ''' entries to use them.
    ''' </summary>
    Private Shared _ResourceGroups As List(Of Object)
    Private Shared _CameraGroups As ConcurrentDictionary(Of Integer, Elvivex.LIB.CameraGroup) = New ConcurrentDictionary(Of Integer, Elvivex.LIB.CameraGroup)
    Private Shared _MapGroups As ConcurrentDictionary(Of Integer, Elvivex.LIB.FacilityMapGroup) = New ConcurrentDictionary(Of Integer, Elvivex.LIB.FacilityMapGroup)
    Private Shared _ServerGroups As ConcurrentDictionary(Of Integer, Elvivex.LIB.ServerGroup) = New ConcurrentDictionary(Of Integer, Elvivex.LIB.ServerGroup)

    'This is only used for permissions caching. re-factoring needed. cannot change database one at a time right now.
    Private Shared _DataSet As DataSet

    ''' <summary>
    ''' Monitor object held for the whole of RefreshApplicationCache, so a timer tick and a direct
    ''' call never run the refresh sequence at the same time.
    ''' </summary>
    Private Shared ReadOnly _CacheLock As New Object()
    ''' <summary>
    ''' Per-cache locks; in this class they are only taken for writing, by the refresh methods, and
    ''' the public properties read the fields without them.
    ''' </summary>
    Private Shared ReadOnly _CamerasLock As New ReaderWriterLockSlim()
    Private Shared ReadOnly _DoorLock As New ReaderWriterLockSlim()
    Private Shared ReadOnly _FacilityMapsLock As New ReaderWriterLockSlim()
    Private Shared ReadOnly _GuardTourLock As New ReaderWriterLockSlim()
    Private Shared ReadOnly _LayoutsLock As New ReaderWriterLockSlim()
    Private Shared ReadOnly _ProfilesLock As New ReaderWriterLockSlim()
    Private Shared ReadOnly _ResourceGroupLock As New ReaderWriterLockSlim()
    Private Shared ReadOnly _ServersLock As New ReaderWriterLockSlim()
    Private Shared ReadOnly _TaskLock As New ReaderWriterLockSlim()
    Private Shared ReadOnly _PermissionCacheLock As New ReaderWriterLockSlim()
    ''' <summary>
    ''' Receives a status update for every cached server at the end of each full refresh, through
    ''' RefreshHealthManager.
    ''' </summary>
    Public Shared ReadOnly ServerHealth As New HealthServerManager
    Public Shared ClipTasks As New ConcurrentDictionary(Of Long, IClipCreator)()

    Private Shared _PermissionCache As ConcurrentDictionary(Of String, User) = New ConcurrentDictionary(Of String, User)

    Public Shared ReadOnly Property Cameras As ConcurrentDictionary(Of Integer, Camera)
        Get
            ' Returns the dictionary reference current at the moment of the call;
            ' RefreshCameraCache assigns a new dictionary, so a caller that keeps this reference
            ' goes on reading the cameras it had rather than the reloaded set.
            Return _Cameras
        End Get
    End Property

    Public Shared ReadOnly Property Doors As ConcurrentDictionary(Of Integer, Door)
        Get
            Return _Doors
        End Get
    End Property
    Public Shared ReadOnly Property GuardTours As ConcurrentDictionary(Of Integer, GuardTourItem)
        Get
            Return _Tours
        End Get
    End Property
    Public Shared ReadOnly Property Servers As ConcurrentDictionary(Of Integer, Server)
        Get
            Return _Servers
        End Get
    End Property
    Public Shared ReadOnly Property Layouts As ConcurrentDictionary(Of Integer, Layout)
        Get
            Return _Layouts
        End Get
    End Property
    Public Shared ReadOnly Property LayoutGroups As ConcurrentDictionary(Of Integer, LayoutGroup)
        Get
            Return _LayoutGroups
        End Get
    End Property
    Public Shared ReadOnly Property FacilityMaps As ConcurrentDictionary(Of Integer, FacilityMap)
        Get
            Return _FacilityMaps
        End Get
    End Property
    Public Shared ReadOnly Property Profiles As ConcurrentDictionary(Of Integer, String)
        Get
            Return _Profiles
        End Get
    End Property
    Public Shared ReadOnly Property ResourceGroups As List(Of Object)
        Get
            Return _ResourceGroups
        End Get
    End Property
    'Permissions Cache starts here
    Public Shared ReadOnly Property CameraGroups As ConcurrentDictionary(Of Integer, Elvivex.LIB.CameraGroup)
        Get
            ' Unlike the camera dictionary, this instance is never replaced;
            ' RefreshCameraGroupCache clears and refills it, so a caller holding it sees the
            ' reload as it happens, including a moment where it is empty.
            Return _CameraGroups
        End Get
    End Property

    Public Shared ReadOnly Property MapGroups As ConcurrentDictionary(Of Integer, Elvivex.LIB.FacilityMapGroup)
        Get
            Return _MapGroups
        End Get
    End Property

    Public Shared ReadOnly Property ServerGroups As ConcurrentDictionary(Of Integer, Elvivex.LIB.ServerGroup)
        Get
            Return _ServerGroups
        End Get
    End Property


    Public Shared ReadOnly Property Tasks As ConcurrentDictionary(Of Integer, Task)
        Get
            Return _Tasks
        End Get
    End Property

    Public Shared ReadOnly Property Users As List(Of User)
        Get

            ' Builds fresh User objects from the Users table on every call, so changes made to the
            ' returned objects do not reach the cached rows.
            Dim list As New List(Of User)
            If _DataSet IsNot Nothing Then
                If Not _DataSet.Tables("Users") Is Nothing Then
                    Dim user As User
                    ' An empty filter and sort with CurrentRows selects every row not marked
                    ' deleted, in table order.
                    For Each row As System.Data.DataRow In _DataSet.Tables("Users").Select("", "", DataViewRowState.CurrentRows)
                        user = New User
                        ' A row where any conversion or the password decryption throws is dropped
                        ' without a trace, so the list can be shorter than the table.
                        Try
                            With user
                                .UserID = row("UserID")
                                .CustomerID = row("CustomerID")
                                .UserName = Format(row("UserName").ToString, "")
                                .IsActive = row("IsActive")
                                .IsAdmin = row("IsAdmin")
                                .FullName = Format(row("FullName").ToString, "")
                                .Email = Format(row("Email").ToString, "")
                                ' The stored value is passed through Crypto.DecryptString, and
                                ' each returned User carries its result.
                                .Password = Crypto.DecryptString(Format(row("Password").ToString, ""))
                                .FromActiveDirectory = row("FromActiveDirectory")
                                .ActiveDirectoryDomain = Format(row("AD_Domain").ToString, "")
                                .TaskEnabled = row("TaskEnabled")
                                .CreatedDate = VI.CDateDB(row("CreatedDate"))
                                .CreatedBy = Format(row("CreatedBy").ToString, "")
                                .LastAccessDate = VI.CDateDB(row("LastAccessDate"))
                                .LastUpdatedDate = VI.CDateDB(row("LastUpdatedDate"))
                                .LastUpdatedBy = Format(row("LastUpdatedBy").ToString, "")
                            End With
                            list.Add(user)

                        Catch ex As Exception

                        End Try

                    Next
                End If
            End If

            Return list

        End Get
    End Property


    ''' <summary>
    ''' Returns the first matching row that maps without an exception. If every match throws, or
    ''' there is no match at all, it is Nothing.
    ''' </summary>
    Public Shared Function GetUserByID(id As Long) As User
        Dim result As User = Nothing
        If _DataSet IsNot Nothing Then
            If Not _DataSet.Tables("Users") Is Nothing Then
                ' The id is a Long, so the filter text needs no quoting: id 42 gives the
                ' expression UserID=42.
                For Each row As System.Data.DataRow In _DataSet.Tables("Users").Select("UserID=" & id.ToString, "", DataViewRowState.CurrentRows)
                    ' A new User is made for each matching row, so when a row fails part-way,
                    ' result is reset to Nothing and the loop moves on to the next match without
                    ' reusing the partly filled object.
                    result = New User
                    Try
                        With result
                            .UserID = row("UserID")
                            .CustomerID = row("CustomerID")
                            .UserName = Format(row("UserName").ToString, "")
                            .IsActive = row("IsActive")
                            .IsAdmin = row("IsAdmin")
                            .FullName = Format(row("FullName").ToString, "")
                            .Email = Format(row("Email").ToString, "")
                            .Password = Crypto.DecryptString(Format(row("Password").ToString, ""))
                            .FromActiveDirectory = row("FromActiveDirectory")
                            .ActiveDirectoryDomain = Format(row("AD_Domain").ToString, "")
                            .TaskEnabled = row("TaskEnabled")
                            .CreatedDate = VI.CDateDB(row("CreatedDate"))
                            .CreatedBy = Format(row("CreatedBy").ToString, "")
                            .LastAccessDate = VI.CDateDB(row("LastAccessDate"))
                            .LastUpdatedDate = VI.CDateDB(row("LastUpdatedDate"))
                            .LastUpdatedBy = Format(row("LastUpdatedBy").ToString, "")
                        End With
                        Return result
                    Catch ex As Exception
                        result = Nothing
                    End Try

                Next
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Finds a user by name with the same first-row-that-maps rule as GetUserByID.
    ''' </summary>
    Public Shared Function GetUserByName(name As String) As User
        Dim result As User = Nothing
        If _DataSet IsNot Nothing Then
            If Not _DataSet.Tables("Users") Is Nothing Then
                ' Single quotes in the name are doubled to stay inside the quoted filter literal:
                ' a'b gives UserName='a''b'. Whether letter case must match follows the table's
                ' CaseSensitive setting, which is False by default for a DataTable.
                For Each row As System.Data.DataRow In _DataSet.Tables("Users").Select("UserName='" & Replace(name, "'", "''") & "'", "", DataViewRowState.CurrentRows)
                    result = New User
                    Try
                        With result
                            .UserID = row("UserID")
                            .CustomerID = row("CustomerID")
                            .UserName = Format(row("UserName").ToString, "")
                            .IsActive = row("IsActive")
                            .IsAdmin = row("IsAdmin")
                            .FullName = Format(row("FullName").ToString, "")
                            .Email = Format(row("Email").ToString, "")
                            .Password = Crypto.DecryptString(Format(row("Password").ToString, ""))
                            .FromActiveDirectory = row("FromActiveDirectory")
                            .ActiveDirectoryDomain = Format(row("AD_Domain").ToString, "")
                            .TaskEnabled = row("TaskEnabled")
                            .CreatedDate = VI.CDateDB(row("CreatedDate"))
                            .CreatedBy = Format(row("CreatedBy").ToString, "")
                            .LastAccessDate = VI.CDateDB(row("LastAccessDate"))
                            .LastUpdatedDate = VI.CDateDB(row("LastUpdatedDate"))
                            .LastUpdatedBy = Format(row("LastUpdatedBy").ToString, "")
                        End With
                        Return result
                    Catch ex As Exception
                        result = Nothing
                    End Try

                Next
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the active admin with the lowest UserID whose row maps without an exception, or
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetAdminUser() As User
        Dim result As User = Nothing
        If _DataSet IsNot Nothing Then
            If Not _DataSet.Tables("Users") Is Nothing Then
                ' Sorting by UserID ascending fixes which admin is returned: with active admins 3
                ' and 7, user 3 comes back, and user 7 only if mapping row 3 throws.
                For Each row As System.Data.DataRow In _DataSet.Tables("Users").Select("IsAdmin=1 AND IsActive=1", "UserID ASC", DataViewRowState.CurrentRows)
                    result = New User
                    Try
                        With result
                            .UserID = row("UserID")
                            .CustomerID = row("CustomerID")
                            .UserName = Format(row("UserName").ToString, "")
                            .IsActive = row("IsActive")
                            .IsAdmin = row("IsAdmin")
                            .FullName = Format(row("FullName").ToString, "")
                            .Email = Format(row("Email").ToString, "")
                            .Password = Crypto.DecryptString(Format(row("Password").ToString, ""))
                            .FromActiveDirectory = row("FromActiveDirectory")
                            .ActiveDirectoryDomain = Format(row("AD_Domain").ToString, "")
                            .TaskEnabled = row("TaskEnabled")
                            .CreatedDate = VI.CDateDB(row("CreatedDate"))
                            .CreatedBy = Format(row("CreatedBy").ToString, "")
                            .LastAccessDate = VI.CDateDB(row("LastAccessDate"))
                            .LastUpdatedDate = VI.CDateDB(row("LastUpdatedDate"))
                            .LastUpdatedBy = Format(row("LastUpdatedBy").ToString, "")
                        End With
                        Return result
                    Catch ex As Exception
                        result = Nothing
                    End Try

                Next
            End If
        End If
        Return result
    End Function


    Public Shared ReadOnly Property Groups As List(Of Group)
        Get
            ' Maps every current Groups row on each call. There is no Try here, so one row that
            ' fails to convert throws out of the getter and no list is returned, where Users would
            ' skip that row.
            Dim result As New List(Of Group)
            If _DataSet IsNot Nothing Then
                If Not _DataSet.Tables("Groups") Is Nothing Then
                    Dim group As Group
                    For Each row As System.Data.DataRow In _DataSet.Tables("Groups").Select("", "", DataViewRowState.CurrentRows)
                        group = New Group
                        With group
                            .GroupID = row("GroupID")
                            .CustomerID = row("CustomerID")
                            .GroupName = Format(row("GroupName").ToString, "")
                            .FromActiveDirectory = row("FromActiveDirectory")
                            .ActiveDirectoryDomain = Format(row("AD_Domain").ToString, "")
                            .TaskEnabled = row("TaskEnabled")
                            .CreatedDate = VI.CDateDB(row("CreatedDate"))
                            .CreatedBy = Format(row("CreatedBy").ToString, "")
                            .LastUpdatedDate = VI.CDateDB(row("LastUpdatedDate"))
                            .LastUpdatedBy = Format(row("LastUpdatedBy").ToString, "")
                            .IsAdmin = row("IsAdmin")
                        End With
                        result.Add(group)
                    Next
                End If
            End If
            Return result
        End Get
    End Property
    ''' <summary>
    ''' A parameterized property that returns every current row with that GroupID as a list, so an
    ''' unknown id gives an empty list rather than Nothing.
    ''' </summary>
    Public Shared ReadOnly Property GetGroupByID(id As Long) As List(Of Group)
        Get
            Dim groups As New List(Of Group)
            If _DataSet IsNot Nothing Then
                If Not _DataSet.Tables("Groups") Is Nothing Then
                    Dim group As Group
                    For Each row As System.Data.DataRow In _DataSet.Tables("Groups").Select("GroupID=" & id.ToString, "", DataViewRowState.CurrentRows)
                        group = New Group
                        With group
                            .GroupID = row("GroupID")
                            .CustomerID = row("CustomerID")
                            .GroupName = Format(row("GroupName").ToString, "")
                            .FromActiveDirectory = row("FromActiveDirectory")
                            .ActiveDirectoryDomain = Format(row("AD_Domain").ToString, "")
                            .TaskEnabled = row("TaskEnabled")
                            .CreatedDate = VI.CDateDB(row("CreatedDate"))
                            .CreatedBy = Format(row("CreatedBy").ToString, "")
                            .LastUpdatedDate = VI.CDateDB(row("LastUpdatedDate"))
                            .LastUpdatedBy = Format(row("LastUpdatedBy").ToString, "")
                            .IsAdmin = row("IsAdmin")
                        End With
                        groups.Add(group)
                    Next
                End If
            End If
            Return groups
        End Get
    End Property

    Public Shared Function GetGroupByName(name As String) As Group
        ' Returns the first matching group or Nothing; as in Groups, a conversion failure on the
        ' first match throws instead of falling through to the next row.
        Dim result As Group = Nothing
        If _DataSet IsNot Nothing Then
            If Not _DataSet.Tables("Groups") Is Nothing Then
                Dim group As Group
                ' The name is escaped and matched the same way as in GetUserByName.
                For Each row As System.Data.DataRow In _DataSet.Tables("Groups").Select("GroupName='" & Replace(name, "'", "''") & "'", "", DataViewRowState.CurrentRows)
                    group = New Group
                    With group
                        .GroupID = row("GroupID")
                        .CustomerID = row("CustomerID")
                        .GroupName = Format(row("GroupName").ToString, "")
                        .FromActiveDirectory = row("FromActiveDirectory")
                        .ActiveDirectoryDomain = Format(row("AD_Domain").ToString, "")
                        .TaskEnabled = row("TaskEnabled")
                        .CreatedDate = VI.CDateDB(row("CreatedDate"))
                        .CreatedBy = Format(row("CreatedBy").ToString, "")
                        .LastUpdatedDate = VI.CDateDB(row("LastUpdatedDate"))
                        .LastUpdatedBy = Format(row("LastUpdatedBy").ToString, "")
                        .IsAdmin = row("IsAdmin")
                    End With
                    Return group
                Next
            End If
        End If
        Return result
    End Function

    ''' <summary>The ids of the groups the user is assigned to (UserAssignment).</summary>
    Public Shared Function GetGroupIDsOfUser(userID As Long) As List(Of Long)
        ' Reads the UserAssignment table, which links users to groups, and returns only the
        ' GroupID column of the rows for this user.
        Dim result As New List(Of Long)
        If _DataSet IsNot Nothing AndAlso _DataSet.Tables("UserAssignment") IsNot Nothing Then
            ' This Select overload takes only the filter and returns current rows in table order:
            ' user 5 with assignment rows for groups 9 and then 2 gives {9, 2}, and duplicate rows
            ' give duplicate ids. A DBNull GroupID makes Convert.ToInt64 throw out of the method.
            For Each row As System.Data.DataRow In _DataSet.Tables("UserAssignment").Select("UserID=" & userID.ToString)
                result.Add(Convert.ToInt64(row("GroupID")))
            Next
        End If
        Return result
    End Function

    Public Shared ReadOnly Property CameraPermissions As List(Of CameraPermission)
        Get
            ' Maps every current Permissions row on each call. Ids go through Convert, so the
            ' column types may differ from the property types, but a DBNull in any converted
            ' column throws and ends the whole call.
            Dim permissions As New List(Of CameraPermission)
            If _DataSet IsNot Nothing Then
                If Not _DataSet.Tables("Permissions") Is Nothing Then
                    Dim permission As CameraPermission
                    For Each row As System.Data.DataRow In _DataSet.Tables("Permissions").Select("", "", DataViewRowState.CurrentRows)
                        permission = New CameraPermission(False)
                        With permission
                            .AllowAudio = row("AllowAudio")
                            .AllowClip = row("AllowClip")
                            .AllowPlayback = row("AllowPlayback")
                            .AllowPTZ = row("AllowPTZ")
                            .AllowViewing = row("AllowViewing")
                            .CameraID = Convert.ToInt32(row("CameraID"))
                            .CreatedBy = row("CreatedBy").ToString
                            .CreatedDate = row("CreatedDate")
                            .IsGroup = row("IsGroup")
                            .PermissionID = Convert.ToInt64(row("PermissionID"))
                            .ServerID = Convert.ToInt32(row("ServerID"))
                            .UserOrGroupID = Convert.ToInt64(row("UserOrGroup_ID"))
                        End With
                        permissions.Add(permission)
                    Next
                End If
            End If
            Return permissions
        End Get
    End Property

    Public Shared Function GetCameraPermissionByID(id As Long) As CameraPermission
        ' Returns the first row with this PermissionID, or Nothing when none matches or the set or
        ' table is missing.
        Dim result As CameraPermission = Nothing
        If _DataSet IsNot Nothing Then
            If Not _DataSet.Tables("Permissions") Is Nothing Then
                Dim permission As CameraPermission
                For Each row As System.Data.DataRow In _DataSet.Tables("Permissions").Select("PermissionID=" & id.ToString, "", DataViewRowState.CurrentRows)
                    permission = New CameraPermission(False)
                    With permission
                        .AllowAudio = row("AllowAudio")
                        .AllowClip = row("AllowClip")
                        .AllowPlayback = row("AllowPlayback")
                        .AllowPTZ = row("AllowPTZ")
                        .AllowViewing = row("AllowViewing")
                        .CameraID = Convert.ToInt32(row("CameraID"))
                        .CreatedBy = row("CreatedBy").ToString
                        .CreatedDate = row("CreatedDate")
                        .IsGroup = row("IsGroup")
                        .PermissionID = Convert.ToInt64(row("PermissionID"))
                        .ServerID = Convert.ToInt32(row("ServerID"))
                        .UserOrGroupID = Convert.ToInt64(row("UserOrGroup_ID"))
                    End With
                    Return permission
                Next
            End If
        End If
        Return result
    End Function

    Public Shared Function GetCameraPermissionsByUserOrGroupID(id As Long) As List(Of CameraPermission)
        Dim result As New List(Of CameraPermission)
        Dim permission As CameraPermission = Nothing
        If _DataSet IsNot Nothing Then
            If Not _DataSet.Tables("Permissions") Is Nothing Then
                ' The filter looks at UserOrGroup_ID only, not at IsGroup, so rows for a user and
                ' for a group that share a numeric id both come back, told apart only by their
                ' IsGroup value.
                For Each row As System.Data.DataRow In _DataSet.Tables("Permissions").Select("UserOrGroup_ID=" & id.ToString, "", DataViewRowState.CurrentRows)
                    permission = New CameraPermission(False)
                    With permission
                        .AllowAudio = row("AllowAudio")
                        .AllowClip = row("AllowClip")
                        .AllowPlayback = row("AllowPlayback")
                        .AllowPTZ = row("AllowPTZ")
                        .AllowViewing = row("AllowViewing")
                        .CameraID = Convert.ToInt32(row("CameraID"))
                        .CreatedBy = row("CreatedBy").ToString
                        .CreatedDate = row("CreatedDate")
                        .IsGroup = row("IsGroup")
                        .PermissionID = Convert.ToInt64(row("PermissionID"))
                        .ServerID = Convert.ToInt32(row("ServerID"))
                        .UserOrGroupID = Convert.ToInt64(row("UserOrGroup_ID"))
                    End With
                    result.Add(permission)
                Next
            End If
        End If
        Return result
    End Function


    Public Shared ReadOnly Property ResourcePermissions As List(Of ResourcePermission)
        Get
            ' Same pattern as CameraPermissions over the UserResourcePermissions table, with
            ' PermissionID read from the UDR_PermissionID column.
            Dim permissions As New List(Of ResourcePermission)
            If _DataSet IsNot Nothing Then
                If Not _DataSet.Tables("UserResourcePermissions") Is Nothing Then
                    Dim permission As ResourcePermission
                    For Each row As System.Data.DataRow In _DataSet.Tables("UserResourcePermissions").Select("", "", DataViewRowState.CurrentRows)
                        permission = New ResourcePermission
                        With permission
                            .CreatedBy = row("CreatedBy").ToString
                            .CreatedDate = row("CreatedDate")
                            .IsGroup = row("IsGroup")
                            .PermissionID = Convert.ToInt64(row("UDR_PermissionID"))
                            .ResourceID = Convert.ToInt32(row("ResourceID"))
                            .ResourceType = Convert.ToInt32(row("ResourceType"))
                            .UserOrGroupID = Convert.ToInt64(row("UserOrGroup_ID"))
                        End With
                        permissions.Add(permission)
                    Next
                End If
            End If
            Return permissions
        End Get
    End Property

    Public Shared Function GetResourcePermissionByID(id As Long) As ResourcePermission
        Dim result As ResourcePermission = Nothing
        If _DataSet IsNot Nothing Then
            If Not _DataSet.Tables("UserResourcePermissions") Is Nothing Then
                Dim permission As ResourcePermission
                ' Filters on UDR_PermissionID, the same column PermissionID is filled from, so the
                ' id here is the value callers see on the returned objects.
                For Each row As System.Data.DataRow In _DataSet.Tables("UserResourcePermissions").Select("UDR_PermissionID=" & id.ToString, "", DataViewRowState.CurrentRows)
                    permission = New ResourcePermission
                    With permission
                        .CreatedBy = row("CreatedBy").ToString
                        .CreatedDate = row("CreatedDate")
                        .IsGroup = row("IsGroup")
                        .PermissionID = Convert.ToInt64(row("UDR_PermissionID"))
                        .ResourceID = Convert.ToInt32(row("ResourceID"))
                        .ResourceType = Convert.ToInt32(row("ResourceType"))
                        .UserOrGroupID = Convert.ToInt64(row("UserOrGroup_ID"))
                    End With
                    Return permission
                Next
            End If
        End If
        Return result
    End Function
    Public Shared Function GetResourcePermissionByUserOrGroupID(id As Long) As List(Of ResourcePermission)
        Dim result As New List(Of ResourcePermission)
        Dim permission As ResourcePermission = Nothing
        If _DataSet IsNot Nothing Then
            If Not _DataSet.Tables("UserResourcePermissions") Is Nothing Then
                ' As in GetCameraPermissionsByUserOrGroupID, IsGroup is not part of the filter.
                For Each row As System.Data.DataRow In _DataSet.Tables("UserResourcePermissions").Select("UserOrGroup_ID=" & id.ToString, "", DataViewRowState.CurrentRows)
                    permission = New ResourcePermission
                    With permission
                        .CreatedBy = row("CreatedBy").ToString
                        .CreatedDate = row("CreatedDate")
                        .IsGroup = row("IsGroup")
                        .PermissionID = Convert.ToInt64(row("UDR_PermissionID"))
                        .ResourceID = Convert.ToInt32(row("ResourceID"))
                        .ResourceType = Convert.ToInt32(row("ResourceType"))
                        .UserOrGroupID = Convert.ToInt64(row("UserOrGroup_ID"))
                    End With
                    result.Add(permission)
                Next
            End If
        End If
        Return result
    End Function

    Public Shared Function InitApplicationCache() As Boolean

        'This allows the cache to start automatically when the Insight API service starts

        InitCacheRefreshTimer()
        ' The timer starts first, and then the first refresh runs on the calling thread, so the
        ' first load has been attempted when this returns. The result is False only when another
        ' refresh already holds _CacheLock.
        Return RefreshApplicationCache()

    End Function

    Private Shared Sub InitCacheRefreshTimer()

        'Timer Initialization

        If _CacheRefreshTimer IsNot Nothing Then Exit Sub

        ' The interval is in milliseconds: 3600 seconds * 1000 = 3,600,000 ms, one hour. AutoReset
        ' keeps its default of True, so Elapsed repeats every hour.
        _CacheRefreshTimer = New System.Timers.Timer(_CacheDurationInSeconds * 1000)

        ' Elapsed runs on a thread-pool thread and the Boolean result is discarded; a tick that
        ' comes while a refresh is still running gets False from TryEnter and does nothing.
        AddHandler _CacheRefreshTimer.Elapsed, Sub(s, e) RefreshApplicationCache()

        ' Enabling starts the countdown, so the first tick comes one interval after this call, not
        ' immediately.
        _CacheRefreshTimer.Enabled = True

    End Sub

    ''' <summary>
    ''' Runs every cache refresh in sequence and reports whether it got to run at all. True does not
    ''' mean every cache was reloaded, because each step can still skip itself on a 100 ms lock
    ''' timeout or a Nothing result.
    ''' </summary>
    Public Shared Function RefreshApplicationCache() As Boolean

        'This is the Application WideApplication or APP cahce.. contains, Cameras, Layouts, etc..
        'Be careful with it's performance on every APP cache reset.. Avoid doing heavy work in it, if possible.

        Dim lockTaken = False

        ' TryEnter without a timeout returns at once, so a concurrent caller does not wait for the
        ' running refresh and gets False instead.
        lockTaken = System.Threading.Monitor.TryEnter(_CacheLock)

        If lockTaken Then

            Try

                ' An exception from any step leaves the later steps unrun for this cycle and goes
                ' on to the caller; Finally still releases the monitor, so the next tick can try
                ' again.
                RefreshCameraCache()
                RefreshServerCache()
                RefreshLayoutCache()
                RefreshMapCache()
                RefreshProfileCache()
                RefreshDoorCache()
                RefreshTaskCache()
                RefreshTourCache()
                RefreshResourceGroupCache()

                RefreshCameraGroupCache()
                RefreshMapGroupCache()
                RefreshServerGroupCache()
                RefreshPermissionCache()
                ' Stays after RefreshServerCache because it walks the Servers dictionary that step
                ' has just rebuilt.
                RefreshHealthManager()

            Finally

                System.Threading.Monitor.Exit(_CacheLock)

            End Try

        End If

        Return lockTaken

    End Function

    Public Shared Sub RefreshHealthManager()
        ' The Try wraps the whole loop, so one server whose status update throws also stops the
        ' updates for the servers after it. If the server cache has never loaded, Servers is
        ' Nothing, and the exception is caught with only its message written to the console.
        Try

            For Each s As Server In Servers.Values

                Dim sc As New ServerConnection()
                sc.ServerID = s.ID
                sc.IPAddress = s.IPAddress
                sc.CommandPort = s.CommandPort
                ServerHealth.UpdateServerStatus(sc, Nothing)

            Next
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

    End Sub

    Private Shared Sub RefreshCameraCache()

        ' The read happens before the lock is requested, so the write lock is held only for
        ' building and swapping in the result; when the read returns Nothing the old cameras stay.
        Dim l = DataAccess.GetCameras(0, True)

        If l IsNot Nothing Then
            ' If the lock is not obtained within 100 ms, the list just read is discarded.
            If _CamerasLock.TryEnterWriteLock(_LockTimeout) Then
                Try

                    ' The new dictionary is assigned to _Cameras before the loop fills it, and the
                    ' Cameras property reads without the lock, so a reader at that moment can see
                    ' it partly filled.
                    _Cameras = New ConcurrentDictionary(Of Integer, Camera)

                    For Each c In l
                        ' TryAdd keeps the first camera for a given ID and ignores later ones with
                        ' the same ID.
                        _Cameras.TryAdd(c.ID, c)
                    Next

                Finally

                    _CamerasLock.ExitWriteLock()

                End Try
            End If
        End If

    End Sub


    Private Shared Sub RefreshServerCache()

        ' Same read-then-swap steps as RefreshCameraCache, applied to servers.
        Dim l = DataAccess.GetServers(True)

        If l IsNot Nothing Then
            If _ServersLock.TryEnterWriteLock(_LockTimeout) Then
                Try

                    _Servers = New ConcurrentDictionary(Of Integer, Server)

                    For Each s In l
                        _Servers.TryAdd(s.ID, s)
                    Next

                Finally

                    _ServersLock.ExitWriteLock()

                End Try
            End If
        End If

    End Sub

    Private Shared Sub RefreshLayoutCache()

        ' Layouts and layout groups take the same lock in two separate acquisitions, so in one
        ' cycle one can be reloaded while the other times out and keeps its older data.
        If _LayoutsLock.TryEnterWriteLock(_LockTimeout) Then
            Try

                ' Unlike the camera refresh, the data call runs while the write lock is held, and
                ' its result is assigned as it comes back, Nothing included; the map, profile,
                ' door, task and tour refreshes below work the same way.
                _Layouts = DataAccess.GetLayouts(0, VI.SortField.Name)

            Finally

                _LayoutsLock.ExitWriteLock()

            End Try
        End If

        If _LayoutsLock.TryEnterWriteLock(_LockTimeout) Then
            Try

                _LayoutGroups = DataAccess.GetLayoutGroups(0)

            Finally

                _LayoutsLock.ExitWriteLock()

            End Try
        End If

    End Sub

    Private Shared Sub RefreshMapCache()

        If _FacilityMapsLock.TryEnterWriteLock(_LockTimeout) Then
            Try

                _FacilityMaps = DataAccess.GetFacilityMaps(0, 0, VI.SortField.Name)

            Finally

                _FacilityMapsLock.ExitWriteLock()

            End Try
        End If

    End Sub

    Private Shared Sub RefreshProfileCache()

        ' Does the same work as the public RefreshProfiles, which can also be called on its own.
        If _ProfilesLock.TryEnterWriteLock(_LockTimeout) Then
            Try

                _Profiles = DataAccess.GetProfiles()

            Finally

                _ProfilesLock.ExitWriteLock()

            End Try
        End If

    End Sub

    Private Shared Sub RefreshDoorCache()

        If _DoorLock.TryEnterWriteLock(_LockTimeout) Then
            Try

                _Doors = DataAccess.GetDoors()

            Finally

                _DoorLock.ExitWriteLock()

            End Try
        End If

    End Sub

    Public Shared Function RefreshProfiles() As Boolean

        ' Runs outside _CacheLock, so it can overlap a full refresh; the two then compete for
        ' _ProfilesLock and the one that does not get it within 100 ms skips its reload.
        If _ProfilesLock.TryEnterWriteLock(_LockTimeout) Then
            Try

                _Profiles = DataAccess.GetProfiles()

            Finally

                _ProfilesLock.ExitWriteLock()

            End Try
        End If

        ' The result is True whether or not the lock was obtained and the profiles were reloaded.
        Return True

    End Function

    Private Shared Sub RefreshTaskCache()

        If _TaskLock.TryEnterWriteLock(_LockTimeout) Then
            Try

                _Tasks = DataAccess.GetTasks(0)

            Finally

                _TaskLock.ExitWriteLock()

            End Try
        End If

    End Sub
    Private Shared Sub RefreshTourCache()

        If _GuardTourLock.TryEnterWriteLock(_LockTimeout) Then
            Try

                _Tours = DataAccess.GetGuardTours()

            Finally

                _GuardTourLock.ExitWriteLock()

            End Try
        End If

    End Sub

    Private Shared Sub RefreshResourceGroupCache()

        If _ResourceGroupLock.TryEnterWriteLock(_LockTimeout) Then
            Try
                ' The loaded list replaces the field's reference, and the previous list object is
                ' left as it was for anyone still holding it.
                _ResourceGroups = Elvivex.LIB.CameraGroup.LoadAllResourceGroups()

            Finally

                _ResourceGroupLock.ExitWriteLock()

            End Try
        End If
    End Sub
    'Cached Groups for last user permissions

    Private Shared Sub RefreshCameraGroupCache()

        ' Camera, map and server group refreshes share _ResourceGroupLock with the resource
        ' group refresh, so any holder of that lock makes all four skip their reload for this
        ' cycle.
        If _ResourceGroupLock.TryEnterWriteLock(_LockTimeout) Then
            Try
                ' Clearing and refilling happen on the same dictionary, so CameraGroups readers
                ' see the contents change while the loop runs. If LoadAllCameraGroups throws after
                ' the Clear, the dictionary stays empty until a later refresh succeeds.
                _CameraGroups.Clear()
                For Each camGroup In Elvivex.LIB.CameraGroup.LoadAllCameraGroups()
                    ' TryAdd keeps the first group for each CameraGroupID and ignores later
                    ' duplicates.
                    _CameraGroups.TryAdd(camGroup.CameraGroupID, camGroup)
                Next
            Finally

                _ResourceGroupLock.ExitWriteLock()

            End Try
        End If
    End Sub

    Private Shared Sub RefreshMapGroupCache()

        If _ResourceGroupLock.TryEnterWriteLock(_LockTimeout) Then
            Try
                ' Same clear-and-refill steps as the camera groups, keyed by FacilityMapGroupID.
                _MapGroups.Clear()
                For Each mapGroup In Elvivex.LIB.FacilityMapGroup.LoadAllFacilityMapGroups()
                    _MapGroups.TryAdd(mapGroup.FacilityMapGroupID, mapGroup)
                Next
            Finally

                _ResourceGroupLock.ExitWriteLock()

            End Try
        End If
    End Sub

    Private Shared Sub RefreshServerGroupCache()

        If _ResourceGroupLock.TryEnterWriteLock(_LockTimeout) Then
            Try
                ' Same clear-and-refill steps again, keyed by ServerGroupID.
                _ServerGroups.Clear()
                For Each srvGroup In Elvivex.LIB.ServerGroup.LoadAllServerGroups()
                    _ServerGroups.TryAdd(srvGroup.ServerGroupID, srvGroup)
                Next
            Finally

                _ResourceGroupLock.ExitWriteLock()

            End Try
        End If
    End Sub


    Private Shared Sub RefreshPermissionCache()

        ' Loads the whole user, group and permission setup in one stored procedure call and keeps
        ' the raw DataSet, which every User, Group and permission lookup in this class reads from.
        If _PermissionCacheLock.TryEnterWriteLock(_LockTimeout) Then
            Try
                Dim sqlCmd As String = String.Format("usp_Server_Get_User_Setup 0, 410")
                ' The query runs while _PermissionCacheLock is held, but the lookups do not take
                ' that lock; they only see the change once _DataSet is reassigned below.
                Dim ds As DataSet = Elvivex.LIB.SQLDB.VIExecuteDateset(sqlCmd, "", 0)
                ' _DataSet is replaced after this check, so lookups on other threads never see
                ' the new set before its tables are named. With any other table count the
                ' tables keep their default names, Tables("Users") and the rest return
                ' Nothing, and every lookup in this class returns an empty list or Nothing
                ' until the next refresh.
                If ds IsNot Nothing AndAlso ds.Tables.Count = 6 Then
                    ds.Tables(0).TableName = "Customers"
                    ds.Tables(1).TableName = "Users"
                    ds.Tables(2).TableName = "Groups"
                    ds.Tables(3).TableName = "UserAssignment"
                    ds.Tables(4).TableName = "Permissions"
                    ds.Tables(5).TableName = "UserResourcePermissions"
                End If
                ' If ds is Nothing, _DataSet becomes Nothing as well, and every lookup returns an
                ' empty list or Nothing until a later refresh loads a set.
                _DataSet = ds

            Finally

                _PermissionCacheLock.ExitWriteLock()

            End Try
        End If

    End Sub

    Public Shared Function UpdateServerCache(ByRef updatedServer As Server) As Boolean

        ' Replaces a cached server with a new object only when that ID is already cached; an
        ' unknown ID returns False and is not added. The change lasts until the next refresh
        ' rebuilds the dictionary.
        Dim success = False
        Dim id As Integer = updatedServer.ID
        Dim oldServer As Server = Nothing

        ' The server cache must have been loaded first; before that _Servers is Nothing and this
        ' dereference throws.
        If _Servers.TryGetValue(id, oldServer) Then
            ' TryUpdate swaps only if the entry still equals oldServer, so if another thread
            ' replaced it after TryGetValue, the call returns False and this update is not
            ' applied.
            success = _Servers.TryUpdate(id, updatedServer, oldServer)
        End If

        Return success

    End Function

    Public Shared Function UpdateCameraCache(ByRef updatedCamera As Camera) As Boolean

        ' Same replace-only rule as UpdateServerCache, applied to cameras.
        Dim success = False
        Dim id As Integer = updatedCamera.ID
        Dim oldCamera As Camera = Nothing

        If _Cameras.TryGetValue(id, oldCamera) Then
            success = _Cameras.TryUpdate(id, updatedCamera, oldCamera)
        End If

        Return success

    End Function

    Public Shared Function UpdateLayoutCache(ByRef updatedLayout As Layout) As Boolean

        ' Unlike the server and camera updates, an unknown layout ID is added, so this also
        ' inserts a newly created layout.
        Dim success = False
        Dim id As Integer = updatedLayout.ID
        Dim oldLayout As Layout = Nothing

        If _Layouts.TryGetValue(id, oldLayout) Then

            success = _Layouts.TryUpdate(id, updatedLayout, oldLayout)

        Else

            ' TryAdd returns False if another thread added the same ID after TryGetValue found
            ' nothing.
            success = _Layouts.TryAdd(id, updatedLayout)

        End If

        Return success

    End Function

End Class
