' Holds one facility map image with its pixel size and the items placed on it, exposed as a data
' contract. The constructor copies its arguments and then loads the map's items from DataAccess
' using the map ID, so creating an instance reads from the data layer. Two private helpers scale
' per-thousand coordinate strings to pixel sizes and look up a door ID by name in the door cache.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.Serialization

<DataContract()> _
Public Class FacilityMap
    Private _FacilityMapID As Integer = 0
    Private _FacilityMapItems As New ConcurrentDictionary(Of Integer, FacilityMapItem)
    Private _FacilityName As String = String.Empty
    Private _ImageData As Byte()
    Private _ImageHeight As Integer = 0
    Private _ImageWidth As Integer = 0
    Private _ServerID As Integer = 0
    Private _ProfileID As Integer = 0

    Public Sub New(facilityMapID As Integer, facilityName As String, imageData() As Byte, imageHeight As Integer, imageWidth As Integer, serverID As Integer, profileID As Integer)
        _FacilityMapID = facilityMapID
        _FacilityName = facilityName
        _ImageData = imageData
        _ImageHeight = imageHeight
        _ImageWidth = imageWidth
        _ServerID = serverID
        _ProfileID = profileID
        _FacilityMapItems = DataAccess.GetFacilityMapItems(facilityMapID)
    End Sub
    ''' <summary>
    ''' The setter discards its value, so the contract value always comes from the field the
    ''' constructor set; the other contract properties here work the same way.
    ''' </summary>
    <DataMember()> _
     Public Property ID() As Integer
        Get

            Return _FacilityMapID
        End Get
        Set(value As Integer)
        End Set
    End Property
    <DataMember()> _
    Public Property Name() As String
        Get

            Return _FacilityName
        End Get
        Set(value As String)
        End Set
    End Property
    ''' <summary>
    ''' Carries no DataMember, so the image bytes stay out of serialized output; the getter returns
    ''' the array the constructor was given.
    ''' </summary>
    ReadOnly Property ImageData() As Byte()
        Get
            Return _ImageData
        End Get
    End Property
    <DataMember()> _
    Public Property ImageHeight() As Integer
        Get
            Return _ImageHeight
        End Get
        Set(value As Integer)
        End Set
    End Property
    <DataMember()> _
    Public Property ImageWidth() As Integer
        Get
            Return _ImageWidth
        End Get
        Set(value As Integer)
        End Set
    End Property
    ''' <summary>
    ''' Builds a new List from the dictionary values on each read, so changes to the returned list
    ''' do not reach the map, and order follows dictionary enumeration.
    ''' </summary>
    <DataMember()> _
     Public Property MapItems() As List(Of FacilityMapItem)
        Get
            'returns a list of FacilityMapItem objects
            Return _FacilityMapItems.Values.ToList()
        End Get
        Set(value As List(Of FacilityMapItem))
        End Set
    End Property
    <DataMember()> _
     Public Property ServerID() As Integer
        Get
            Return _ServerID
        End Get
        Set(value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' Scales a comma list of per-thousand values: positions 0 and 2 use the width, the others the
    ''' height. With '250,500,750,1000', width 800 and height 600 the result is '200,300,600,600'.
    ''' The Double quotient is rounded by Convert.ToInt32, and an empty or non-numeric part makes it
    ''' throw.
    ''' </summary>
    Private Function TranslateRawCoords(rawCoordinates As String, imageWidth As Integer, imageHeight As Integer) As String
        Dim coordinates() As String = rawCoordinates.Split(",")
        Dim result() As String = Nothing
        If coordinates.Length > 0 Then
            ReDim result(coordinates.Length - 1)
            For i = 0 To coordinates.Length - 1
                Dim coord As Integer = Convert.ToInt32(coordinates(i))
                Dim translatedCoord As Integer
                If i = 0 Or i = 2 Then
                    translatedCoord = Convert.ToInt32(coord * imageWidth / 1000)
                Else
                    translatedCoord = Convert.ToInt32(coord * imageHeight / 1000)
                End If
                result(i) = translatedCoord.ToString
            Next
        End If
        Return String.Join(",", result)
    End Function
    ''' <summary>
    ''' Scans every cached door with a case-sensitive match and does not stop at the first hit, so
    ''' with duplicate names the last one enumerated wins; 0 means no match.
    ''' </summary>
    Private Function GetDoorIDByName(doorName As String) As Integer
        Dim result As Integer = 0
        For Each door As Door In CacheManager.Doors.Values
            If door.Name.Equals(doorName) Then
                result = door.ID
            End If
        Next
        Return result
    End Function

End Class
