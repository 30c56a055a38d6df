' Renders a web control that writes its Text value, then the shared registration flag, straight
' into the page.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

<DefaultProperty("Text"), ToolboxData("<{0}:button runat=server></{0}:button>")> Public Class Button
    Inherits WebControl

    <Bindable(True), Category("Appearance"), DefaultValue("")> Property Text As String


    Protected Overrides Sub Render(output As HtmlTextWriter)
        output.Write(Text)
        ' The flag is the module-wide IsRegistered from common.
        output.Write("Registered: " & IsRegistered)
    End Sub
End Class
