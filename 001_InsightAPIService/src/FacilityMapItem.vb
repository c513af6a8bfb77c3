' Describes one item placed on a facility map, with its link, stored position, direction, length,
' free-form data and coordinate string, as a data contract. Positions are stored per thousand of
' the map size. The XPos and YPos getters fetch the owning map through DataAccess on every read
' and scale the stored value to that map's image size, falling back to the raw value when no map
' is returned. All other properties return constructor values and discard writes.
Imports System.Runtime.Serialization

<DataContract()> _
Public Class FacilityMapItem
    Private _ItemID As Integer = 0
    Private _FacilityMapID As Integer = 0
    Private _LinkID As Integer = 0
    Private _LinkType As Integer = 0
    Private _XPos As Integer = 0
    Private _YPos As Integer = 0
    Private _Direction As Integer = 0
    Private _Length As Integer = 0
    Private _ItemData As String = String.Empty
    Private _Coords As String = Nothing
    Public Sub New(itemID As Integer, facilityMapID As Integer, linkID As Integer, linkType As Integer, xPos As Integer, yPos As Integer, direction As Integer, length As Integer, itemData As String, coords As String)
        _ItemID = itemID
        _FacilityMapID = facilityMapID
        _LinkID = linkID
        _LinkType = linkType
        _XPos = xPos
        _YPos = yPos
        _Direction = direction
        _Length = length
        _ItemData = itemData
        _Coords = coords
    End Sub
    <DataMember()> _
     Public Property ID() As Integer
        Get
            Return _ItemID
        End Get
        Set(value As Integer)
        End Set
    End Property
    <DataMember()> _
     Public Property FacilityMapID() As Integer
        Get
            Return _FacilityMapID
        End Get
        Set(value As Integer)
        End Set
    End Property
    <DataMember()> _
     Public Property LinkID() As Integer
        Get
            Return _LinkID
        End Get
        Set(value As Integer)
        End Set
    End Property
    <DataMember()> _
     Public Property LinkType() As Integer
        Get
            Return _LinkType
        End Get
        Set(value As Integer)
        End Set
    End Property
    ''' <summary>
    ''' Each read calls DataAccess.GetFacilityMap, so serializing a map with many items performs one
    ''' lookup per item for each coordinate.
    ''' </summary>
    <DataMember()> _
     Public Property XPos() As Integer
        Get
            'calculate based on mapWidth
            Dim map As FacilityMap = DataAccess.GetFacilityMap(_FacilityMapID)
            If map IsNot Nothing Then
                Return GetItemXPosition(map.ImageWidth)
            Else
                Return _XPos
            End If
        End Get
        Set(value As Integer)
        End Set
    End Property
    <DataMember()> _
     Public Property YPos() As Integer
        Get
            'calculate based on mapHeight
            Dim map As FacilityMap = DataAccess.GetFacilityMap(_FacilityMapID)
            If map IsNot Nothing Then
                Return GetItemYPosition(map.ImageHeight)
            Else
                Return _YPos
            End If
        End Get
        Set(value As Integer)
        End Set
    End Property
    <DataMember()> _
     Public Property ItemData() As String
        Get
            Return _ItemData
        End Get
        Set(value As String)
        End Set
    End Property
    <DataMember()> _
     Public Property Direction() As Integer
        Get
            Return _Direction
        End Get
        Set(value As Integer)
        End Set
    End Property
    <DataMember()> _
     Public Property Length() As Integer
        Get
            Return _Length
        End Get
        Set(value As Integer)
        End Set
    End Property
    <DataMember()> _
     Public Property Coordinates() As String
        Get
            Return _Coords
        End Get
        Set(value As String)
        End Set
    End Property
    ''' <summary>
    ''' The '/' quotient is a Double that is converted back to Integer on return, with rounding. For
    ''' _XPos 333 and width 1024 the quotient is 340.992, returned as 341. The product uses Integer
    ''' arithmetic and can overflow for large inputs.
    ''' </summary>
    Public Function GetItemXPosition(mapWidth As Integer) As Integer
        Return (Me._XPos * mapWidth) / 1000
    End Function
    ''' <summary>
    ''' Same scaling against the height: _YPos 500 with height 768 gives 384.
    ''' </summary>
    Public Function GetItemYPosition(mapHeight As Integer) As Integer
        Return (Me._YPos * mapHeight) / 1000
    End Function
End Class
