' Turns a comma-separated layout definition string into typed layout items for serialization. The
' constructor stores the definition and passes it to CreateLayoutItems, which classifies each
' entry with GetItemTypeFromDefinition. It then builds a camera, camera tour, static image, URL or
' plain item, reading the camera cache and, for static images, the file system. LayoutItem is the
' serialized base. Each subclass parses its own part of the entry: a tour extracts its name and
' camera list, and a static image loads its file as Base64.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.Serialization

<DataContract()> _
Public Class Layout
    Private _LayoutDefinition As String = String.Empty
    Private _LayoutID As Integer = 0
    Private _LayoutItems As New List(Of LayoutItem)
    Private _LayoutType As Integer = 0
    Private _Name As String = String.Empty
    Private _ServerID As Integer = 0
    Private _Description As String = String.Empty
    Private _Definition As String = String.Empty
    ''' <summary>
    ''' Parsing runs during construction, so a tour entry whose camera part is not numeric throws
    ''' out of this constructor.
    ''' </summary>
    Public Sub New(layoutID As Integer, serverID As Integer, layoutName As String, layoutType As Integer, layoutDefinition As String, description As String)
        _LayoutID = layoutID
        _ServerID = serverID
        _Name = layoutName
        _LayoutType = layoutType
        _LayoutDefinition = layoutDefinition
        _Description = description
        CreateLayoutItems(layoutDefinition)
    End Sub
    ''' <summary>
    ''' The checks run in a fixed order and the first match decides. '{URL:x}' is URL even though it
    ''' contains '{', and '{FILE:a.png}' is StaticImage. '{Lobby*1-5*2-7*}' reaches the '{' test
    ''' before the '-' test, so it is CameraTour. '2-15' splits into 2 and 15, both numeric, so it
    ''' is Camera, while 'a-15' stays Unknown. Matching is case-sensitive, so a lowercase '{url:x}'
    ''' falls through to CameraTour.
    ''' </summary>
    Public Shared Function GetItemTypeFromDefinition(definition As String) As LayoutItemType
        Dim result As LayoutItemType = LayoutItemType.Unknown
        If definition.Contains("URL") Then
            Return LayoutItemType.URL
        End If
        If definition.Contains("FILE") Then
            Return LayoutItemType.StaticImage
        End If
        If definition.Contains("{") Then
            Return LayoutItemType.CameraTour
        End If
        If definition.Contains("-") Then
            Dim containerRow As Integer = 0
            Dim cameraID As Integer = 0
            ' Contains('-') guarantees at least two parts, so index 1 exists. Parts after the
            ' second are ignored, so '2-15-3' is still Camera.
            If Integer.TryParse(definition.Split("-")(0), containerRow) AndAlso Integer.TryParse(definition.Split("-")(1), cameraID) Then
                Return LayoutItemType.Camera
            End If
        End If
        Return result
    End Function
    Public ReadOnly Property LayoutDefinition As String
        Get
            Return _LayoutDefinition
        End Get
    End Property
    <DataMember()>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
        End Set
    End Property
    <DataMember()>
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(value As String)
        End Set
    End Property
    <DataMember()>
    Public Property ServerID() As Integer
        Get
            Return _ServerID
        End Get
        Set(value As Integer)
        End Set

    End Property
    <DataMember()>
    Public Property ID() As Integer
        Get
            Return _LayoutID
        End Get
        Set(value As Integer)
        End Set
    End Property
    ''' <summary>
    ''' Returns the live list built in the constructor, whereas FacilityMap.MapItems returns a copy.
    ''' </summary>
    <DataMember()>
    Public Property LayoutItems() As List(Of LayoutItem)
        Get
            Return _LayoutItems
        End Get
        Set(value As List(Of LayoutItem))
        End Set
    End Property
    <DataMember()>
    Public Property LayoutType() As Integer
        Get
            Return _LayoutType
        End Get
        Set(value As Integer)
        End Set
    End Property
    ''' <summary>
    ''' Any '{' anywhere in the definition gives 't', so a layout that holds a file or URL entry
    ''' also reports 't'.
    ''' </summary>
    <DataMember()>
    Public Property DataType() As String
        Get
            If _LayoutDefinition.Contains("{") Then
                Return "t"  'tour
            Else
                Return "l"  'layout
            End If
        End Get
        Set(value As String)
        End Set
    End Property
    Private Sub CreateLayoutItems(layoutDefinition As String)
        ' Because the definition is split on commas, no single entry, including a tour or URL, can
        ' contain a comma. An empty definition gives one empty entry, which becomes a plain
        ' LayoutItem.
        Dim itemList() As String = layoutDefinition.Split(",")
        For Each item As String In itemList
            Dim itemType As LayoutItemType = GetItemTypeFromDefinition(item)
            Select Case itemType
                Case LayoutItemType.Blank
                    _LayoutItems.Add(New LayoutItem())
                Case LayoutItemType.Camera
                    Dim containerRow As Integer = 0
                    Dim cameraID As Integer = 0
                    Integer.TryParse(item.Split("-")(0), containerRow)
                    Integer.TryParse(item.Split("-")(1), cameraID)
                    ' A camera missing from CacheManager.Cameras still gets an item, with its ID
                    ' but no name, so every entry yields exactly one item.
                    If CacheManager.Cameras.ContainsKey(cameraID) Then
                        Dim cam As Camera = CacheManager.Cameras(cameraID)
                        _LayoutItems.Add(New CameraLayoutItem(cam.Name, cameraID))
                    Else
                        'create a default item and add the cameraID
                        Dim defaultItem As New CameraLayoutItem
                        defaultItem.CameraID = cameraID
                        _LayoutItems.Add(defaultItem)
                    End If
                Case LayoutItemType.CameraTour
                    _LayoutItems.Add(New CameraTourLayoutItem(item))
                Case LayoutItemType.StaticImage
                    'get file path
                    Dim imagePath As String = item.Replace("{file:", "").Replace("}", "")
                    _LayoutItems.Add(New StaticImageLayoutItem(imagePath))
                Case LayoutItemType.Unknown
                    _LayoutItems.Add(New LayoutItem())
                Case LayoutItemType.URL
                    Dim URL As String = item.ToLower.Replace("{url:", "").Replace("}", "")
                    _LayoutItems.Add(New URLLayoutItem(URL))
            End Select
        Next
    End Sub
