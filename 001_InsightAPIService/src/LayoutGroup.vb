' Represents a named group of layouts on one server and serializes itself to JSON. The constructor
' loads the group's layouts from DataAccess. The public read-only properties are not data members;
' serialization goes through the private members itemID, sid, itemName and layouts plus the
' constant dataType. The layouts member lists only the dictionary keys, not the layout contents.
' CompareTo orders groups by name.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Linq
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text

<DataContract()>
Public Class LayoutGroup
    Implements IComparable
    Private _LayoutGroupID As Integer
    Private _Name As String
    Private _ServerID As Integer
    Private _Layouts As ConcurrentDictionary(Of Integer, Layout)
    ReadOnly Property LayoutGroupID As Integer
        Get
            Return _LayoutGroupID
        End Get
    End Property
    ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
    ReadOnly Property ServerID As Integer
        Get
            Return _ServerID
        End Get
    End Property
    Public Function GetLayouts() As ConcurrentDictionary(Of Integer, Layout)
        Return _Layouts
    End Function
    Public Sub New(layoutGroupID As Integer, layoutName As String, serverID As Integer)
        _LayoutGroupID = layoutGroupID
        _Name = layoutName
        _ServerID = serverID
        _Layouts = DataAccess.GetLayoutsByLayoutGroupID(_LayoutGroupID)
    End Sub
    ''' <summary>
    ''' Serializes the runtime type with DataContractJsonSerializer and decodes the buffer as UTF-8,
    ''' so the JSON carries only the DataMember properties below.
    ''' </summary>
    Public Function SerializeToJson() As String
        Dim ser As New DataContractJsonSerializer(Me.GetType)
        Dim ms As New MemoryStream()
        ser.WriteObject(ms, Me)
        Dim result As String = System.Text.Encoding.UTF8.GetString(ms.ToArray)
        ms.Close()
        Return result
    End Function
    ''' <summary>
    ''' DataContract serializers read private members marked DataMember, so these private names
    ''' appear in the JSON; here the Integer ID is converted to a String.
    ''' </summary>
    <DataMember()>
    Private Property itemID() As String
        Get
            Return _LayoutGroupID
        End Get
        Set(value As String)
        End Set
    End Property
    <DataMember()>
    Private Property sid() As Long
        Get
            Return _ServerID
        End Get
        Set(value As Long)
        End Set
    End Property
    <DataMember()>
    Private Property itemName() As String
        Get
            Return _Name
        End Get
        Set(value As String)
        End Set
    End Property
    <DataMember()>
    Public Property dataType() As String
        Get
            Return "layoutGroup"
        End Get
        Set(value As String)
        End Set
    End Property
    <DataMember()>
    Private Property layouts() As String
        Get
            Return GetLayoutList(_Layouts)
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
    ''' <summary>
    ''' Joins the keys with commas in dictionary enumeration order, so keys 3 and 7 give '3,7'. An
    ''' empty dictionary gives an empty string.
    ''' </summary>
    Private Function GetLayoutList(layouts As ConcurrentDictionary(Of Integer, Layout)) As String
        If layouts.Count = 0 Then
            Return String.Empty
        Else
            Dim result() As String = Array.ConvertAll(Of Integer, String)(layouts.Keys.ToArray, AddressOf cString)
            Return String.Join(",", result)
        End If
    End Function
    Private Function cString(ByVal int As Integer) As String
        Return int.ToString
    End Function
    ''' <summary>
    ''' Nothing sorts before any group and other types throw ArgumentException. Names are compared
    ''' with String.CompareTo, which is culture-sensitive.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If IsNothing(obj) Then
            Return 1
        End If
        Dim other As LayoutGroup = TryCast(obj, LayoutGroup)
        If other IsNot Nothing Then
            Return Me.Name.CompareTo(other.Name)
        Else
            Throw New ArgumentException("Object is not a LayoutGroup")
        End If
    End Function
End Class
