Imports System.Runtime.Serialization
Imports Videoinsight.LIB

''' <summary>
''' Base for permission records. KnownType lets a member typed as Permission carry the listed
''' subclasses through data contract serialization.
''' </summary>
<DataContract()>
<KnownType(GetType(CameraPermission))>
<KnownType(GetType(ResourcePermission))>
<KnownType(GetType(AdminPermission))>
Public Class Permission
    Private _PermissionID As Int64
    Private _CreatedDate As DateTime
    Private _CreatedBy As String
    ''' <summary>
    ''' New instances get a generated ID. Deserialization skips constructors, so a received
    ''' permission keeps the ID from its input.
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
            ' CreatedBy accepts Nothing as is, unlike the string setters in Group.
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
    ''' This implicitly calls the base constructor, so each new ResourcePermission also gets a
    ''' generated PermissionID.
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
