' Stand-in for Telerik.Web.UI's RadComboBox and RadListBox: an HTML select in single selection whose
' options post back their index (values need not be unique), with the items kept in view state.
Imports System.Collections.Specialized
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public MustInherit Class ItemListControl(Of T As {ControlItem, New})
    Inherits WebControl
    Implements IPostBackDataHandler

    Protected Rows As Integer = 1
    Public ReadOnly Property Items As New ControlItemCollection(Of T)
    Public Property AutoPostBack As Boolean

    Public ReadOnly Property SelectedItem As T
        Get
            Return Items.FirstOrDefault(Function(item) item.Selected)
        End Get
    End Property

    Public Property SelectedIndex As Integer
        Get
            Return Items.IndexOf(SelectedItem)
        End Get
        Set(value As Integer)
            For i As Integer = 0 To Items.Count - 1
                Items(i).Selected = (i = value)
            Next
        End Set
    End Property

    Public ReadOnly Property SelectedValue As String
        Get
            Return If(SelectedItem Is Nothing, "", SelectedItem.Value)
        End Get
    End Property

    Public Sub ClearSelection()
        SelectedIndex = -1
    End Sub

    Protected Overrides Function SaveViewState() As Object
        Return New Pair(MyBase.SaveViewState(), Items.Select(Function(item) CObj(item.SaveState())).ToArray())
    End Function

    Protected Overrides Sub LoadViewState(savedState As Object)
        Dim state As Pair = savedState
        MyBase.LoadViewState(state.First)
        Items.Clear()
        For Each itemState As Object() In state.Second
            Dim item As New T()
            item.LoadState(itemState)
            Items.Add(item)
        Next
    End Sub

    ' The hidden field makes the browser post this list even when no option is selected.
    Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        Dim oldIndex As Integer = SelectedIndex
        Dim index As Integer
        SelectedIndex = If(Integer.TryParse(postCollection(postDataKey).Replace(",", ""), index), index, -1)
        Return SelectedIndex <> oldIndex
    End Function

    Protected Overridable Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
    End Sub

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Type, "hidden")
        writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
        writer.RenderBeginTag(HtmlTextWriterTag.Input)
        writer.RenderEndTag()
        writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
        writer.AddAttribute(HtmlTextWriterAttribute.Size, Rows.ToString())
        If AutoPostBack Then writer.AddAttribute(HtmlTextWriterAttribute.Onchange, Page.ClientScript.GetPostBackEventReference(Me, ""))
        AddAttributesToRender(writer)
        writer.RenderBeginTag(HtmlTextWriterTag.Select)
        For i As Integer = 0 To Items.Count - 1
            writer.AddAttribute(HtmlTextWriterAttribute.Value, i.ToString())
            writer.AddAttribute(HtmlTextWriterAttribute.Title, Items(i).ToolTip)
            If Items(i).Selected Then writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
            If Items(i).ImageUrl <> "" Then writer.AddStyleAttribute("background", "url(" & ResolveClientUrl(Items(i).ImageUrl) & ") no-repeat")
            writer.RenderBeginTag(HtmlTextWriterTag.Option)
            writer.WriteEncodedText(If(Items(i).Text, ""))
            writer.RenderEndTag()
        Next
        writer.RenderEndTag()
    End Sub
End Class

''' <summary>
''' Carries no data, unlike Telerik's arguments, which give the old and new text and value.
''' </summary>
Public Class RadComboBoxSelectedIndexChangedEventArgs
    Inherits EventArgs
End Class

Public Class RadComboBox
    Inherits ItemListControl(Of RadComboBoxItem)

    Public Event SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs)

    Protected Overrides Sub RaisePostDataChangedEvent()
        RaiseEvent SelectedIndexChanged(Me, New RadComboBoxSelectedIndexChangedEventArgs())
    End Sub
End Class

''' <summary>
''' Keeps the base RaisePostDataChangedEvent, which does nothing, so a changed selection raises no
''' event, unlike Telerik's RadListBox with its SelectedIndexChanged event.
''' </summary>
Public Class RadListBox
    Inherits ItemListControl(Of RadListBoxItem)

    Public Sub New()
        Rows = 10
    End Sub

    Public Sub SortItems()
        Dim sorted As List(Of RadListBoxItem) = Items.OrderBy(Function(item) item.Text).ToList()
        Items.Clear()
        sorted.ForEach(AddressOf Items.Add)
    End Sub
End Class