End Class
''' <summary>
''' KnownType lets the serializer accept these subclasses wherever a LayoutItem is declared, as in
''' Layout.LayoutItems.
''' </summary>
<DataContract()>
<KnownType(GetType(CameraLayoutItem))>
<KnownType(GetType(CameraTourLayoutItem))>
<KnownType(GetType(StaticImageLayoutItem))>
<KnownType(GetType(URLLayoutItem))>
Public Class LayoutItem
    Private _Name As String
    Private _Type As Integer
    Public Sub New()
    End Sub
    Public Sub New(name As String, type As Integer)
        _Name = name
        _Type = type
    End Sub
    <DataMember()>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property
    <DataMember()>
    Public Property ItemType() As Integer
        Get
            Return _Type
        End Get
        Set(ByVal value As Integer)
            _Type = value
        End Set
    End Property
End Class
<DataContract()>
Public Class CameraLayoutItem
    Inherits LayoutItem
    Private _CameraID As Integer
    Public Sub New()
        MyBase.ItemType = 1
    End Sub
    Public Sub New(name As String, cameraID As Integer)
        MyBase.Name = name
        MyBase.ItemType = LayoutItemType.Camera
        _CameraID = cameraID
    End Sub
    <DataMember()>
    Public Property CameraID() As Integer
        Get
            Return _CameraID
        End Get
        Set(value As Integer)
            _CameraID = value
        End Set
    End Property
