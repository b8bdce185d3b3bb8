Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

<DefaultProperty("Text"), ToolboxData("<{0}:qqLabel runat=server></{0}:qqLabel>")> _
Public Class qqLabel
	Inherits WebControl

	Private _text As String

	<Bindable(True), Category("Appearance"), DefaultValue("")> _
	Public Property [Text]() As String
		Get
			Return _text
		End Get
		Set(ByVal Value As String)
			_text = Value
		End Set
	End Property

	''' <summary>
	''' Overriding Render instead of RenderContents writes only the Text, with no surrounding tag,
	''' so style and attribute settings inherited from WebControl do not appear.
	''' </summary>
	Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
		output.Write([Text])
	End Sub
End Class
