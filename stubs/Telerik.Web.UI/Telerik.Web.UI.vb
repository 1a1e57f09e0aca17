' Stand-in for Telerik.Web.UI, a sold control library that no package registry serves: a small
' replacement with only the members that the sign-in page calls. Its controls render plain HTML
' inputs and every postback stays a full one; skins and AJAX settings are kept, not drawn.
Namespace Telerik.Web.UI

    ''' <summary>
    ''' Renders as an input named by the control's UniqueID, with Text as its value.
    ''' </summary>
    Public Class RadWebControl
        Inherits WebControl

        Public Skin As String
        Public Property Text As String = ""
        Protected InputType As String = "submit"

        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Input
            End Get
        End Property

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            writer.AddAttribute(HtmlTextWriterAttribute.Type, InputType)
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            writer.AddAttribute(HtmlTextWriterAttribute.Value, Text)
            MyBase.AddAttributesToRender(writer)
        End Sub
    End Class

    Public Class RadDataBoundControl
        Inherits RadWebControl
    End Class

    ''' <summary>
    ''' A submit button: the form posted by it raises Click.
    ''' </summary>
    Public Class RadButton
        Inherits RadWebControl
        Implements IPostBackEventHandler

        Public Event Click As EventHandler

        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' A text box that keeps its posted Text. Where its search context has items it renders them
    ''' as a list after the box, and keeps the key posted from it as SearchContext.SelectedKey.
    ''' </summary>
    Public Class RadSearchBox
        Inherits RadDataBoundControl
        Implements IPostBackDataHandler

        Public ReadOnly DropDownSettings As New SearchBoxDropDownSettings()
        Public ReadOnly SearchContext As New SearchContext()
        Public ShowSearchButton, ShowLoadingIcon, EnableAutoComplete As Boolean

        Public Sub New()
            InputType = "text"
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            MyBase.Render(writer)
            If SearchContext.Items.Count = 0 Then Return
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID & "$context")
            writer.RenderBeginTag(HtmlTextWriterTag.Select)
            For Each item As SearchContextItem In SearchContext.Items
                writer.AddAttribute(HtmlTextWriterAttribute.Value, item.Key)
                If item.Key = SearchContext.SelectedKey Then writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
                writer.RenderBeginTag(HtmlTextWriterTag.Option)
                writer.WriteEncodedText(item.Text)
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
        End Sub

        Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Text = postCollection(postDataKey)
            SearchContext.SelectedKey = postCollection(postDataKey & "$context")
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub
    End Class

    Public Class SearchBoxDropDownSettings
        Public Height As Unit
    End Class

    Public Class SearchContext
        Public ShowDefaultItem As Boolean
        Public SelectedKey As String
        Public ReadOnly Items As New List(Of SearchContextItem)()
    End Class

    Public Class SearchContextItem
        Public ReadOnly Text, Key As String

        Public Sub New(ByVal text As String, ByVal key As String)
            Me.Text = text
            Me.Key = key
        End Sub
    End Class

    Public Class RadScriptManager
        Inherits ScriptManager
    End Class

    ''' <summary>
    ''' Renders what its render delegate writes, as any control does.
    ''' </summary>
    Public Class RadCodeBlock
        Inherits Control
    End Class

    ''' <summary>
    ''' Keeps its AJAX settings and renders nothing.
    ''' </summary>
    Public Class RadAjaxManager
        Inherits RadWebControl

        Public ReadOnly AjaxSettings As New AjaxSettingsCollection()

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        End Sub
    End Class

    Public Class AjaxSettingsCollection
        Inherits Collection(Of AjaxSetting)
    End Class

    Public Class AjaxSetting
        Public AjaxControlID As String
        Public ReadOnly UpdatedControls As New List(Of AjaxUpdatedControl)()
    End Class

    Public Class AjaxUpdatedControl
        Public ControlID As String
    End Class

End Namespace
