' Stand-in for the FreeTextBox rich-text editor (FreeTextBoxControls.FreeTextBox), which no
' package registry here serves. It renders an editable text area holding Text and, on postback,
' takes the posted value (markup and all) back into Text.
Imports System.Collections.Specialized
Imports System.Web.UI

Public Class FreeTextBox
    Inherits Control
    Implements IPostBackDataHandler

    Public Property Text As String = String.Empty

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
        writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID)
        writer.AddAttribute(HtmlTextWriterAttribute.Rows, "10")
        writer.AddAttribute(HtmlTextWriterAttribute.Cols, "60")
        writer.RenderBeginTag(HtmlTextWriterTag.Textarea)
        writer.WriteEncodedText(Text)
        writer.RenderEndTag()
    End Sub

    Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        Text = postCollection(postDataKey)
        Return False
    End Function

    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
    End Sub
End Class
