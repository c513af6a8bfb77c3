' Holds one guard tour task: identity, server, name, type, time window, a destination type and
' list, and three generic string and three generic integer parameters. The parameterless
' constructor leaves every field at its default, and the full one copies each argument into its
' field. Apart from a few conversions, every property is a direct get and set over its field.
Imports System.Runtime.Serialization

''' <summary>
''' A guard tour task. Every property but IsNoteRequired (a view over IntParam3) is a DataMember.
''' </summary>
<DataContract()> _
Public Class GuardTourItem
    Private _ClientTaskID As Integer
    Private _ServerID As Integer
    Private _Name As String
    Private _TaskType As Integer
    Private _StartTime As DateTime
    Private _EndTime As DateTime
    Private _DestinationType As Integer
    Private _DestinationList As String
    Private _StrParam1 As String
    Private _StrParam2 As String
    Private _StrParam3 As String
    Private _IntParam1 As Integer
    Private _IntParam2 As Integer
    Private _IntParam3 As Integer
    Public Sub New()
    End Sub
    Public Sub New(clientTaskID As Integer, serverID As Integer, name As String, taskType As Integer, startTime As DateTime, endTime As DateTime, destinationType As Integer, _
                   destinationList As String, strParam1 As String, strParam2 As String, strParam3 As String, intParam1 As Integer, intParam2 As Integer, intParam3 As Integer)
        _ClientTaskID = clientTaskID
        _ServerID = serverID
        _Name = name
        _TaskType = taskType
        _StartTime = startTime
        _EndTime = endTime
        _DestinationType = destinationType
        _DestinationList = destinationList
        _StrParam1 = strParam1
        _StrParam2 = strParam2
        _StrParam3 = strParam3
        _IntParam1 = intParam1
        _IntParam2 = intParam2
        _IntParam3 = intParam3
    End Sub
    ''' <summary>
    ''' Exposed as GuardTourID but backed by _ClientTaskID, which the constructor fills from
    ''' clientTaskID.
    ''' </summary>
    <DataMember()> _
    Public Property GuardTourID() As Integer
        Get
            Return _ClientTaskID
        End Get
        Set(value As Integer)
            _ClientTaskID = value
        End Set
    End Property

    <DataMember()> _
    Public Property ServerID() As Integer
        Get
            Return _ServerID
        End Get
        Set(value As Integer)
            _ServerID = value
        End Set
    End Property
    <DataMember()> _
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property
    <DataMember()> _
    Public Property TaskType() As Integer
        Get
            Return _TaskType
        End Get
        Set(value As Integer)
            _TaskType = value
        End Set
    End Property
    ''' <summary>
    ''' StartTime and EndTime are stored as given; nothing here checks that the end comes after the
    ''' start.
    ''' </summary>
    <DataMember()> _
    Public Property StartTime() As DateTime
        Get
            Return _StartTime
        End Get
        Set(value As DateTime)
            _StartTime = value
        End Set
    End Property
    <DataMember()> _
    Public Property EndTime() As DateTime
        Get
            Return _EndTime
        End Get
        Set(value As DateTime)
            _EndTime = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as an Integer but exposed as a String. The getter formats the number, so 3 becomes
    ''' '3', and the setter converts back with CType. A non-numeric string such as 'abc' throws
    ''' InvalidCastException before assignment, so the old value stays.
    ''' </summary>
    <DataMember()> _
    Public Property DestinationType() As String
        Get
            Return CType(_DestinationType, String)
        End Get
        Set(ByVal value As String)
            _DestinationType = CType(value, Integer)
        End Set
    End Property
    ''' <summary>
    ''' Kept as one string exactly as supplied; nothing here splits or validates it.
    ''' </summary>
    <DataMember()> _
    Public Property DestinationList() As String
        Get
            Return _DestinationList
        End Get
        Set(ByVal value As String)
            _DestinationList = value
        End Set
    End Property
    ''' <summary>
    ''' The three string parameters are stored without checks and may be Nothing.
    ''' </summary>
    <DataMember()> _
    Public Property StrParam1() As String
        Get
            Return _StrParam1
        End Get
        Set(value As String)
            _StrParam1 = value
        End Set
    End Property
    <DataMember()> _
    Public Property StrParam2() As String
        Get
            Return _StrParam2
        End Get
        Set(value As String)
            _StrParam2 = value
        End Set
    End Property
    <DataMember()> _
    Public Property StrParam3() As String
        Get
            Return _StrParam3
        End Get
        Set(value As String)
            _StrParam3 = value
        End Set
    End Property
    <DataMember()> _
    Public Property IntParam1 As Integer
        Get
            Return _IntParam1
        End Get
        Set(value As Integer)
            _IntParam1 = value
        End Set
    End Property
    <DataMember()> _
    Public Property IntParam2 As Integer
        Get
            Return _IntParam2
        End Get
        Set(value As Integer)
            _IntParam2 = value
        End Set
    End Property
    ''' <summary>
    ''' Writing IsNoteRequired overwrites this value with 0 or 1, so an earlier value such as 5 is
    ''' lost.
    ''' </summary>
    <DataMember()> _
    Public Property IntParam3 As Integer
        Get
            Return _IntParam3
        End Get
        Set(value As Integer)
            _IntParam3 = value
        End Set
    End Property
    ''' <summary>
    ''' Any non-zero IntParam3 reads as True, so values such as 2 or -1 also count as required.
    ''' </summary>
    Public Property IsNoteRequired As Boolean
        Get
            Return _IntParam3 <> 0
        End Get
        Set(value As Boolean)
            ' CType(True, Integer) is -1 in VB, so Math.Abs maps True to 1 and False to 0, which
            ' keeps the stored value non-negative.
            _IntParam3 = Math.Abs(CType(value, Integer))
        End Set
    End Property

End Class
