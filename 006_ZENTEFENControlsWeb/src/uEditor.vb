Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.IO
Imports System.Text
Imports System.Drawing

''' <summary>
''' A TextBox that, when the browser checks pass, renders an iframe editor with menubars and
''' scripts, while the base textbox is hidden but still rendered. That hidden textbox is what
''' carries Text back on postback. Text is the default, bindable and validated property.
''' </summary>
<System.Web.UI.ToolboxData("<{0}:uEditor runat=server></{0}:uEditor>"), _
Designer("ZENTEFEN.Controls.Web.uEditDesigner"), _
DefaultProperty("Text"), _
ValidationProperty("Text")> _
Public Class uEditor
    Inherits System.Web.UI.WebControls.TextBox

    Private strID As String
    Private strText As String = ""
    Private strIconPath As String = "uEditor/uImages/"
    Private strDialogPath As String = "uEditor/uDialogs/"
    Private blAllowHtmlEdit As Boolean = True
    ''' <summary>
    ''' The Height and Width overrides return these fields, not the base style values. Render uses
    ''' Width for the editor table, and the textarea fallback uses Height as its row count.
    ''' </summary>
    Private unitHeight As Unit = Unit.Pixel(265)
    Private unitWidth As Unit = Unit.Pixel(600)
    Private blReadOnly As Boolean = False
    Private strFormName As String
    Private strTabIndex As String
    Private colMenubarColor As Color = Color.LightGray
    Private colMenubarItemOverColor As Color = Color.MistyRose
    Private colMenubarItemOverBorder As Color = Color.Blue
    Private blDisableuEditor As Boolean = False
    Private enumMode As WorkModes = uEditor.WorkModes.Html
    Private blHasHead As Boolean = True
    Private enumMenuBarMode As MenuBarModes = uEditor.MenuBarModes.FullMenu
    Private strBlankSRC As String = "uEditor/uEditor.htm"
    ''' <summary>
    ''' Set only inside Render, so EmptyMenubar reads False until the control has rendered with
    ''' MenuBarMode None and an empty custom menubar buffer.
    ''' </summary>
    Private blEmptyMenubar As Boolean = False


#Region " Properties "
    ''' <summary>
    ''' Backed by strText instead of the base TextBox storage. OnLoad adds and strips its mode
    ''' marker through this property, and Render reads strText directly.
    ''' </summary>
    <CategoryAttribute("uEditor"), _
    DefaultValueAttribute(""), _
    System.ComponentModel.Bindable(True), _
    Description("Use this property to get or set uEditor'text. Read/Write")> _
    Public Overrides Property Text() As String
        Get
            Return strText
        End Get
        Set(ByVal Value As String)
            strText = Value
        End Set
    End Property

    <Category("uEditor"), _
    Bindable(True), _
    DefaultValueAttribute(""), _
    Description("Use this property to get or set the form name of the control. Read/Write")> _
    Public Property FormName() As String
        Get
            Return strFormName
        End Get
        Set(ByVal Value As String)
            strFormName = Value
        End Set
    End Property

    <Category("uEditor"), _
    Bindable(True), _
    DefaultValueAttribute("images"), _
    Description("Use this property to set the path of the menu icons path(relative).Read/Write")> _
    Public Property IconPath() As String
        Get
            Return strIconPath
        End Get
        Set(ByVal Value As String)
            strIconPath = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, Render writes Text as raw HTML into the page and hides the textbox, so no editor
    ''' or menubar is produced.
    ''' </summary>
    <Category("uEditor"), _
    Bindable(True), _
    DefaultValueAttribute(""), _
    Description("Use this property to set uEditor to only show content.Read/Write")> _
    Public Overrides Property [ReadOnly]() As Boolean
        Get
            Return blReadOnly
        End Get
        Set(ByVal Value As Boolean)
            blReadOnly = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as a string but stored as a Boolean. The getter returns "True" or "False", and the
    ''' setter converts with CType, so a string that is not a Boolean throws InvalidCastException.
    ''' </summary>
    <Category("uEditor"), _
    Bindable(True), _
    DefaultValueAttribute(""), _
    Description("Use this property to determine if edit textarea should be disabled.Read/Write")> _
    Public Property DisableuEditor() As String
        Get
            Return CType(blDisableuEditor, String)
        End Get

        Set(ByVal Value As String)
            blDisableuEditor = CType(Value, Boolean)
        End Set
    End Property


    <CategoryAttribute("uEditor"), _
    DefaultValueAttribute("DialogsOfuEditor"), _
    System.ComponentModel.Bindable(True), _
    Description("Use this property to set the dialog path(relative).Read/Write")> _
    Public Property DialogPath() As String
        Get
            Return strDialogPath
        End Get
        Set(ByVal Value As String)
            strDialogPath = Value
        End Set
    End Property

    <Category("uEditor"), _
    Bindable(True), _
    DefaultValueAttribute(""), _
    Description("Overrides base's tab index property.Read/Write")> _
    Public Property TabIndexOverRides() As String
        Get
            Return strTabIndex
        End Get
        Set(ByVal Value As String)
            strTabIndex = Value
        End Set
    End Property

    <Category("uEditor"), _
    Bindable(True), _
    DefaultValueAttribute("dialogs"), _
    Description("Use this property to set the path(relative) of the blank.htm file.Read/Write")> _
    Public Property BlankSRC() As String
        Get
            Return strBlankSRC
        End Get
        Set(ByVal Value As String)
            strBlankSRC = Value
        End Set
    End Property

    <CategoryAttribute("uEditor"), _
      Bindable(True), _
      DefaultValueAttribute("265"), _
      Description("Use this property to set the height the edit area in pixels.Read/Write")> _
      Public Overrides Property Height() As Unit
        Get
            Return unitHeight
        End Get
        Set(ByVal Value As Unit)
            unitHeight = Value
        End Set
    End Property

    <Category("uEditor"), _
    Bindable(True), _
    DefaultValueAttribute("600"), _
    Description("Use this property to set the width the edit area in pixels.Read/Write")> _
    Public Overrides Property Width() As Unit
        Get
            Return unitWidth
        End Get
        Set(ByVal Value As Unit)
            unitWidth = Value
        End Set
    End Property

    <CategoryAttribute("uEditor"), _
    Bindable(True), _
    DefaultValueAttribute("System.Drawing.Color.LightGray"), _
    Description("Use this property to set the background color of the menubar.Read/Write")> _
    Public Property MenubarColor() As Color
        Get
            Return colMenubarColor
        End Get
        Set(ByVal Value As Color)
            colMenubarColor = Value
        End Set
    End Property

    <CategoryAttribute("uEditor"), _
    Bindable(True), _
    DefaultValueAttribute("True"), _
    Description("Use this property to control if HTML edit is allowed.Read/Write")> _
    Public Property AllowHtmlEdit() As Boolean
        Get
            Return blAllowHtmlEdit
        End Get
        Set(ByVal Value As Boolean)
            blAllowHtmlEdit = Value
        End Set
    End Property

    <CategoryAttribute("uEditor"), _
    Bindable(True), _
    DefaultValueAttribute("System.Drawing.Color.MistyRose"), _
    Description("Sets the background color of the menubar items on mouseover.Read/Write")> _
    Public Property MenubarItemOver() As Color
        Get
            Return colMenubarItemOverColor
        End Get
        Set(ByVal Value As Color)
            colMenubarItemOverColor = Value
        End Set
    End Property

    <Category("uEditor"), _
    Bindable(True), _
    DefaultValueAttribute("System.Drawing.Color.Blue"), _
    Description("Use this property to set the background color of the menubar items on mouseover.Read/Write")> _
    Public Property MenubarItemOverBorder() As Color
        Get
            Return colMenubarItemOverBorder
        End Get
        Set(ByVal Value As Color)
            colMenubarItemOverBorder = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets the starting mode on the first request only. On postback, OnLoad overwrites it from the
    ''' marker digit at the front of the posted Text.
    ''' </summary>
    <Category("uEditor"), _
          Bindable(True), _
          DefaultValueAttribute("WorkMode.Html"), _
           Description("Use this property to set the init WorkMode.Read/Write")> _
          Public Property WorkMode() As WorkModes
        Get
            Return enumMode
        End Get
        Set(ByVal Value As WorkModes)
            enumMode = Value
        End Set
    End Property

    <Category("uEditor"), _
    Bindable(True), _
    DefaultValueAttribute("True"), _
    Description("Use this property to set if need to work with head tag of HTML.Read/Write.")> _
    Public Property HasHead() As Boolean
        Get
            Return blHasHead
        End Get
        Set(ByVal Value As Boolean)
            blHasHead = Value
        End Set
    End Property

    <Category("uEditor"), _
    Bindable(True), _
    DefaultValueAttribute("MenuBarModes.FullMenu"), _
    Description("Use this to set the MenubarTemplate.Read/Write")> _
    Public Property MenuBarMode() As MenuBarModes
        Get
            Return enumMenuBarMode
        End Get
        Set(ByVal Value As MenuBarModes)
            enumMenuBarMode = Value
        End Set
    End Property

    <Category("uEditor"), _
    Bindable(True), _
    DefaultValueAttribute("False"), _
    Description("Get the status if the Menubar items is empty.Read Only ")> _
    Public ReadOnly Property EmptyMenubar() As Boolean
        Get
            Return blEmptyMenubar
        End Get
    End Property


#End Region

#Region " Initialize "
    ''' <summary>
    ''' View state is forced on regardless of how the page configures the control.
    ''' </summary>
    Sub New()
        Me.EnableViewState = True
    End Sub

