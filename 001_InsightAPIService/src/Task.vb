Imports System.Runtime.Serialization

''' <summary>
''' Automated task with its actions and conditions. All setters are empty, so values come only from
''' the constructor.
''' </summary>
<DataContract()> _
Public Class Task

    ''' <summary>
    ''' actions and conditions are stored by reference, so later changes by the caller show up in
    ''' this Task. Passing Nothing makes TaskActions or TaskConditions serialize as null.
    ''' </summary>
    Public Sub New(taskID As Integer, serverID As Integer, name As String, enabled As Boolean, conditionLogic As Integer, actions As Dictionary(Of Integer, TaskAction), conditions As Dictionary(Of Integer, TaskCondition))
        _TaskID = taskID
        _ServerID = serverID
        _Name = name
        _Enabled = enabled
        _ConditionLogic = conditionLogic
        _Actions = actions
        _Conditions = conditions
    End Sub


    ''' <summary>
    ''' Order fixes the member order in serialized output, from TaskID through TaskConditions.
    ''' Renumbering changes what clients receive.
    ''' </summary>
    <DataMember(Order:=1)> _
Public Property TaskID() As Integer
        Get
            ' DataContractSerializer needs a set accessor on a property marked DataMember. This
            ' setter throws the incoming value away, so a deserialized Task keeps 0 here. That
            ' serializer also skips the constructor, so every member of a deserialized Task stays
            ' at its type default.
            Return _TaskID
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' ServerID is a plain integer copied from the constructor. Nothing in this class checks it
    ''' against any server record.
    ''' </summary>
    <DataMember(Order:=2)> _
Public Property ServerID() As Integer
        Get
            Return _ServerID
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property


    ''' <summary>
    ''' A Name of Nothing passed to the constructor is kept as Nothing and serializes as null, not
    ''' as an empty string.
    ''' </summary>
    <DataMember(Order:=3)> _
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' Enabled has no effect on what is serialized. TaskActions and TaskConditions are written out
    ''' whether it is True or False.
    ''' </summary>
    <DataMember(Order:=4)> _
Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' ConditionLogic is a raw integer with no enumeration or range check here, so clients receive
    ''' exactly the number the caller passed.
    ''' </summary>
    <DataMember(Order:=5)> _
    Public Property ConditionLogic As Integer
        Get
            Return _ConditionLogic
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property


    ''' <summary>
    ''' Keys are whatever the caller supplied; nothing here checks them against each action's
    ''' ActionID.
    ''' </summary>
    <DataMember(Order:=6)> _
Public Property TaskActions() As Dictionary(Of Integer, TaskAction)
        Get
            ' The getter hands back the stored dictionary itself. A caller can add, remove or
            ' replace entries through it even though assignments to the property are ignored.
            Return _Actions
        End Get
        Set(ByVal value As Dictionary(Of Integer, TaskAction))
        End Set
    End Property

    ''' <summary>
    ''' With Order 7 this member is written last, after TaskActions at 6.
    ''' </summary>
    <DataMember(Order:=7)> _
    Public Property TaskConditions() As Dictionary(Of Integer, TaskCondition)
        Get
            ' Like TaskActions, this returns the live dictionary, so edits made through it change
            ' this Task.
            Return _Conditions
        End Get
        Set(ByVal value As Dictionary(Of Integer, TaskCondition))
        End Set
    End Property


    ''' <summary>
    ''' The Task backing fields are written only by the constructor; no other member of this class
    ''' assigns them.
    ''' </summary>
    Private _TaskID As Integer

    Private _ServerID As Integer

    Private _Name As String

    Private _Enabled As Boolean

    Private _ConditionLogic As Integer

    Private _Conditions As Dictionary(Of Integer, TaskCondition)

    Private _Actions As Dictionary(Of Integer, TaskAction)

End Class


''' <summary>
''' One action of a task. i1..i6 and s1..s3 map by position to IntParameter1..6 and
''' StrParameter1..3, so a caller that swaps arguments silently shifts parameters.
''' </summary>
<DataContract()> _
Public Class TaskAction

    ''' <summary>
    ''' All arguments are stored unchanged. RunOrder is neither validated nor checked for duplicates
    ''' here.
    ''' </summary>
    Public Sub New(actionID As Integer, taskID As Integer, name As String, type As Integer, active As Boolean, runOrder As Integer, i1 As Integer, i2 As Integer, i3 As Integer, i4 As Integer, i5 As Integer, i6 As Integer, s1 As String, s2 As String, s3 As String)
        ' Arguments are copied one to one into fields in parameter order. Any string argument
        ' given as Nothing stays Nothing and serializes as null.
        _ActionID = actionID
        _TaskID = taskID
        _Name = name
        _Type = type
        _Active = active
        _RunOrder = runOrder
        _IntParameter_1 = i1
        _IntParameter_2 = i2
        _IntParameter_3 = i3
        _IntParameter_4 = i4
        _IntParameter_5 = i5
        _IntParameter_6 = i6
        _StrParameter_1 = s1
        _StrParameter_2 = s2
        _StrParameter_3 = s3
    End Sub

    ''' <summary>
    ''' These members carry no Order, so DataContractSerializer writes them alphabetically:
    ''' ActionID, Active, IntParameter1 to 6, Name, RunOrder, StrParameter1 to 3, TaskID, Type.
    ''' Adding an Order to some but not others would move those members after the unordered ones.
    ''' </summary>
    <DataMember()> _
Public Property ActionID() As Integer
        Get
            Return _ActionID
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' This TaskID is stored independently of the Task that holds the action in its dictionary.
    ''' Nothing here compares the two, so they can differ.
    ''' </summary>
    <DataMember()> _
