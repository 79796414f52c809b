' Stand-in for the Telerik UI for ASP.NET AJAX library (Telerik.Web.UI), which no registry serves:
' the menu, combo box, Ajax manager and containers, with only the members that the page and its markup use.

Public Class RadScriptManager
    Inherits ScriptManager
End Class

Public Class RadCodeBlock
    Inherits PlaceHolder
End Class

Public Class RadAjaxPanel
    Inherits Panel
End Class

Public Class AjaxRequestEventArgs
    Inherits EventArgs
End Class

' Client script posts back to it (__doPostBack with its UniqueID) where the library's client would send an Ajax request.
Public Class RadAjaxManager
    Inherits Control
    Implements IPostBackEventHandler

    Public Event AjaxRequest As EventHandler(Of AjaxRequestEventArgs)

    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        RaiseEvent AjaxRequest(Me, New AjaxRequestEventArgs)
    End Sub
End Class

Public Class RadComboBoxSelectedIndexChangedEventArgs
    Inherits EventArgs
End Class

Public Class RadComboBox
    Inherits DropDownList

    Public Shadows Event SelectedIndexChanged As EventHandler(Of RadComboBoxSelectedIndexChangedEventArgs)

    Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
        RaiseEvent SelectedIndexChanged(Me, New RadComboBoxSelectedIndexChangedEventArgs)
    End Sub

    ' Mono's list controls mark a disabled one with a CSS class only
    Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
        If Not IsEnabled Then writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled")
        MyBase.AddAttributesToRender(writer)
    End Sub
End Class

Public Class RadMenuEventArgs
    Inherits EventArgs

    Public Sub New(ByVal Item As RadMenuItem)
        Me.Item = Item
    End Sub

    Public ReadOnly Property Item As RadMenuItem
End Class

Public Delegate Sub RadMenuEventHandler(ByVal sender As Object, ByVal e As RadMenuEventArgs)

' Its items are its child controls; each posts back its own index.
<ParseChildren(False)>
Public Class RadMenu
    Inherits WebControl
    Implements IPostBackEventHandler

    Public Event ItemClick As RadMenuEventHandler

    Public Function FindItemByText(ByVal Text As String) As RadMenuItem
        Return Controls.OfType(Of RadMenuItem).FirstOrDefault(Function(m) m.Text = Text)
    End Function

    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        RaiseEvent ItemClick(Me, New RadMenuEventArgs(CType(Controls(CInt(eventArgument)), RadMenuItem)))
    End Sub
End Class

Public Class RadMenuItem
    Inherits WebControl

    Public Property Text As String
    Public Property Value As String

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        writer.Write(If(Enabled, "<a href=""{0}"" title=""{1}"">{2}</a> ", "<span class=""rmDisabled"" title=""{1}"">{2}</span> "),
                     Page.ClientScript.GetPostBackClientHyperlink(Parent, CStr(Parent.Controls.IndexOf(Me))), HttpUtility.HtmlAttributeEncode(ToolTip), HttpUtility.HtmlEncode(Text))
    End Sub
End Class
