' Represents a customer's user group, with an Active Directory origin, a task flag, an admin flag
' and audit fields, as a data contract. The constructor gives each new group a GroupID from
' VI.GetUniqueLongID, customer 0, an empty name and tasks enabled. The string setters turn Nothing
' into an empty string, so only a string field that was never assigned can read as Nothing.
Imports System.Runtime.Serialization
Imports Elvivex.LIB

<DataContract()> _
     Public Class Group
    Private _GroupID As Int64
    Private _CustomerID As Int64
    Private _GroupName As String
    Private _FromActiveDirectory As Boolean
    Private _ActiveDirectoryDomain As String
    Private _TaskEnabled As Boolean
    Private _CreatedDate As DateTime
    Private _CreatedBy As String
    Private _LastUpdatedDate As DateTime
    Private _LastUpdatedBy As String
    Private _IsAdmin As Boolean

    ''' <summary>
    ''' These defaults apply only when this constructor runs. A DataContract serializer creates
    ''' instances without calling constructors, so a deserialized group keeps what the payload
    ''' supplies and type defaults otherwise; for example, TaskEnabled is False if it is absent.
    ''' </summary>
    Public Sub New()
        Me.GroupID = VI.GetUniqueLongID
        Me.CustomerID = 0
        ' Goes through the setter. ActiveDirectoryDomain, CreatedBy and LastUpdatedBy are not
        ' assigned here and start as Nothing.
        Me.GroupName = String.Empty
        Me.TaskEnabled = True
    End Sub
    <DataMember()> _
    Public Property GroupID() As Int64
        Get
            Return Me._GroupID
        End Get
        Set(ByVal Value As Int64)
            Me._GroupID = Value
        End Set
    End Property
    <DataMember()> _
    Public Property CustomerID() As Int64
        Get
            Return Me._CustomerID
        End Get
        Set(ByVal Value As Int64)
            Me._CustomerID = Value
        End Set
    End Property
    ''' <summary>
    ''' The constructor does not set IsAdmin, so a new group starts as non-admin.
    ''' </summary>
    <DataMember()> _
    Public Property IsAdmin() As Boolean
        Get
            Return Me._IsAdmin
        End Get
        Set(ByVal Value As Boolean)
            Me._IsAdmin = Value
        End Set
    End Property
    <DataMember()> _
    Public Property GroupName() As String
        Get
            Return Me._GroupName
        End Get
        Set(ByVal Value As String)
            ' Nothing is stored as String.Empty so readers can compare or concatenate without a
            ' null check; the other string setters follow the same rule.
            If Value Is Nothing Then
                _GroupName = String.Empty
            Else
                Me._GroupName = Value
            End If
        End Set
    End Property
    <DataMember()> _
    Public Property FromActiveDirectory() As Boolean
        Get
            Return Me._FromActiveDirectory
        End Get
        Set(ByVal Value As Boolean)
            Me._FromActiveDirectory = Value
        End Set
    End Property
    <DataMember()> _
    Public Property ActiveDirectoryDomain() As String
        Get
            Return Me._ActiveDirectoryDomain
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Me._ActiveDirectoryDomain = String.Empty
            Else
                Me._ActiveDirectoryDomain = Value
            End If
        End Set
    End Property
    <DataMember()> _
    Public Property TaskEnabled() As Boolean
        Get
            Return Me._TaskEnabled
        End Get
        Set(ByVal Value As Boolean)
            Me._TaskEnabled = Value
        End Set
    End Property
    ''' <summary>
    ''' The audit dates get no defaults here, so a date that was never set reads as
    ''' DateTime.MinValue.
    ''' </summary>
    <DataMember()> _
    Public Property CreatedDate() As DateTime
        Get
            Return Me._CreatedDate
        End Get
        Set(ByVal Value As DateTime)
            Me._CreatedDate = Value
        End Set
    End Property
    <DataMember()> _
    Public Property CreatedBy() As String
        Get
            Return Me._CreatedBy
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Me._CreatedBy = String.Empty
            Else
                Me._CreatedBy = Value
            End If
        End Set
    End Property
    <DataMember()> _
    Public Property LastUpdatedDate() As DateTime
        Get
            Return Me._LastUpdatedDate
        End Get
        Set(ByVal Value As DateTime)
            Me._LastUpdatedDate = Value
        End Set
    End Property
    <DataMember()> _
    Public Property LastUpdatedBy() As String
        Get
            Return Me._LastUpdatedBy
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Me._LastUpdatedBy = String.Empty
            Else
                Me._LastUpdatedBy = Value
            End If
        End Set
    End Property
End Class
