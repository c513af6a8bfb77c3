' Stand-in of the external library: ids, enums, the camera-type catalogue and the group loaders
' the service calls.
Imports System.Threading

Partial Public Module VI

    Private _LastID As Long = Date.UtcNow.Ticks

    ''' <summary>A process-wide unique, increasing id.</summary>
    Public Function GetUniqueLongID() As Long
        Return Interlocked.Increment(_LastID)
    End Function

    Public Enum SortField
        Name = 1
    End Enum

End Module

Partial Public Class VITypes
    Public Enum Resolution
        LOW = 0
        NORMAL = 1
        HIGH = 2
    End Enum

    Public Enum VideoQuality
        LOW = 0
        NORMAL = 1
        HIGH = 2
    End Enum

    Public Enum eImageTransformMethod
        eImageTransformNone = 0
    End Enum
End Class

Partial Public Class MediaShare
    ''' <summary>Video compression, as the four-character code read as a little-endian Integer.</summary>
    Public Enum FourCCValue
        MJPG = &H47504A4D
        H264 = &H34363248
        H265 = &H35363248
        MP4V = &H5634504D
    End Enum
End Class

''' <summary>The camera-type catalogue, by type key: GENERIC_PTZ is the PTZ camera; every other type is fixed.</summary>
Public Class IPCType
    Private Shared ReadOnly _PtzTypeKeys As String() = {"GENERIC_PTZ"}

    Public Property TypeKey As String

    Public ReadOnly Property IsPTZ As Boolean
        Get
            Return _PtzTypeKeys.Contains(TypeKey)
        End Get
    End Property

    Public Shared Function GetIPCType(typeKey As String) As IPCType
        Return New IPCType With {.TypeKey = typeKey}
    End Function
End Class

Public Class Camera
    ''' <summary>A panomorph (360) lens is named in the camera's multicast field as "PANOMORPH...".</summary>
    Public Shared Function IsPanomorphCameraEx(multiBroadCastIP As String) As Boolean
        Return multiBroadCastIP IsNot Nothing AndAlso multiBroadCastIP.StartsWith("PANOMORPH", StringComparison.OrdinalIgnoreCase)
    End Function
End Class

''' <summary>Groups are read from the tables of the same names (ID, Name).</summary>
Public Class CameraGroup
    Public Property CameraGroupID As Integer
    Public Property Name As String

    Public Shared Function LoadAllCameraGroups() As List(Of CameraGroup)
        Return GroupRows("CameraGroups").Select(Function(r) New CameraGroup With {.CameraGroupID = CInt(r("ID")), .Name = r("Name").ToString}).ToList()
    End Function

    Public Shared Function LoadAllResourceGroups() As List(Of Object)
        Return GroupRows("ResourceGroups").Select(Function(r) CObj(New CameraGroup With {.CameraGroupID = CInt(r("ID")), .Name = r("Name").ToString})).ToList()
    End Function

    Friend Shared Function GroupRows(table As String) As IEnumerable(Of DataRow)
        Dim ds As DataSet = SQLDB.VIExecuteDatesetE("SELECT ID, Name FROM " & table, "", 0)
        If ds Is Nothing OrElse ds.Tables.Count = 0 Then Return New DataRow() {}
        Return ds.Tables(0).Rows.Cast(Of DataRow)()
    End Function
End Class

Public Class FacilityMapGroup
    Public Property FacilityMapGroupID As Integer
    Public Property Name As String

    Public Shared Function LoadAllFacilityMapGroups() As List(Of FacilityMapGroup)
        Return CameraGroup.GroupRows("FacilityMapGroups").Select(Function(r) New FacilityMapGroup With {.FacilityMapGroupID = CInt(r("ID")), .Name = r("Name").ToString}).ToList()
    End Function
End Class

Public Class ServerGroup
    Public Property ServerGroupID As Integer
    Public Property Name As String

    Public Shared Function LoadAllServerGroups() As List(Of ServerGroup)
        Return CameraGroup.GroupRows("ServerGroups").Select(Function(r) New ServerGroup With {.ServerGroupID = CInt(r("ID")), .Name = r("Name").ToString}).ToList()
    End Function
End Class