End Class
<DataContract()>
Public Class CameraTourLayoutItem
    Inherits LayoutItem
    Private _CameraIDList As List(Of Integer)
    Private _CameraCSL As String = String.Empty
    Public Sub New()
        ItemType = LayoutItemType.CameraTour
    End Sub
    ''' <summary>
    ''' For '{Lobby*1-5*2-7*}' this gives the name 'Lobby', the CSL '5,7' and the camera list 5 and
    ''' 7.
    ''' </summary>
    Public Sub New(definition As String)
        Name = GetTourName(definition)
        ItemType = LayoutItemType.CameraTour
        _CameraCSL = GetCameraCSL(definition)
        _CameraIDList = GetCameraList(definition)
    End Sub
    <DataMember()>
    Public Property Cameras() As List(Of Integer)
        Get
            Return _CameraIDList
        End Get
        Set(value As List(Of Integer))
        End Set
    End Property
    ''' <summary>
    ''' Takes the trimmed text between the first '{' and the first '*'. Without a '{', or when no
    ''' '*' follows it, the name stays empty.
    ''' </summary>
    Private Function GetTourName(TourList As String) As String
        Dim result As String = String.Empty
        Dim pStart As Integer = TourList.IndexOf("{") + 1
        Dim pEnd As Integer = TourList.IndexOf("*")
        If pStart > 0 AndAlso pEnd >= pStart Then
            result = TourList.Substring(pStart, pEnd - pStart).Trim
        End If
        Return result
    End Function

    ''' <summary>
    ''' Works on the text between the first and last '*', splits it on '*' and keeps what follows
    ''' the first '-' in each piece. With no '*' at all it returns an empty string.
    ''' </summary>
    Private Function GetCameraCSL(TourList As String) As String
        Dim pStart As Integer = TourList.IndexOf("*") + 1
        Dim pEnd As Integer = TourList.LastIndexOf("*")
        If pStart < 0 OrElse pEnd < 0 Then
            Return String.Empty
        End If
        Dim sectionString As String = TourList.Substring(pStart, pEnd - pStart).Trim
        Dim pArr() As String = sectionString.Split("*")
        Dim result As String = String.Empty
        For i As Integer = 0 To pArr.Length - 1
            Dim str As String = pArr(i)
            str = str.Substring(str.IndexOf("-") + 1).Trim
            If result = String.Empty Then
                result = str
            Else
                result = result & "," & str
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Parses the same section as GetCameraCSL but converts each camera part with Convert.ToInt32,
    ''' which throws on a non-numeric part.
    ''' </summary>
    Private Function GetCameraList(TourList As String) As List(Of Integer)
        Dim result As New List(Of Integer)
        Dim pStart As Integer = TourList.IndexOf("*") + 1
        Dim pEnd As Integer = TourList.LastIndexOf("*")
        If pStart < 0 OrElse pEnd < 0 Then
            Return result
        End If
        Dim sectionString As String = TourList.Substring(pStart, pEnd - pStart).Trim
        Dim pArr() As String = sectionString.Split("*")
        For i As Integer = 0 To pArr.Length - 1
            Dim str As String = pArr(i)
            Dim cameraid = Convert.ToInt32(str.Substring(str.IndexOf("-") + 1).Trim)
            result.Add(cameraid)
        Next
        Return result
    End Function
End Class
<DataContract()>
Public Class StaticImageLayoutItem
    Inherits LayoutItem
    Private _ImagePath As String
    Private _BaseImage As String
    Public Sub New()
        ItemType = LayoutItemType.StaticImage
    End Sub
    ''' <summary>
    ''' Any failure reading the file, such as a missing path or denied access, is caught and leaves
    ''' BaseImage Nothing. ImagePath keeps the value passed in, prefix included.
    ''' </summary>
    Public Sub New(imagePath As String)
        ItemType = LayoutItemType.StaticImage
        _ImagePath = imagePath
        Dim imageString As String = imagePath
        imageString = imageString.Replace("{FILE:", "").Trim()
        Dim imageBytes() As Byte
        Dim imageData As String
        Try
            imageBytes = System.IO.File.ReadAllBytes(imageString)
            imageData = Convert.ToBase64String(imageBytes)
        Catch ex As Exception
            imageData = Nothing
        End Try
        _BaseImage = imageData
    End Sub
    <DataMember()>
    Public Property ImagePath() As String
        Get
            Return _ImagePath
        End Get
        Set(value As String)
            _ImagePath = value
        End Set
    End Property
    <DataMember()>
    Public Property BaseImage() As String
        Get
            Return _BaseImage
        End Get
        Set(value As String)
            _BaseImage = value
        End Set
    End Property
End Class
<DataContract()>
Public Class URLLayoutItem
    Inherits LayoutItem
    Private _URL As String
    Public Sub New()
        ItemType = LayoutItemType.URL
    End Sub
    Public Sub New(url As String)
        ItemType = LayoutItemType.URL
        _URL = url
    End Sub
    <DataMember()>
    Public Property URL() As String
        Get
            Return _URL
        End Get
        Set(value As String)
        End Set
    End Property
End Class
