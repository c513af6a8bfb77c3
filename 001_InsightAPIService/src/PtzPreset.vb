' Holds a preset identifier and display name as a data contract. Values enter only through the
' two-argument constructor, because both property setters discard what they receive, so
' serialization reads the private fields.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class PtzPreset
    Public Sub New()
    End Sub

    Public Sub New(id As String, name As String)
        _PresetID = id
        _PresetName = name
    End Sub

    <DataMember()> _
    Public Property PresetID() As String
        Get
            Return _PresetID
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    <DataMember()> _
    Public Property PresetName() As String
        Get
            Return _PresetName
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Private _PresetID As String

    Private _PresetName As String

End Class