#End Region

#Region "Proteced OVERRIDES"
    Private blPostBack As Boolean = False
    Private cbHidden As New CheckBox
    ''' <summary>
    ''' Carries the work mode through the round trip as a leading digit on Text: "1" means Html and
    ''' "2" means Design.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        If Not Text = "" Then
            Text = Text
        End If
        ' On the first request the marker is added here and removed again below, so Text ends up
        ' unchanged.
        If Not Page.IsPostBack Then
            If WorkMode = uEditor.WorkModes.Html Then
                Text = "1" & Text
            Else
                Text = "2" & Text
            End If
        Else
            ' On postback, the first character chooses the mode; any character other than "1"
            ' selects Design. For example, "2<p>x</p>" gives Design and the Text "<p>x</p>". Empty
            ' Text leaves WorkMode as it was.
            If Text.Length > 0 Then
                If Text.Substring(0, 1) = "1" Then
                    WorkMode = uEditor.WorkModes.Html
                Else
                    WorkMode = uEditor.WorkModes.Design
                End If
            End If
        End If
        ' Strips one leading "1" or "2" whichever branch ran. Text that starts with either digit
        ' loses that character even when no marker was added.
        If Text.Length > 0 Then
            If Text.Substring(0, 1) = "1" Or Text.Substring(0, 1) = "2" Then
                Text = Text.Substring(1, Text.Length - 1)

            End If
        End If
        Text = Text
    End Sub

    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        Try
            ' Read before any markup is written, so EmptyMenubar is correct for the rest of this
            ' render.
            If MenuBarMode = uEditor.MenuBarModes.None And uEditor.CustomMenubar.StringBuilderOfMenuBar.Length = 0 Then
                blEmptyMenubar = True
            End If
            Dim ssmMy As New ScriptManager(Me)
            Dim tmMy As New MenubarTemplates(Me)
            Dim mrMy As New MenubarRelations(Me)
            Dim miMy As New MenubarItems(Me)

            Dim strBrowser, strPlatform As String
            Dim intVersion As Integer
            strBrowser = Current.Request.Browser.Browser
            strPlatform = Current.Request.Browser.Platform
            intVersion = CType(Left(Current.Request.Browser.Version, 1), Integer)


            ' With HasHead on, empty content becomes a bare html, head and body skeleton before
            ' any output, including read-only output.
            If blHasHead And strText = "" Then
                strText = "<html><head></head><body></body></html>"
            End If

            If blReadOnly = True Then
                output.Write(strText)
                ' The style attribute is added before MyBase.Render, so the base textbox is
                ' emitted hidden.
                Attributes.Add("style", "display:none;")
            Else
                ' The rich editor needs the browser name to contain "ie", the platform to contain
                ' "win" and DisableuEditor to be off. Otherwise the control falls back to a plain
                ' multiline textarea.
                If (InStr(LCase(strBrowser), "ie") And InStr(LCase(strPlatform), "win") And Not blDisableuEditor) Then
                    Attributes.Add("style", "display:none;")
                    output.Write(ssmMy.CreateStyleSheet())
                    ' FullMenu and Standard write a fixed template. None writes the per-request
                    ' custom menubar if it has any content, and otherwise writes the empty
                    ' menubar.
                    If MenuBarMode = uEditor.MenuBarModes.FullMenu Then
                        output.Write(tmMy.FullMenuTemaplate)
                    ElseIf MenuBarMode = uEditor.MenuBarModes.Standard Then
                        output.Write(tmMy.StandardTemaplate)
                    ElseIf MenuBarMode = uEditor.MenuBarModes.None Then
                        If uEditor.CustomMenubar.StringBuilderOfMenuBar.Length > 0 Then
                            output.Write(uEditor.CustomMenubar.StringBuilderOfMenuBar.ToString)
                        Else
                            output.Write(mrMy.EmptyMenuBar)
                        End If
                    End If
                    ' The editing iframe and the IE objects column sit side by side in one table
                    ' as wide as the Width property. The narrow right-hand cell is painted in the
                    ' menubar colour.
                    output.Write(vbCrLf & "<table width='" & Width.ToString & "' cellpadding='0' cellspacing='0'>" & vbCrLf)
                    output.Write("<tr><td>" & vbCrLf)
                    output.Write(ssmMy.CreateIFrame & vbCrLf)
                    output.Write("</td>" & vbCrLf)
                    output.Write("<td valign='top' width='1' align='center' style='background-color:" & ColorTranslator.ToHtml(colMenubarColor) & ";'>" & vbCrLf)
                    output.Write(ssmMy.CreateIEObjects & vbCrLf)
                    output.Write("</td>" & vbCrLf)
                    output.Write("</tr></table>" & vbCrLf & vbCrLf)
                    ' The mode buttons are written only when HTML editing is allowed. The toggle,
                    ' mouse-over and main scripts are always written after the markup they refer
                    ' to.
                    If AllowHtmlEdit Then
                        output.Write(ssmMy.CreateModeButtons & vbCrLf)
                    End If
                    output.Write(ssmMy.toggleButtons)
                    output.Write(ssmMy.CreateButtonMouseOver("MenuIcons"))
                    output.Write(ssmMy.CreateScript)
                Else
                    Visible = True
                    TextMode = TextBoxMode.MultiLine
                    ' Height becomes the textarea row count, so the 265 px default gives 265 rows.
                    ' An empty Height gives 18 rows.
                    If Not Height.ToString = "" Then
                        Rows = Height.Value
                    Else
                        Rows = 18
                    End If
                    Attributes.Add("style", "Width:100%;" & vbCrLf)
                End If
            End If
            ' Runs on every path, so the textbox, hidden or visible, always carries Text on the
            ' next postback.
            MyBase.Render(output)
        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region

#Region " Public "
    ''' <summary>
    ''' Creates the target directory if needed, then writes sText only when the file does not exist
    ''' yet. An existing file is never overwritten or appended to.
    ''' </summary>
    Public Sub Write(ByVal sText As String, ByVal sFullFileName As String)
        Dim dir As String
        dir = Path.GetDirectoryName(sFullFileName)
        If Not Directory.Exists(dir) Then
            Directory.CreateDirectory(dir)
        End If
        If File.Exists(sFullFileName) Then
        Else
            Dim swMy As StreamWriter = File.CreateText(sFullFileName)
            swMy.Write(sText)
            swMy.Close()
        End If
    End Sub

    ''' <summary>
    ''' Removes at most one leading underscore, so "__a" becomes "_a". TableManager depends on this
    ''' for its JavaScript name prefixes.
    ''' </summary>
    Public Function TrimControlName(ByVal strName As String) As String
        If strName.StartsWith("_") Then
            strName = Right(strName, Len(strName) - 1)
        End If
        Return strName
    End Function
#End Region

#Region " Custom Menubar "
    ''' <summary>
    ''' Lets a page build its own menubar markup for MenuBarMode None. Create an instance to clear
    ''' the buffer, call AddItem with each markup fragment, and do all of this before the editor
    ''' renders.
    ''' </summary>
    Public Class CustomMenubar
        ' One buffer per request, so concurrent requests and other pages never share a menubar.
        Public Shared ReadOnly Property StringBuilderOfMenuBar() As StringBuilder
            Get
                ' HttpContext.Current.Items lives only for the current request, so this property
                ' works only during a request.
                If Current.Items("uEditor.CustomMenubar") Is Nothing Then Current.Items("uEditor.CustomMenubar") = New StringBuilder
                Return Current.Items("uEditor.CustomMenubar")
            End Get
        End Property
        ''' <summary>
        ''' Creating an instance empties the request's buffer, discarding items added earlier in the
        ''' same request.
        ''' </summary>
        Public Sub New()
            StringBuilderOfMenuBar.Remove(0, StringBuilderOfMenuBar.Length)
        End Sub
        ''' <summary>
        ''' Appends the markup exactly as given. Items appear in the order they are added, and
        ''' nothing is escaped.
        ''' </summary>
        Public Function AddItem(ByVal strItem As String)
            StringBuilderOfMenuBar.Append(strItem)
        End Function
    End Class
#End Region

#Region " Public Enums "
    ''' <summary>
    ''' Html and Design correspond to the markers "1" and "2" that OnLoad places at the front of
    ''' Text.
    ''' </summary>
    Public Enum WorkModes
        Html
        Design
    End Enum
    ''' <summary>
    ''' None takes its menubar from CustomMenubar, or from the empty menubar when that buffer is
    ''' empty. FullMenu is the default.
    ''' </summary>
    Public Enum MenuBarModes
        None
        FullMenu
        Standard
    End Enum
#End Region


End Class