Public Property TaskID() As Integer
        Get
            Return _TaskID
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    <DataMember()> _
Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' Type is kept as a raw integer. Its meaning, and which IntParameter and StrParameter slots it
    ''' uses, are not defined or checked in this class.
    ''' </summary>
    <DataMember()> _
    Public Property Type() As Integer
        Get
            Return _Type
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property


    <DataMember()> _
Public Property Active() As Boolean
        Get
            Return _Active
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Nothing in this class sorts actions by RunOrder. The order of entries in a Task's dictionary
    ''' is independent of this value.
    ''' </summary>
    <DataMember()> _
Public Property RunOrder() As Integer
        Get
            Return _RunOrder
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' The integer parameters are stored as given, so 0 passed by the caller is indistinguishable
    ''' here from a slot the action does not use.
    ''' </summary>
    <DataMember()> _
    Public Property IntParameter1 As Integer
        Get
            Return _IntParameter_1
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    <DataMember()> _
    Public Property IntParameter2 As Integer
        Get
            Return _IntParameter_2
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    <DataMember()> _
    Public Property IntParameter3 As Integer
        Get
            Return _IntParameter_3
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    <DataMember()> _
    Public Property IntParameter4 As Integer
        Get
            Return _IntParameter_4
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    <DataMember()> _
    Public Property IntParameter5 As Integer
        Get
            Return _IntParameter_5
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    <DataMember()> _
    Public Property IntParameter6 As Integer
        Get
            Return _IntParameter_6
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property


    ''' <summary>
    ''' String parameters keep Nothing as Nothing. User's string setters are different: they store
    ''' String.Empty when given Nothing.
    ''' </summary>
    <DataMember()> _
    Public Property StrParameter1 As String
        Get
            Return _StrParameter_1
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    <DataMember()> _
    Public Property StrParameter2 As String
        Get
            Return _StrParameter_2
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    <DataMember()> _
    Public Property StrParameter3 As String
        Get
            Return _StrParameter_3
        End Get
        Set(ByVal value As String)
        End Set
    End Property


    ''' <summary>
    ''' The TaskAction backing fields are assigned only in the constructor.
    ''' </summary>
    Private _ActionID As Integer

    Private _TaskID As Integer

    Private _Name As String

    Private _Type As Integer

    Private _Active As Boolean

    Private _RunOrder As Integer

    Private _IntParameter_1 As Integer

    Private _IntParameter_2 As Integer

    Private _IntParameter_3 As Integer

    Private _IntParameter_4 As Integer

    Private _IntParameter_5 As Integer

    Private _IntParameter_6 As Integer

    Private _StrParameter_1 As String

    Private _StrParameter_2 As String

    Private _StrParameter_3 As String

End Class


''' <summary>
''' One condition of a task. i1..i3 and s1..s3 map by position to the parameters as in TaskAction,
''' and the setters are empty as well.
''' </summary>
<DataContract()> _
Public Class TaskCondition

    ''' <summary>
    ''' Unlike TaskAction, there is no run order, and there are only three integer parameters, i1 to
    ''' i3. Every value is copied into its field unchanged.
    ''' </summary>
    Public Sub New(conditionID As Integer, taskID As Integer, name As String, type As Integer, active As Boolean, i1 As Integer, i2 As Integer, i3 As Integer, s1 As String, s2 As String, s3 As String)
        _ConditionID = conditionID
        _TaskID = taskID
        _Name = name
        _Type = type
        _Active = active
        _IntParameter1 = i1
        _IntParameter2 = i2
        _IntParameter3 = i3
        _StrParameter1 = s1
        _StrParameter2 = s2
        _StrParameter3 = s3
    End Sub

    ''' <summary>
    ''' With no Order given, these members serialize alphabetically: ConditionID, IntParameter1 to
    ''' 3, Name, StrParameter1 to 3, TaskID, Type.
    ''' </summary>
    <DataMember()> _
Public Property ConditionID() As Integer
        Get
            Return _ConditionID
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' TaskID is not checked against the owning Task's TaskID or against its dictionary key.
    ''' </summary>
    <DataMember()> _
Public Property TaskID() As Integer
        Get
            Return _TaskID
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    <DataMember()> _
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
        End Set
    End Property


    ''' <summary>
    ''' Type is a raw integer with no range check here.
    ''' </summary>
    <DataMember()> _
    Public Property Type() As Integer
        Get
            Return _Type
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    <DataMember()> _
    Public Property IntParameter1() As Integer
        Get
            Return _IntParameter1
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    <DataMember()> _
    Public Property IntParameter2() As Integer
        Get
            Return _IntParameter2
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    <DataMember()> _
    Public Property IntParameter3() As Integer
        Get
            Return _IntParameter3
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property


    ''' <summary>
    ''' A string parameter passed as Nothing stays Nothing and serializes as null.
    ''' </summary>
    <DataMember()> _
    Public Property StrParameter1() As String
        Get
            Return _StrParameter1
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    <DataMember()> _
Public Property StrParameter2() As String
        Get
            Return _StrParameter2
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    <DataMember()> _
    Public Property StrParameter3() As String
        Get
            Return _StrParameter3
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' The TaskCondition backing fields are assigned only in the constructor.
    ''' </summary>
    Private _ConditionID As Integer

    Private _TaskID As Integer

    Private _Name As String

    Private _Type As Integer

    Private _Active As Boolean

    Private _IntParameter1 As Integer

    Private _IntParameter2 As Integer

    Private _IntParameter3 As Integer

    Private _StrParameter1 As String

    Private _StrParameter2 As String

    Private _StrParameter3 As String

End Class
