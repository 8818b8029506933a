' Stand-in for Telerik.Web.UI's list items (RadComboBoxItem, RadListBoxItem) and their
' collections: an item belongs to one list at a time and keeps its attributes in view state.
Imports System.Collections.ObjectModel
Imports System.Web.UI

Public Class ControlItem
    Public Property Text As String = ""
    Public Property Value As String = ""
    Public Property ImageUrl As String = ""
    Public Property ToolTip As String = ""
    Public Property Selected As Boolean
    Public ReadOnly Property Attributes As New AttributeCollection(New StateBag(True))
    Friend Owner As IList

    Friend Function SaveState() As Object()
        Dim keys As New List(Of String)
        Dim values As New List(Of String)
        For Each key As String In Attributes.Keys
            keys.Add(key)
            values.Add(Attributes(key))
        Next
        Return New Object() {Text, Value, ImageUrl, ToolTip, Selected, keys.ToArray(), values.ToArray()}
    End Function

    Friend Sub LoadState(state As Object())
        Text = state(0) : Value = state(1) : ImageUrl = state(2) : ToolTip = state(3) : Selected = state(4)
        Dim keys As String() = state(5), values As String() = state(6)
        For i As Integer = 0 To keys.Length - 1
            Attributes(keys(i)) = values(i)
        Next
    End Sub
End Class

''' <summary>
''' Only the parameterless constructor exists here, whereas Telerik's RadComboBoxItem also has
''' constructors that take the text and value.
''' </summary>
Public Class RadComboBoxItem
    Inherits ControlItem
End Class

Public Class RadListBoxItem
    Inherits ControlItem

    Public Sub New()
    End Sub

    Public Sub New(text As String, value As String)
        Me.Text = text
        Me.Value = value
    End Sub
End Class

' Adding an item that another list holds takes it out of that list first.
Public Class ControlItemCollection(Of T As ControlItem)
    Inherits Collection(Of T)

    Public Function FindItemByValue(value As String) As T
        Return Items.FirstOrDefault(Function(item) item.Value = value)
    End Function

    Protected Overrides Sub InsertItem(index As Integer, item As T)
        If item.Owner IsNot Nothing AndAlso item.Owner IsNot Me Then item.Owner.Remove(item)
        item.Owner = Me
        MyBase.InsertItem(index, item)
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        Items(index).Owner = Nothing
        MyBase.RemoveItem(index)
    End Sub

    Protected Overrides Sub ClearItems()
        For Each item As T In Items
            item.Owner = Nothing
        Next
        MyBase.ClearItems()
    End Sub
End Class
