' Builds the HTML, CSS and client-side JavaScript for one rich-text editor instance. The
' constructor copies the editor's settings into fields, and each Create method returns a markup or
' script string for the hosting control to emit. Every generated id and function name is prefixed
' with the trimmed client id, so several editors can share one page. The script keeps the edited
' content in an editable iframe and mirrors it into a hidden field, prefixing '1' when the field
' holds source text from HTML mode and '2' when it holds markup from design mode. It runs only in
' browsers that provide document.all, attachEvent, selection ranges and showModalDialog.
Imports System.Text
Imports System.Web.UI
Imports System.Drawing

''' <summary>
''' Has no behaviour of its own beyond string building; all editing logic lives in the JavaScript it
''' produces.
''' </summary>
Public Class ScriptManager
    ''' <summary>
    ''' The editor this instance renders for, used only by the constructor.
    ''' </summary>
    Private uEditor As uEditor
    ''' <summary>
    ''' strID is the prefix for every generated element id, CSS class and script function;
    ''' uEditorName is the bare identifier the script uses to reach the iframe's window;
    ''' strHiddenTxtName is a JavaScript expression, not an id.
    ''' </summary>
    Private strID, uEditorName, strHiddenTxtName As String
    Private strFormName, strTabIndex As String
    Private strIconPath, strDialogPath As String
    Private blAllowHtmlEdit As Boolean
    Private unitHeight As System.Web.UI.WebControls.Unit
    ''' <summary>
    ''' Compared with the Html mode in CreateScript; only Html changes the generated output.
    ''' </summary>
    Private enumMode As ZENTEFEN.Controls.Web.uEditor.WorkModes
    ''' <summary>
    ''' Chooses between script that works on the whole iframe document, including its head, and
    ''' script that works only on the body.
    ''' </summary>
    Private blHasHead As Boolean
    ''' <summary>
    ''' Becomes the iframe's initial src.
    ''' </summary>
    Private strBlankSRC As String
    ''' <summary>
    ''' When true, the menubar is treated as empty, and the generated disable and enable functions
    ''' do not hide it or resize the frame around it.
    ''' </summary>
    Private blEmptyMenu As Boolean
    ''' <summary>
    ''' Each colour is turned into an HTML colour string with ColorTranslator.ToHtml wherever it is
    ''' written into CSS or script.
    ''' </summary>
    Private colMenubarColor, colMenubarItemOverColor, colMenubarItemOverBorder As System.Drawing.Color
    Private unitWidth As System.Web.UI.WebControls.Unit

    ''' <summary>
    ''' Reads every setting once. Strings, Units and Colors are held by value, so later changes to
    ''' the editor are not seen by an existing instance.
    ''' </summary>
    Public Sub New(ByVal objEditor As ZENTEFEN.Controls.Web.uEditor)
        Me.uEditor = objEditor
        ' The trimmed client id is used as is in JavaScript identifiers, so it must already be a
        ' valid identifier fragment.
        strID = Me.uEditor.TrimControlName(uEditor.ClientID)
        strIconPath = objEditor.IconPath
        strDialogPath = objEditor.DialogPath
        unitHeight = objEditor.Height
        strBlankSRC = objEditor.BlankSRC
        strTabIndex = objEditor.TabIndexOverRides
        strFormName = objEditor.FormName
        ' The iframe id is strID & "_uEditor", and the script addresses the frame's window by this
        ' name, so the two must end up the same for the script to work.
        uEditorName = Me.uEditor.TrimControlName(uEditor.ClientID & "_uEditor")
        ' Stored as a ready-made lookup expression and pasted straight into script, e.g.
        ' document.getElementById('Editor1').value, so each content read or write goes through the
        ' element whose id is the control's UniqueID.
        strHiddenTxtName = "document.getElementById('" & objEditor.UniqueID & "')"
        enumMode = objEditor.WorkMode
        blHasHead = objEditor.HasHead
        blEmptyMenu = objEditor.EmptyMenubar
        colMenubarColor = objEditor.MenubarColor
        colMenubarItemOverColor = objEditor.MenubarItemOver
        colMenubarItemOverBorder = objEditor.MenubarItemOverBorder
        unitWidth = objEditor.Width
    End Sub

    ''' <summary>
    ''' Emits two zero-size object elements, each with a fixed class id. CreateScript's insertTable
    ''' reads default table settings from the first one through the form name.
    ''' </summary>
    Public Function CreateIEObjects() As String
        Dim strTemp As New StringBuilder

        ' The id suffix _objTbPropertys must match the name insertTable reads as
        ' strFormName.strID_objTbPropertys.
        strTemp.Append("<object id=""" & strID & "_objTbPropertys"" CLASSID=""clsid:47B0DFC7-B7A3-11D1-ADC5-006008A5848C""")
        strTemp.Append(" VIEWASTEXT width=""0px"" height=""0px""></object>" & vbCrLf)

        strTemp.Append("<object id=""" & strID & "_objDialog"" CLASSID=""clsid:3050f819-98b5-11cf-bb82-00aa00bdce0b""")
        strTemp.Append(" width=""0px"" height=""0px""></object>" & vbCrLf)

        Return strTemp.ToString
    End Function

    ''' <summary>
    ''' Width is written with Unit.ToString, which keeps its unit, while height uses only
    ''' Unit.Value. A 500px by 300px editor gives width="500px" height="300". Blur runs strID_output
    ''' to save the content into the hidden field, and focus runs strID_FillValue.
    ''' </summary>
    Public Function CreateIFrame() As String
        Return vbCrLf & "<iframe id=""" & strID & "_uEditor"" src=""" & strBlankSRC & """ tabindex=""" + strTabIndex + """ onBlur=""" & strID & "_output();"" onFocus=""" & strID & "_FillValue();"" style=""font-family:courier new"" width=""" & unitWidth.ToString & """ height=""" & unitHeight.Value.ToString & """></iframe>" & vbCrLf
    End Function

    ''' <summary>
    ''' Renders the two mode tabs in a bar coloured like the menubar. The design tab starts in its
    ''' "on" image, matching the script's initial design mode.
    ''' </summary>
    Public Function CreateModeButtons() As String
        Dim strTemp As New StringBuilder

        strTemp.Append("<div style=""width:" & unitWidth.ToString & "; background-color:" & System.Drawing.ColorTranslator.ToHtml(colMenubarColor) & "; padding-top:4px; padding-bottom:0px;"">" & vbCrLf)
        strTemp.Append("<table width=""" & unitWidth.ToString & """ cellpadding=""0"" cellspacing=""0""><tr><td>&nbsp;" & vbCrLf)
        ' The image names strID_tab1 and strID_tab2 are how EnterDesignMode and EnterHtmlMode swap
        ' the on and off images later. CombineUrl avoids a doubled or missing slash between the
        ' icon path and the file name.
        strTemp.Append("<img name=""" & strID & "_tab1"" unselectable=""on"" src=" & Chr(34) & CombineUrl(strIconPath, "/mode_design_on.gif") & Chr(34) & " style=""cursor:hand;"" width=""65"" height=""19"" border=""0"" onClick=""" & strID & "_EnterDesignMode()"">" & vbCrLf)
        strTemp.Append("<img name=""" & strID & "_tab2"" unselectable=""on"" src=" & Chr(34) & CombineUrl(strIconPath, "/mode_html_off.gif") & Chr(34) & " style=""cursor:hand;"" border=""0"" width=""65"" height=""19"" onClick=""" & strID & "_EnterHtmlMode()"">" & vbCrLf)
        strTemp.Append("</td></tr></table>" & vbCrLf)
        strTemp.Append("</div>" & vbCrLf & vbCrLf)

        Return strTemp.ToString
    End Function

    ''' <summary>
    ''' Returns a script block defining strID_disableButtons and strID_enableButtons, which
    ''' EnterHtmlMode and EnterDesignMode call when switching modes. Buttons are found by the CSS
    ''' class strID_MenuBtn that CreateStyleSheet defines.
    ''' </summary>
    Public Function toggleButtons()
        Dim strTemp As New StringBuilder

        strTemp.Append("<script language=""JavaScript1.2"" TYPE=""text/javascript"">" & vbCrLf & vbCrLf)
        strTemp.Append("function " & strID & "_disableButtons() {" & vbCrLf)
        ' With a real menubar, HTML mode hides it and grows the frame by its height so the total
        ' area stays the same. For height 300 and a 40px menubar, the frame becomes 340.
        If blEmptyMenu = False Then
            strTemp.Append("var MenubarObj=document.getElementById(""" & strID & "_Menubar"");" & vbCrLf)
            strTemp.Append("var frameObj=document.getElementById(""" & strID & "_uEditor"");" & vbCrLf)
            ' The menubar height is read before the bar is hidden, because a hidden element's
            ' offsetHeight is 0.
            strTemp.Append("var MenubarObjHeight=" & strID & "_Menubar.offsetHeight;" & vbCrLf)
            strTemp.Append("frameObj.height=" & unitHeight.Value.ToString & " + MenubarObjHeight;" & vbCrLf)
            strTemp.Append(strID & "_Menubar.style.display = 'none';" & vbCrLf)
        Else
            ' With an empty menubar the frame keeps its configured height and the bar stays
            ' displayed.
            strTemp.Append("var frameObj=document.getElementById(""" & strID & "_uEditor"");" & vbCrLf)
            strTemp.Append("frameObj.height=" & unitHeight.Value.ToString & ";" & vbCrLf)
            strTemp.Append(strID & "_Menubar.style.display = 'block';" & vbCrLf)
        End If
        ' Dims only the children whose class is strID_MenuBtn, to 20% opacity through the alpha
        ' filter; separators and other children are left as they are.
        strTemp.Append("allChildObj = " & strID & "_Menubar.children;" & vbCrLf)
        strTemp.Append("for (i=0;i<allChildObj.length;i++) {" & vbCrLf)
        strTemp.Append("tSpan = allChildObj(i);" & vbCrLf)
        strTemp.Append("if (tSpan.className == """ & strID & "_MenuBtn"") {" & vbCrLf)
        strTemp.Append("tSpan.style.filter = 'alpha(Opacity=20)';}" & vbCrLf)
        strTemp.Append("}" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' Reverses disableButtons: it restores the configured frame height, shows the menubar when
        ' it is not empty, and sets the buttons back to full opacity.
        strTemp.Append("function " & strID & "_enableButtons() {" & vbCrLf)
        If blEmptyMenu = False Then
            strTemp.Append("var frameObj=document.getElementById(""" & strID & "_uEditor"");" & vbCrLf)
            strTemp.Append("frameObj.height=" & unitHeight.Value.ToString & ";" & vbCrLf)
            strTemp.Append(strID & "_Menubar.style.display = 'block';" & vbCrLf)
        End If
        strTemp.Append("allChildObj = " & strID & "_Menubar.children;" & vbCrLf)
        strTemp.Append("for (i=0;i<allChildObj.length;i++) {" & vbCrLf)
        strTemp.Append("tSpan = allChildObj(i);" & vbCrLf)
        strTemp.Append("if (tSpan.className == """ & strID & "_MenuBtn"") {" & vbCrLf)
        strTemp.Append("tSpan.style.filter = 'alpha(Opacity=100)';}" & vbCrLf)
        strTemp.Append("}" & vbCrLf)
        strTemp.Append("}" & vbCrLf)
        strTemp.Append("</script>" & vbCrLf & vbCrLf)

        Return strTemp.ToString
    End Function

    ''' <summary>
    ''' Returns an inline script that runs as soon as the browser parses it and reads
    ''' strID_Menubar.children at once. It must therefore be emitted after the menubar markup, or it
    ''' finds no buttons.
    ''' </summary>
    Public Function CreateButtonMouseOver(ByVal strMnuObj As String) As String
        Dim strTemp As New StringBuilder

        strTemp.Append("<script language=""JavaScript1.2"" TYPE=""text/javascript"">" & vbCrLf)
        ' Attaches handlers to each strID_MenuBtn child, giving hover, press and release looks
        ' built from the three menubar colours.
        strTemp.Append("allChildObj = " & strID & "_Menubar.children;" & vbCrLf)
        strTemp.Append("for (i=0;i < allChildObj.length;i++) {" & vbCrLf)
        strTemp.Append("tSpan = allChildObj(i);" & vbCrLf)
        strTemp.Append("if (tSpan.className == """ & strID & "_MenuBtn"") {" & vbCrLf)
        ' Returning false from onselectstart stops the button's text from being selected by
        ' dragging.
        strTemp.Append("tSpan.onselectstart = function() {this.style.border = ""1px " & System.Drawing.ColorTranslator.ToHtml(colMenubarColor) & " solid""; return false;}" & vbCrLf & vbCrLf)

        strTemp.Append("tSpan.onmouseover = function() {" & vbCrLf)
        strTemp.Append("this.style.border = ""1px " & System.Drawing.ColorTranslator.ToHtml(colMenubarItemOverBorder) & " solid"";" & vbCrLf)
        strTemp.Append("this.style.background = """ & System.Drawing.ColorTranslator.ToHtml(colMenubarItemOverColor) & """;" & vbCrLf)
        strTemp.Append("}" & vbCrLf)

        strTemp.Append("tSpan.onmouseout = function() {" & vbCrLf)
        strTemp.Append("this.style.border = ""1px " & System.Drawing.ColorTranslator.ToHtml(colMenubarColor) & " solid"";" & vbCrLf)
        strTemp.Append("this.style.background = """ & System.Drawing.ColorTranslator.ToHtml(colMenubarColor) & """;" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' The pressed look uses an inset border in the hover colours. Release goes back to the
        ' plain menubar colour and calls window.focus.
        strTemp.Append("tSpan.onmousedown = function() {" & vbCrLf)
        strTemp.Append("this.style.border = ""1px " & System.Drawing.ColorTranslator.ToHtml(colMenubarItemOverBorder) & " inset"";" & vbCrLf)
        strTemp.Append("this.style.background = """ & System.Drawing.ColorTranslator.ToHtml(colMenubarItemOverColor) & """;" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        strTemp.Append("tSpan.onmouseup = function() {" & vbCrLf)
        strTemp.Append("this.style.border = ""1px " & System.Drawing.ColorTranslator.ToHtml(colMenubarColor) & " solid"";" & vbCrLf)
        strTemp.Append("this.style.background = """ & System.Drawing.ColorTranslator.ToHtml(colMenubarColor) & """;" & vbCrLf)
        strTemp.Append("window.focus();}" & vbCrLf)
        strTemp.Append("}}" & vbCrLf)
        strTemp.Append("</script>" & vbCrLf & vbCrLf)

        Return strTemp.ToString
    End Function

    ''' <summary>
    ''' The class names carry the strID prefix so each editor on a page keeps its own menubar
    ''' colours. The .emot class has no prefix, so all editors share one definition.
    ''' </summary>
    Public Function CreateStyleSheet() As String
        Dim strTemp As New StringBuilder

        strTemp.Append("<style type=""text/css"">" & vbCrLf & vbCrLf)
        ' Giving the border the same colour as the background keeps each button's size fixed; the
        ' hover handlers only recolour the border instead of adding one.
        strTemp.Append("." & strID & "_MenuBtn {background-color:" & System.Drawing.ColorTranslator.ToHtml(colMenubarColor) & "; border:1px " & System.Drawing.ColorTranslator.ToHtml(colMenubarColor) & " solid; width: 24; font-family:MS Sans Serif; font-size: 8pt;}" & vbCrLf & vbCrLf)
        strTemp.Append(".emot {background-color:" & System.Drawing.ColorTranslator.ToHtml(colMenubarColor) & "; border:1px " & System.Drawing.ColorTranslator.ToHtml(colMenubarColor) & " solid; width: 24; font-family:MS Sans Serif; font-size: 8pt;}" & vbCrLf & vbCrLf)
        strTemp.Append("." & strID & "_MenuItemSeperator {border: 0px " & System.Drawing.ColorTranslator.ToHtml(colMenubarColor) & " solid;}" & vbCrLf & vbCrLf)
        strTemp.Append("." & strID & "_MenuBarSeperator {width: 100%; height:2px; margin-top:2px; margin-bottom:2px;}" & vbCrLf & vbCrLf)
        strTemp.Append("</style>" & vbCrLf & vbCrLf & vbCrLf & vbCrLf)

        Return strTemp.ToString
    End Function

    ''' <summary>
    ''' Returns the main script block. It defines the page-level state variables, an onload
    ''' initialiser, the routines that move content between iframe and hidden field, mode switching,
    ''' editing commands, table row and column editing on a cell matrix, a colour palette, and
    ''' offset helpers.
    ''' </summary>
    Public Function CreateScript() As String
        Dim strTemp As New StringBuilder

        strTemp.Append("<script language=""Javascript"" TYPE=""text/javascript"">" & vbCrLf & vbCrLf)
        ' State shared by the generated functions: blHtmlMode is the current mode,
        ' bluEditorLineStatus tracks whether table guidelines are drawn, and colArray collects the
        ' palette.
        strTemp.Append("var " & strID & "_blHtmlMode = false;" & vbCrLf)
        strTemp.Append("var " & strID & "_iLine = 10;" & vbCrLf)
        strTemp.Append("var " & strID & "_bluEditorLineStatus;" & vbCrLf)
        ' Eight hex digits used as colour steps. Each becomes a doubled pair, so '9' gives 99 in a
        ' colour.
        strTemp.Append("var " & strID & "_colGrades = Array('1', '3', '5', '7', '9', 'B', 'D','F');" & vbCrLf)
        strTemp.Append("var " & strID & "_colArray = Array();" & vbCrLf)
        strTemp.Append("var " & strID & "_IEBrowse = false;" & vbCrLf)
        strTemp.Append("var " & strID & "_colStatus = 'none';" & vbCrLf & vbCrLf)

        ' Browsers that expose document.all are treated as the supported browser. The flag makes
        ' strID_getObj use document.all and leaves colStatus empty.
        strTemp.Append("if (document.all) { " & strID & "_IEBrowse = true; " & strID & "_colStatus = ''; }" & vbCrLf)
        ' attachEvent runs Init on page load, after the iframe exists.
        strTemp.Append("window.attachEvent(""onload"", " & strID & "_Init);" & vbCrLf & vbCrLf)

        ' Switches the frame into design mode, schedules the first content load for 350ms later
        ' and builds the palette. In Html work mode, EnterHtmlMode is also scheduled for 300ms, so
        ' it can run before the first refresh.
        strTemp.Append("function " & strID & "_Init(){" & vbCrLf & vbCrLf)
        strTemp.Append("window.setTimeout(""" & strID & "_RefreshIFrame()"",350);" & vbCrLf)
        ' In Html mode RefreshIFrame later sees blHtmlMode true and loads the stored value as
        ' text, not as markup.
        If enumMode = ZENTEFEN.Controls.Web.uEditor.WorkModes.Html Then strTemp.Append("window.setTimeout(""" & strID & "_EnterHtmlMode()"",300);" & vbCrLf)
        ' Both contentEditable and designMode are set, and the three execCommand calls turn on
        ' live resizing, absolute positioning and multiple selection in the editing document.
        strTemp.Append(uEditorName & ".document.body.contentEditable = 'True';" & vbCrLf)
        strTemp.Append(uEditorName & ".document.designMode = ""On"";" & vbCrLf)
        strTemp.Append(uEditorName & ".document.execCommand(""LiveResize"", true, true);" & vbCrLf)
        strTemp.Append(uEditorName & ".document.execCommand(""2D-Position"", true, true);" & vbCrLf)
        strTemp.Append(uEditorName & ".document.execCommand(""MultipleSelection"", true, true);" & vbCrLf)
        strTemp.Append(strID & "_bluEditorLineStatus = false;" & vbCrLf)
        strTemp.Append(uEditorName & ".document.focus;" & vbCrLf)
        strTemp.Append(strID & "_genColors();" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' Loads the hidden field into the frame only while the body is still empty. It then
        ' schedules itself again every 350ms, so it keeps retrying until the body has content. A
        ' field of "" or just "2" leaves the body empty, and polling continues.
        strTemp.Append("function " & strID & "_RefreshIFrame(){" & vbCrLf)
        ' An empty innerHTML is the only trigger; once the user or a load puts content into the
        ' body, polling stops.
        strTemp.Append("if (" & uEditorName & ".document.body.innerHTML == """"){" & vbCrLf)

        If blHasHead = True Then
            strTemp.Append("if (" & strID & "_blHtmlMode==true)" & vbCrLf)
            strTemp.Append("{" & vbCrLf)
            ' Strips the one-character mode prefix, so "2<p>Hi</p>" becomes "<p>Hi</p>". A value
            ' starting with any other character is used whole.
            strTemp.Append("var strValue = " & strHiddenTxtName & ".value;" & vbCrLf)
            strTemp.Append(" if (strValue.length>0) {" & vbCrLf)
            ' Only a leading '1' or '2' counts as a prefix; everything after the first character
            ' is kept.
            strTemp.Append(" if (strValue.toString().substring(0,1) ==" & Chr(39) & "1" & Chr(39) & " || strValue.toString().substring(0,1) ==" & Chr(39) & "2" & Chr(39) & ") {" & vbCrLf)
            strTemp.Append("strValue = strValue.toString().substring(1,strValue.length);}" & vbCrLf)
            strTemp.Append("}" & vbCrLf & vbCrLf)
            strTemp.Append(uEditorName & ".document.body.innerHTML = strValue;" & vbCrLf)
            strTemp.Append(uEditorName & ".document.body.style.fontFamily = ""verdana, arial, tahoma"";" & vbCrLf)
            strTemp.Append(uEditorName & ".document.body.style.fontSize = ""10pt"";" & vbCrLf)
            strTemp.Append("}" & vbCrLf & vbCrLf)
            strTemp.Append("else" & vbCrLf)
            strTemp.Append("{" & vbCrLf)
            strTemp.Append(uEditorName & ".document.clear();" & vbCrLf)
            strTemp.Append("var strValue = " & strHiddenTxtName & ".value;" & vbCrLf)
            strTemp.Append(" if (strValue.length>0) {" & vbCrLf)
            strTemp.Append(" if (strValue.toString().substring(0,1) ==" & Chr(39) & "1" & Chr(39) & " || strValue.toString().substring(0,1) ==" & Chr(39) & "2" & Chr(39) & ") {" & vbCrLf)
            strTemp.Append("strValue = strValue.toString().substring(1,strValue.length);}" & vbCrLf)
            strTemp.Append("}" & vbCrLf & vbCrLf)
            strTemp.Append(uEditorName & ".document.write(strValue);" & vbCrLf)
            strTemp.Append("}" & vbCrLf & vbCrLf)
            ' In design mode with a head, the document is cleared and rewritten with
            ' document.write, so a stored head survives the reload.
            strTemp.Append("window.setTimeout(""" & strID & "_RefreshIFrame()"",350);}" & vbCrLf & vbCrLf)
        Else

            ' Without a head, only the body is filled: as plain text in HTML mode, so source shows
            ' literally, or as markup in design mode.
            strTemp.Append("var strValue = " & strHiddenTxtName & ".value;" & vbCrLf)
            strTemp.Append(" if (strValue.length>0) {" & vbCrLf)
            strTemp.Append(" if (strValue.toString().substring(0,1) ==" & Chr(39) & "1" & Chr(39) & " || strValue.toString().substring(0,1) ==" & Chr(39) & "2" & Chr(39) & ") {" & vbCrLf)
            strTemp.Append("strValue = strValue.toString().substring(1,strValue.length);}" & vbCrLf)
            strTemp.Append("}" & vbCrLf)
            strTemp.Append(uEditorName & ".document.body.style.fontFamily = ""verdana, arial, tahoma"";" & vbCrLf)
            strTemp.Append(uEditorName & ".document.body.style.fontSize = ""10pt"";" & vbCrLf)

            ' HTML mode assigns innerText, so tags in the stored value are displayed, not
            ' rendered.
            strTemp.Append("if (" & strID & "_blHtmlMode==true)" & vbCrLf)
            strTemp.Append("{" & vbCrLf)
            strTemp.Append(uEditorName & ".document.body.innerText = strValue;}" & vbCrLf & vbCrLf)
            strTemp.Append("else" & vbCrLf)
            strTemp.Append("{" & vbCrLf)
            strTemp.Append(uEditorName & ".document.body.innerHTML = strValue;}" & vbCrLf)
            ' Rescheduling sits inside the empty-body test, so the poll ends as soon as a pass
            ' leaves content in the body.
            strTemp.Append("window.setTimeout(""" & strID & "_RefreshIFrame()"",350);}" & vbCrLf & vbCrLf)
        End If

        strTemp.Append("}" & vbCrLf & vbCrLf)
        ' Runs when the frame gains focus. It hides the highlight, font colour and table menu
        ' popups, then, only while the body is still empty, writes the prefixed current content
        ' into the hidden field.
        strTemp.Append("function " & strID & "_FillValue(){" & vbCrLf)

        ' strID_getObj returns null for a missing popup, and the null checks let editors without
        ' that popup still work.
        strTemp.Append("var hideme = " & strID & "_getObj('" & strID & "_HighLightDivLayer');" & vbCrLf)
        strTemp.Append("if (hideme != null) {hideme.style.display = 'none';}" & vbCrLf)
        strTemp.Append("var hideme = " & strID & "_getObj('" & strID & "_FontColor_DivLayer');" & vbCrLf)
        strTemp.Append("if (hideme != null) {hideme.style.display = 'none';}" & vbCrLf)
        strTemp.Append("var hideme = " & strID & "_getObj('" & strID & "_TbMenu_TbMenu');" & vbCrLf)
        strTemp.Append("if (hideme != null) {hideme.style.display = 'none';}" & vbCrLf & vbCrLf)

        ' With a head, the saved value is the whole document's innerHTML, not just the body.
        If blHasHead = True Then
            strTemp.Append("if (" & uEditorName & ".document.body.innerHTML == """")" & vbCrLf)
            strTemp.Append("{" & vbCrLf)

            strTemp.Append("if (" & strID & "_blHtmlMode == true) {" & vbCrLf)
            ' '1' marks the value as coming from HTML mode and '2' as coming from design mode;
            ' RefreshIFrame strips this character when reading back.
            strTemp.Append(strHiddenTxtName & ".value =" & Chr(39) & "1" & Chr(39) & "+" & uEditorName & ".document.documentElement.innerHTML;}" & vbCrLf)
            strTemp.Append("else {")
            strTemp.Append(strHiddenTxtName & ".value =" & Chr(39) & "2" & Chr(39) & "+" & uEditorName & ".document.documentElement.innerHTML;" & vbCrLf)
            strTemp.Append("}" & vbCrLf)
            strTemp.Append("}" & vbCrLf & vbCrLf)
        Else
            strTemp.Append("if (" & uEditorName & ".document.body.innerHTML == """")" & vbCrLf)
            strTemp.Append("{" & vbCrLf)

            strTemp.Append("if (" & strID & "_blHtmlMode == true) {" & vbCrLf)
            strTemp.Append(strHiddenTxtName & ".value =" & Chr(39) & "1" & Chr(39) & "+" & uEditorName & ".document.body.innerText;}" & vbCrLf)
            strTemp.Append("else {" & vbCrLf & vbCrLf)
            strTemp.Append(strHiddenTxtName & ".value =" & Chr(39) & "2" & Chr(39) & "+" & uEditorName & ".document.body.innerHTML;" & vbCrLf)
            strTemp.Append("}" & vbCrLf)
            strTemp.Append("}" & vbCrLf & vbCrLf)
        End If

        strTemp.Append("}" & vbCrLf & vbCrLf)
        ' Runs on blur and saves the content with its mode prefix. HTML mode saves the body's
        ' text, which is the source the user typed. Design mode saves the full outerHTML with a
        ' head, or the body markup without one.
        strTemp.Append("function " & strID & "_output(){" & vbCrLf)
        strTemp.Append("if (" & strID & "_blHtmlMode == true){" & vbCrLf)

        If blHasHead = True Then
            ' In HTML mode both HasHead choices emit the same assignment, differing only in
            ' trailing line breaks.
            strTemp.Append(strHiddenTxtName & ".value =" & Chr(39) & "1" & Chr(39) & "+" & uEditorName & ".document.body.innerText.toString();}" & vbCrLf)
        Else
            strTemp.Append(strHiddenTxtName & ".value =" & Chr(39) & "1" & Chr(39) & "+" & uEditorName & ".document.body.innerText.toString();}" & vbCrLf & vbCrLf)
        End If

        strTemp.Append("else {" & vbCrLf)
        If blHasHead = True Then
            strTemp.Append(strHiddenTxtName & ".value = " & Chr(39) & "2" & Chr(39) & "+" & uEditorName & ".document.documentElement.outerHTML.toString();}" & vbCrLf)
        Else
            strTemp.Append(strHiddenTxtName & ".value = " & Chr(39) & "2" & Chr(39) & "+" & uEditorName & ".document.body.innerHTML.toString();}" & vbCrLf)
        End If
        ' An empty body, or one holding a single space, is saved as the bare prefix, '1' or '2'.
        ' RefreshIFrame then strips it to an empty string.
        strTemp.Append("if (" & uEditorName & ".document.body.innerText == """" || " & uEditorName & ".document.body.innerText == "" "") {" & vbCrLf)
        strTemp.Append("if (" & strID & "_blHtmlMode == true) {" & vbCrLf)
        strTemp.Append(strHiddenTxtName & ".value =" & Chr(39) & "1" & Chr(39) & ";}" & vbCrLf & vbCrLf)
        strTemp.Append("else {" & vbCrLf)
        strTemp.Append(strHiddenTxtName & ".value =" & Chr(39) & "2" & Chr(39) & ";" & vbCrLf)
        strTemp.Append("}" & vbCrLf)
        strTemp.Append("}" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)
        ' Runs a document command in the frame. Focus is set before, so the command applies to the
        ' frame's selection, and again after, so typing continues there.
        strTemp.Append("function " & strID & "_cmdExec(cmd,opt){" & vbCrLf)
        strTemp.Append(uEditorName & ".focus(); " & uEditorName & ".document.execCommand(cmd,'',opt); " & uEditorName & ".focus();" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' Turns HTML-mode source text back into rendered markup, updates the hidden field, swaps
        ' the tab images, re-enables the menubar and redraws guidelines. It does nothing when
        ' already in design mode.
        strTemp.Append("function " & strID & "_EnterDesignMode(){" & vbCrLf)
        strTemp.Append("if (" & strID & "_blHtmlMode == true){" & vbCrLf)

        If blHasHead = True Then
            ' An empty source is replaced by an empty html/head/body skeleton, so the rewritten
            ' document always has a body for later body access.
            strTemp.Append("if (" & uEditorName & ".document.body.innerText.toString().length==0) {" & vbCrLf)
            strTemp.Append(strHiddenTxtName & ".value ='2<html><head></head><body></body></html>';" & vbCrLf & vbCrLf)
            strTemp.Append("} else {" & vbCrLf)
            strTemp.Append(strHiddenTxtName & ".value =" & Chr(39) & "2" & Chr(39) & "+" & uEditorName & ".document.body.innerText.toString();}" & vbCrLf)
            strTemp.Append(strID & "_blHtmlMode = false;" & vbCrLf)
            strTemp.Append("if (" & uEditorName & ".document.body.innerText.toString().length==0) {" & vbCrLf)
            strTemp.Append("sTmp ='<html><head></head><body></body></html>';" & vbCrLf)
            strTemp.Append("} else {" & vbCrLf)
            strTemp.Append("sTmp = " & uEditorName & ".document.body.innerText;}" & vbCrLf)
            ' clear, close, open, write replaces the whole document, head included, with the
            ' source text parsed as markup.
            strTemp.Append(uEditorName & ".document.clear();" & vbCrLf)
            strTemp.Append(uEditorName & ".document.close();" & vbCrLf)
            strTemp.Append(uEditorName & ".document.open();" & vbCrLf)
            strTemp.Append(uEditorName & ".document.write(sTmp);" & vbCrLf)
        Else
            ' Without a head, the text typed in HTML mode becomes the body's markup directly.
            strTemp.Append(strHiddenTxtName & ".value =" & Chr(39) & "2" & Chr(39) & "+" & uEditorName & ".document.body.innerText.toString();" & vbCrLf)
            strTemp.Append(strID & "_blHtmlMode = false;" & vbCrLf)
            strTemp.Append("sTmp = " & uEditorName & ".document.body.innerText; " & uEditorName & ".document.body.innerHTML = sTmp;" & vbCrLf)
            strTemp.Append(uEditorName & ".document.body.style.fontFamily = ""verdana, arial, tahoma"";" & vbCrLf)
            strTemp.Append(uEditorName & ".document.body.style.fontSize = ""10pt"";" & vbCrLf)
        End If

        ' Tab image paths are built by plain concatenation with a slash, not through CombineUrl.
        strTemp.Append("document." & strID & "_tab1.src = " & Chr(34) & strIconPath & "/mode_design_on.gif" & Chr(34) & "; document." & strID & "_tab2.src = " & Chr(34) & strIconPath & "/mode_html_off.gif" & Chr(34) & "; " & vbCrLf)
        strTemp.Append(uEditorName & ".focus(); " & strID & "_enableButtons();" & vbCrLf)
        ' EnterHtmlMode flipped bluEditorLineStatus, and this call flips it back while redrawing.
        ' If guidelines were on before HTML mode, the flag is false here, the toggle draws
        ' outlines on the new document and sets it to true.
        strTemp.Append(strID & "_toggleGuidelines();" & vbCrLf)
        strTemp.Append("return true;}" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)
        ' The only function whose name has no strID prefix. It pastes the given HTML at the
        ' frame's caret.
        strTemp.Append("function commentEmoticon(emot){" & vbCrLf)
        strTemp.Append(uEditorName & ".focus();" & vbCrLf)
        strTemp.Append("var r = " & uEditorName & ".document.selection.createRange();" & vbCrLf)
        strTemp.Append("r.pasteHTML(emot);}" & vbCrLf & vbCrLf)

        ' Pastes a div holding an empty span with the temporary id "temp", focuses that span, then
        ' removes the id so the next insertion can find its own new span by the same id.
        strTemp.Append("function " & strID & "_InsertFloatFont() {" & vbCrLf)
        strTemp.Append(uEditorName & ".focus();" & vbCrLf)
        strTemp.Append("var elemStr = '<div><span id=""temp"" onclick=""this.focus();"" style=\'width:100\'></span></div>';" & vbCrLf)
        strTemp.Append("var r = " & uEditorName & ".document.selection.createRange();" & vbCrLf)
        strTemp.Append("r.pasteHTML(elemStr); var thisElem = " & uEditorName & ".document.getElementById('temp'); thisElem.focus();" & vbCrLf)
        strTemp.Append("thisElem.removeAttribute('id');" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' Switches to source view. The current markup, the whole document with a head or the body
        ' without one, is saved with prefix '1' and shown as plain text in a monospace font, and
        ' the menubar is disabled.
        strTemp.Append("function " & strID & "_EnterHtmlMode(){" & vbCrLf)
        strTemp.Append("if (" & strID & "_blHtmlMode == false){" & vbCrLf)

        If blHasHead = True Then
            ' outerHTML of the document element includes the html tag and head, so a later switch
            ' back restores the full document.
            strTemp.Append(strHiddenTxtName & ".value =" & Chr(39) & "1" & Chr(39) & "+" & uEditorName & ".document.documentElement.outerHTML;" & vbCrLf)
            strTemp.Append("sTmp = " & uEditorName & ".document.documentElement.outerHTML;" & vbCrLf)
            strTemp.Append(uEditorName & ".document.clear();" & vbCrLf)
            strTemp.Append(uEditorName & ".document.close();" & vbCrLf)
            strTemp.Append(uEditorName & ".document.open();" & vbCrLf)
            ' The document is reset to an empty skeleton first, so the source can be shown as text
            ' in a fresh body.
            strTemp.Append(uEditorName & ".document.write(" & Chr(34) & "<HTML><HEAD></HEAD><BODY></BODY></HTML>" & Chr(34) & ");" & vbCrLf)
            strTemp.Append(uEditorName & ".document.body.innerText= sTmp;" & vbCrLf)
        Else
            strTemp.Append(strHiddenTxtName & ".value =" & Chr(39) & "1" & Chr(39) & "+" & uEditorName & ".document.body.innerHTML;" & vbCrLf)
            ' Assigning the markup to innerText displays tags literally, e.g. <b>x</b> shows as
            ' the seven characters, not bold x.
            strTemp.Append("sTmp = " & uEditorName & ".document.body.innerHTML; " & uEditorName & ".document.body.innerText = sTmp;" & vbCrLf)
        End If

        strTemp.Append(uEditorName & ".document.body.style.fontFamily = ""courier new, monospace"";" & vbCrLf)
        strTemp.Append(uEditorName & ".document.body.style.fontSize = ""10pt"";" & vbCrLf)
        strTemp.Append(strID & "_blHtmlMode = true;" & vbCrLf)
        strTemp.Append("document." & strID & "_tab1.src = " & Chr(34) & strIconPath & "/mode_design_off.gif" & Chr(34) & "; document." & strID & "_tab2.src = " & Chr(34) & strIconPath & "/mode_html_on.gif" & Chr(34) & ";" & vbCrLf)
        strTemp.Append(uEditorName & ".focus(); " & strID & "_disableButtons();" & vbCrLf)
        ' Flips the guideline flag without redrawing, so that EnterDesignMode's call to
        ' toggleGuidelines flips it back and restores the previous guideline state on the rebuilt
        ' document.
        strTemp.Append("if(" & strID & "_bluEditorLineStatus) {" & strID & "_bluEditorLineStatus = false;} else {" & strID & "_bluEditorLineStatus = true;}" & vbCrLf)

        strTemp.Append("return true;}" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)
        ' Runs the frame's own InsertImage command with its user interface flag set.
        strTemp.Append("function " & strID & "_insertImage() {" & vbCrLf)
        strTemp.Append(uEditorName & ".focus();" & vbCrLf)
        strTemp.Append(uEditorName & ".document.execCommand('InsertImage','1','');" & vbCrLf)
        strTemp.Append("return;" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        strTemp.Append("function " & strID & "_Undo() {" & vbCrLf)
        strTemp.Append(uEditorName & ".focus();" & vbCrLf)
        strTemp.Append(uEditorName & ".document.execCommand('undo','',null);}" & vbCrLf & vbCrLf)

        strTemp.Append("function " & strID & "_Redo() {" & vbCrLf)
        strTemp.Append(uEditorName & ".focus();" & vbCrLf)
        strTemp.Append(uEditorName & ".document.execCommand('redo','',null);}" & vbCrLf & vbCrLf)

        ' Calls cmdExec with no option, so the command's own prompt supplies the link target.
        strTemp.Append("function " & strID & "_createLink() {" & vbCrLf)
        strTemp.Append(strID & "_cmdExec(""CreateLink"");" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' Toggles a dotted grey outline on tables with border 0 and on their cells, so invisible
        ' tables can be seen while editing. Tables with a border are never touched.
        strTemp.Append("function " & strID & "_toggleGuidelines() {" & vbCrLf)
        strTemp.Append("var oTables = " & uEditorName & ".document.getElementsByTagName('TABLE');" & vbCrLf)
        strTemp.Append("if(" & strID & "_bluEditorLineStatus) {" & vbCrLf)
        strTemp.Append("for (i=0;i<oTables.length;i++) {" & vbCrLf)
        strTemp.Append("if(oTables[i].border == 0) {" & vbCrLf)
        ' Empty strings clear the runtimeStyle values and bring back the element's normal
        ' appearance. runtimeStyle is used instead of the inline style.
        strTemp.Append("oTables[i].runtimeStyle.borderWidth = '';" & vbCrLf)
        strTemp.Append("oTables[i].runtimeStyle.borderColor = '';" & vbCrLf)
        strTemp.Append("oTables[i].runtimeStyle.borderStyle = '';" & vbCrLf)
        strTemp.Append("for(j=0;j<oTables[i].getElementsByTagName('TD').length;j++) {" & vbCrLf)
        strTemp.Append("oTables[i].getElementsByTagName('TD')[j].runtimeStyle.border = '';" & vbCrLf)
        strTemp.Append("}}}" & vbCrLf & vbCrLf)
        strTemp.Append(strID & "_bluEditorLineStatus = false;" & vbCrLf)
        strTemp.Append("} else {" & vbCrLf)
        strTemp.Append("for (i=0;i<oTables.length;i++) {" & vbCrLf)
        strTemp.Append("if(oTables[i].border == 0) {" & vbCrLf)
        ' Draws a 1px dotted #888888 outline on the table and on every TD it contains, then
        ' records that guidelines are now on.
        strTemp.Append("oTables[i].runtimeStyle.borderWidth = 1;" & vbCrLf)
        strTemp.Append("oTables[i].runtimeStyle.borderColor = '#888888';" & vbCrLf)
        strTemp.Append("oTables[i].runtimeStyle.borderStyle = 'dotted';" & vbCrLf)
        strTemp.Append("for (j=0;j<oTables[i].getElementsByTagName('TD').length;j++)" & vbCrLf)
        strTemp.Append("oTables[i].getElementsByTagName('TD')[j].runtimeStyle.border = '#888888 1 dotted';" & vbCrLf)
        strTemp.Append("}}" & vbCrLf & vbCrLf)
        strTemp.Append(strID & "_bluEditorLineStatus = true;" & vbCrLf)
        strTemp.Append("}}" & vbCrLf & vbCrLf)

        ' Inserts a table at the caret. Defaults come from the properties object, a modal dialog
        ' edits them, and the result is built as markup and pasted.
        strTemp.Append("function " & strID & "_insertTable() {" & vbCrLf)
        strTemp.Append("var args = new Array();" & vbCrLf)
        strTemp.Append("var arr = null;" & vbCrLf)
        ' A table cannot be pasted over a selected control, so the function returns before any
        ' dialog opens.
        strTemp.Append("if (" & uEditorName & ".document.selection.type == """ & "Control" & Chr(34) & ") {alert(""You cannot insert a table when you have a control selected.")

        strTemp.Append(Chr(34) & "); return;}" & vbCrLf)
        strTemp.Append("var hideme = " & strID & "_getObj('" & strID & "_TbMenu_TbMenu');" & vbCrLf)
        strTemp.Append("if (hideme != null) {hideme.style.display = 'none';}" & vbCrLf)
        ' Dialog defaults come from the zero-size object emitted by CreateIEObjects, reached as a
        ' form member, so strFormName must name the page's form.
        strTemp.Append("args[" & Chr(34) & "NumRows" & Chr(34) & "] = " & strFormName & "." & strID & "_objTbPropertys.NumRows;" & vbCrLf)
        strTemp.Append("args[" & Chr(34) & "NumCols" & Chr(34) & "] = " & strFormName & "." & strID & "_objTbPropertys.NumCols;" & vbCrLf)
        strTemp.Append("args[" & Chr(34) & "TableAttrs" & Chr(34) & "] = " & strFormName & "." & strID & "_objTbPropertys.TableAttrs;" & vbCrLf)
        strTemp.Append("args[" & Chr(34) & "CellAttrs" & Chr(34) & "] = " & strFormName & "." & strID & "_objTbPropertys.CellAttrs;" & vbCrLf)
        strTemp.Append("args[" & Chr(34) & "Caption" & Chr(34) & "] = " & strFormName & "." & strID & "_objTbPropertys.Caption;" & vbCrLf)
        strTemp.Append("arr = null;" & vbCrLf)
        ' showModalDialog blocks until argsDialog.aspx closes and returns its result. A null
        ' result, for example when the dialog is cancelled, skips the insertion entirely.
        strTemp.Append("arr = showModalDialog(""" & strDialogPath & "/argsDialog.aspx"",args,""font-family:Verdana; font-size:10; dialogWidth:325px; dialogHeight:268px; center:yes; scroll:no; help:no; edge: Sunken; status: no;"");" & vbCrLf)
        strTemp.Append("if (arr != null) {" & vbCrLf)
        ' NumRows, NumCols, TableAttrs, CellAttrs and Caption are assigned without var, so they
        ' are page-wide globals. A key the dialog omits, or a null row or column count, keeps the
        ' value from an earlier insertion.
        strTemp.Append("for ( elem in arr ) {" & vbCrLf)
        strTemp.Append("if (""NumRows"" == elem && arr[""NumRows""] != null) {" & vbCrLf)
        strTemp.Append("NumRows = arr[""NumRows""];" & vbCrLf)
        strTemp.Append("} else if (""NumCols"" == elem && arr[""NumCols""] != null) {" & vbCrLf)
        strTemp.Append("NumCols = arr[""NumCols""];" & vbCrLf)
        strTemp.Append("} else if (""TableAttrs"" == elem) {" & vbCrLf)
        strTemp.Append("TableAttrs = arr[""TableAttrs""];" & vbCrLf)
        strTemp.Append("} else if (""CellAttrs"" == elem) {" & vbCrLf)
        strTemp.Append("CellAttrs = arr[""CellAttrs""];" & vbCrLf)
        strTemp.Append("} else if (""Caption"" == elem) {" & vbCrLf)
        strTemp.Append("Caption = arr[""Caption""];" & vbCrLf)
        strTemp.Append("}}" & vbCrLf & vbCrLf)
        ' For NumRows 2 and NumCols 3 this yields the table tag with TableAttrs, then two rows of
        ' three empty cells carrying CellAttrs. Caption is read but not written into the markup.
        strTemp.Append("var strTable = """ & "<table "" + TableAttrs + "">"";" & vbCrLf)
        strTemp.Append("for (i=0; i < NumRows; i++) {" & vbCrLf)
        strTemp.Append("strTable = strTable + "" <tr> "";" & vbCrLf)
        strTemp.Append("for (j=0; j < NumCols; j++) {strTable = strTable + ""<td "" + CellAttrs + ""></td>"";}" & vbCrLf)
        strTemp.Append("strTable = strTable + ""</tr>"";" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)
        strTemp.Append("strTable = strTable + ""</table>"";" & vbCrLf)
        strTemp.Append(uEditorName & ".focus();" & vbCrLf)
        strTemp.Append("var r = " & uEditorName & ".document.selection.createRange();" & vbCrLf)
        strTemp.Append("r.pasteHTML(strTable);" & vbCrLf)
        ' Flipping the flag and then toggling redraws guidelines in their current state, so the
        ' new table matches: it gets outlines if they were on and stays plain if they were off.
        strTemp.Append("if(" & strID & "_bluEditorLineStatus) {" & strID & "_bluEditorLineStatus = false;} else {" & strID & "_bluEditorLineStatus = true;}" & vbCrLf)
        strTemp.Append(strID & "_toggleGuidelines();" & vbCrLf)
        strTemp.Append("}}" & vbCrLf & vbCrLf)

        ' Adds a row below the caret's row. The editor argument is the frame name used with
        ' window[editor], and nothing happens unless the caret is inside a table row.
        strTemp.Append("function " & strID & "_table_insert_row(editor)" & vbCrLf)
        strTemp.Append("{" & vbCrLf)
        strTemp.Append(uEditorName & ".focus();" & vbCrLf)
        strTemp.Append("var ct = " & strID & "_getTable(editor);" & vbCrLf)
        strTemp.Append("var cr = " & strID & "_getTR(editor);" & vbCrLf)
        strTemp.Append("if (ct && cr){" & vbCrLf)
        ' Cells of the current row that already span down are widened by one row instead of being
        ' copied, because they cover the new row too. Other cells are copied with cloneNode, which
        ' copies the element but not its contents.
        strTemp.Append("var newr = ct.insertRow(cr.rowIndex+1);" & vbCrLf)
        strTemp.Append("for (i=0; i<cr.cells.length; i++)" & vbCrLf)
        strTemp.Append("{if (cr.cells(i).rowSpan > 1)" & vbCrLf)
        strTemp.Append("{cr.cells(i).rowSpan++;}" & vbCrLf)
        strTemp.Append("else" & vbCrLf)
        strTemp.Append("{var newc = cr.cells(i).cloneNode(); newr.appendChild(newc);}" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)
        ' A cell in an earlier row that reaches past the current row, one where rowSpan exceeds
        ' cr.rowIndex minus i, also grows. A cell in row 0 with rowSpan 3, when row 1 is current,
        ' becomes rowSpan 4.
        strTemp.Append("for (i=0; i<cr.rowIndex; i++)" & vbCrLf)
        strTemp.Append("{var tempr = ct.rows(i);" & vbCrLf)
        strTemp.Append("for (j=0; j<tempr.cells.length; j++)" & vbCrLf)
        strTemp.Append("{if (tempr.cells(j).rowSpan > (cr.rowIndex - i)) {tempr.cells(j).rowSpan++;}" & vbCrLf)
        strTemp.Append("}}" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)
        ' Selecting a fresh range puts the caret back into the frame after the table edit.
        strTemp.Append("var tControl = window[editor].document.selection.createRange();" & vbCrLf)
        strTemp.Append("tControl.select();" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' Deletes the caret's row while keeping rowspans consistent. Removing the only row removes
        ' the whole table.
        strTemp.Append("function " & strID & "_table_delete_row(editor)" & vbCrLf)
        strTemp.Append("{" & vbCrLf)
        strTemp.Append(uEditorName & ".focus();" & vbCrLf)
        strTemp.Append("var ct = " & strID & "_getTable(editor);" & vbCrLf)
        strTemp.Append("var cr = " & strID & "_getTR(editor);" & vbCrLf)
        strTemp.Append("var cd = " & strID & "_getTD(editor);" & vbCrLf)
        strTemp.Append("if (cd && cr && ct)" & vbCrLf)
        ' rows.length of 1 or less means no row would remain, so the table node is removed
        ' instead.
        strTemp.Append("{if (ct.rows.length<=1) {ct.removeNode(true);}" & vbCrLf)
        strTemp.Append("else {" & vbCrLf)
        ' The matrix is built before any rowSpan changes, so it describes the table as it was.
        strTemp.Append("var tm = " & strID & "_FormCellMatrix(ct);" & vbCrLf)
        ' Cells above that span into the deleted row lose one row of span; the test is the same as
        ' in table_insert_row.
        strTemp.Append("for (i=0; i<cr.rowIndex; i++)" & vbCrLf)
        strTemp.Append("{var tempr = ct.rows(i);" & vbCrLf)
        strTemp.Append("for (j=0; j<tempr.cells.length; j++)" & vbCrLf)
        strTemp.Append("{if (tempr.cells(j).rowSpan > (cr.rowIndex - i))" & vbCrLf)
        strTemp.Append("{tempr.cells(j).rowSpan--;}}}" & vbCrLf)
        ' Walks the deleted row by visual column. curCI versus prevCI makes a cell spanning
        ' several columns be handled once, and -1 entries, covered from above, are skipped.
        strTemp.Append("curCI = -1;" & vbCrLf)
        strTemp.Append("for (i=0; i<tm[cr.rowIndex].length; i++)" & vbCrLf)
        strTemp.Append("{prevCI = curCI;" & vbCrLf)
        strTemp.Append("curCI = tm[cr.rowIndex][i];" & vbCrLf)
        ' A cell that starts here and spans down would vanish with the row, so a copy is moved
        ' into the next row, and only when a next row exists.
        strTemp.Append("if (curCI != -1 && curCI != prevCI && cr.cells(curCI).rowSpan>1 && (cr.rowIndex+1)<ct.rows.length)" & vbCrLf)
        strTemp.Append("{ni = i;" & vbCrLf)
        strTemp.Append("nrCI = tm[cr.rowIndex+1][ni];" & vbCrLf)
        ' Finds the insertion index in the next row: the first visual column at or after this one
        ' that starts a cell there, or the row's end when none does.
        strTemp.Append("while (nrCI == -1)" & vbCrLf)
        strTemp.Append("{ni++;" & vbCrLf & vbCrLf)
        strTemp.Append("if (ni<ct.rows(cr.rowIndex+1).cells.length) {nrCI = tm[cr.rowIndex+1][ni];}" & vbCrLf)
        strTemp.Append("else {nrCI = ct.rows(cr.rowIndex+1).cells.length;}}" & vbCrLf)
        ' The span is reduced before cloning, so the copy takes the shorter rowSpan. A cell with
        ' rowSpan 2 becomes a rowSpan 1 copy in the next row, without its contents.
        strTemp.Append("var newc = ct.rows(cr.rowIndex+1).insertCell(nrCI);" & vbCrLf)
        strTemp.Append("ct.rows(cr.rowIndex).cells(curCI).rowSpan--;" & vbCrLf)
        strTemp.Append("var nc = ct.rows(cr.rowIndex).cells(curCI).cloneNode();" & vbCrLf)
        strTemp.Append("newc.replaceNode(nc);" & vbCrLf)
        ' The columns the moved cell now occupies are recorded in the next row's matrix, and later
        ' entries shift up by one to match the inserted cell.
        strTemp.Append("cs = (cr.cells(curCI).colSpan>1)?cr.cells(curCI).colSpan:1;" & vbCrLf)
        strTemp.Append("for (j=i; j<(i+cs);j++)" & vbCrLf)
        strTemp.Append("{tm[cr.rowIndex+1][j] = nrCI; nj = j;}" & vbCrLf)
        ' nj holds the last column set above. From there on, every cell index in the next row is
        ' raised, including nj itself, which keeps the following cells' indexes in step with the
        ' insertion.
        strTemp.Append("for (j=nj; j<tm[cr.rowIndex+1].length; j++)" & vbCrLf)
        strTemp.Append("{if (tm[cr.rowIndex+1][j] != -1) {tm[cr.rowIndex+1][j]++;}" & vbCrLf)
        strTemp.Append("}}}" & vbCrLf & vbCrLf)
        ' The row is deleted only after the spans are repaired, because the repair relies on
        ' cr.rowIndex and the original rows.
        strTemp.Append("ct.deleteRow(cr.rowIndex);" & vbCrLf)

        strTemp.Append("}}" & vbCrLf)
        strTemp.Append("var tControl = window[editor].document.selection.createRange();" & vbCrLf)
        strTemp.Append("tControl.select();" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' Adds a column after the caret's cell. It maps the cell to its visual column through the
        ' matrix, then widens or inserts in every row at that column.
        strTemp.Append("function " & strID & "_table_insert_column(editor)" & vbCrLf)
        strTemp.Append("{" & vbCrLf)
        strTemp.Append(uEditorName & ".focus();" & vbCrLf)
        strTemp.Append("var ct = " & strID & "_getTable(editor);" & vbCrLf)
        strTemp.Append("var cr = " & strID & "_getTR(editor);" & vbCrLf)
        strTemp.Append("var cd = " & strID & "_getTD(editor);" & vbCrLf)
        strTemp.Append("if (cd && cr && ct)" & vbCrLf)
        strTemp.Append("{var tm = " & strID & "_FormCellMatrix(ct);" & vbCrLf)
        ' Converts the cell's DOM index to its visual column; with spans earlier in the row the
        ' two differ. The first column holding the index wins.
        strTemp.Append("for (j=0; j<tm[cr.rowIndex].length; j++)" & vbCrLf)
        strTemp.Append("{if (tm[cr.rowIndex][j] == cd.cellIndex)" & vbCrLf)
        strTemp.Append("{realIndex=j; break;}}" & vbCrLf)
        ' Rows whose entry is -1 are covered by a cell from above and get nothing, since the
        ' spanning cell's own row handles it.
        strTemp.Append("for (i=0; i<ct.rows.length; i++)" & vbCrLf)
        strTemp.Append("{if (tm[i][realIndex] != -1)" & vbCrLf)
        strTemp.Append("{if (ct.rows(i).cells(tm[i][realIndex]).colSpan > 1)" & vbCrLf)
        strTemp.Append("{ct.rows(i).cells(tm[i][realIndex]).colSpan++;}" & vbCrLf)
        strTemp.Append("else {" & vbCrLf)
        ' Inserts an empty cell after the target, then replaces it with a copy of the target
        ' cell's element, so the new cell takes its attributes but not its contents.
        strTemp.Append("var newc = ct.rows(i).insertCell(tm[i][realIndex]+1);" & vbCrLf)
        strTemp.Append("var nc = ct.rows(i).cells(tm[i][realIndex]).cloneNode();" & vbCrLf)
        strTemp.Append("newc.replaceNode(nc);" & vbCrLf)
        strTemp.Append("}}}}" & vbCrLf & vbCrLf)
        strTemp.Append("var tControl = window[editor].document.selection.createRange();" & vbCrLf)
        strTemp.Append("tControl.select();" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' Deletes the caret's visual column. Cells spanning several columns are narrowed and
        ' single-column cells are removed; a table with one visual column is removed whole.
        strTemp.Append("function " & strID & "_table_delete_column(editor)" & vbCrLf)
        strTemp.Append("{" & vbCrLf)
        strTemp.Append(uEditorName & ".focus();" & vbCrLf)
        strTemp.Append("var ct = " & strID & "_getTable(editor);" & vbCrLf)
        strTemp.Append("var cr = " & strID & "_getTR(editor);" & vbCrLf)
        strTemp.Append("var cd = " & strID & "_getTD(editor);" & vbCrLf)
        strTemp.Append("if (cd && cr && ct) {" & vbCrLf)
        strTemp.Append("var tm = " & strID & "_FormCellMatrix(ct);" & vbCrLf)
        ' tm[0].length is the number of visual columns in the first row.
        strTemp.Append("if (tm[0].length<=1)" & vbCrLf)
        strTemp.Append("{ct.removeNode(true);}" & vbCrLf)
        strTemp.Append("else" & vbCrLf)
        strTemp.Append("{for (j=0; j<tm[cr.rowIndex].length; j++)" & vbCrLf)
        strTemp.Append("{if (tm[cr.rowIndex][j] == cd.cellIndex)" & vbCrLf)
        strTemp.Append("{realIndex=j; break;}}" & vbCrLf)
        ' As in insert, covered positions (-1) are skipped, so a cell spanning rows is deleted or
        ' narrowed once, in its starting row.
        strTemp.Append("for (i=0; i<ct.rows.length; i++)" & vbCrLf)
        strTemp.Append("{if (tm[i][realIndex] != -1)" & vbCrLf)
        strTemp.Append("{if (ct.rows(i).cells(tm[i][realIndex]).colSpan>1) {ct.rows(i).cells(tm[i][realIndex]).colSpan--;}" & vbCrLf)
        strTemp.Append("else {ct.rows(i).deleteCell(tm[i][realIndex]);}" & vbCrLf)
        strTemp.Append("}}}}" & vbCrLf)
        strTemp.Append("var tControl = window[editor].document.selection.createRange();" & vbCrLf)
        strTemp.Append("tControl.select();" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' Returns the table that is selected as a control, or the table enclosing the caret. It
        ' returns null when a non-table control is selected, or when the walk up reaches BODY or
        ' FORM first.
        strTemp.Append("function " & strID & "_getTable(editor)" & vbCrLf)
        strTemp.Append("{if (window[editor].document.selection.type == ""Control"") {" & vbCrLf)
        strTemp.Append("var tControl = window[editor].document.selection.createRange();" & vbCrLf)
        strTemp.Append("if (tControl(0).tagName == 'TABLE') {return(tControl(0));}" & vbCrLf)
        strTemp.Append("else{return(null);}" & vbCrLf)
        strTemp.Append("} else {" & vbCrLf)
        ' parentElement() is a method on the text range but a property on elements, hence the two
        ' spellings in this walk.
        strTemp.Append("var tControl = window.frames[editor].document.selection.createRange();" & vbCrLf)
        strTemp.Append("tControl = tControl.parentElement();" & vbCrLf)
        strTemp.Append("while ((tControl.tagName != 'TABLE') && (tControl.tagName != 'BODY') && (tControl.tagName != 'FORM'))" & vbCrLf)
        strTemp.Append("{tControl = tControl.parentElement;}" & vbCrLf)
        strTemp.Append("if (tControl.tagName == 'TABLE'){return(tControl);}" & vbCrLf)
        strTemp.Append("else {return(null);}" & vbCrLf)
        strTemp.Append("}" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' Returns the row enclosing the caret, or null for a control selection or when TABLE or
        ' BODY is reached first.
        strTemp.Append("function " & strID & "_getTR(editor)" & vbCrLf)
        strTemp.Append("{" & vbCrLf)
        strTemp.Append("if (window[editor].document.selection.type != ""Control"")" & vbCrLf)
        strTemp.Append("{" & vbCrLf)
        strTemp.Append("var tControl = window[editor].document.selection.createRange();" & vbCrLf)
        strTemp.Append("tControl = tControl.parentElement();" & vbCrLf)
        strTemp.Append("while ((tControl.tagName != 'TR') && (tControl.tagName != 'TABLE') && (tControl.tagName != 'BODY'))" & vbCrLf)
        strTemp.Append("{tControl = tControl.parentElement;}" & vbCrLf)
        strTemp.Append("if (tControl.tagName.toUpperCase() == 'TR')" & vbCrLf)
        strTemp.Append("{return(tControl);}" & vbCrLf)
        strTemp.Append("else" & vbCrLf)
        strTemp.Append("{return(null);}" & vbCrLf)
        strTemp.Append("}" & vbCrLf)
        strTemp.Append("else" & vbCrLf)
        strTemp.Append("{return(null);}" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' Like getTR but accepts TD or TH, stopping at TABLE or BODY.
        strTemp.Append("function " & strID & "_getTD(editor) {" & vbCrLf)
        strTemp.Append("if (window[editor].document.selection.type != ""Control"") {" & vbCrLf)
        strTemp.Append("var tControl = window[editor].document.selection.createRange();" & vbCrLf)
        strTemp.Append("tControl = tControl.parentElement();" & vbCrLf)
        strTemp.Append("while ((tControl.tagName != 'TD') && (tControl.tagName != 'TH') && (tControl.tagName != 'TABLE') && (tControl.tagName != 'BODY')) {tControl = tControl.parentElement;}" & vbCrLf)
        strTemp.Append("if ((tControl.tagName.toUpperCase() == 'TD') || (tControl.tagName.toUpperCase() == 'TH'))" & vbCrLf)
        strTemp.Append("{return(tControl);}" & vbCrLf)
        strTemp.Append("else" & vbCrLf)
        strTemp.Append("{return(null);}" & vbCrLf)
        strTemp.Append("}" & vbCrLf)
        strTemp.Append("else" & vbCrLf)
        strTemp.Append("{return(null);}" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' Builds a grid tm[row][visualColumn] holding the cellIndex of the cell that starts at
        ' that position, and -1 where a rowspan from above covers it. For rows [A rowSpan=2, B]
        ' and [C], the result is tm[0]=[0,1] and tm[1]=[-1,0].
        strTemp.Append("function " & strID & "_FormCellMatrix(ct)" & vbCrLf)
        strTemp.Append("{" & vbCrLf)
        strTemp.Append("var tm = new Array();" & vbCrLf)
        ' All row arrays are created first, because a rowspan writes into later rows before they
        ' are visited.
        strTemp.Append("for (i=0; i<ct.rows.length; i++) {tm[i]=new Array();}" & vbCrLf)
        strTemp.Append("for (i=0; i<ct.rows.length; i++)" & vbCrLf)
        strTemp.Append("{jr=0; " & vbCrLf)
        strTemp.Append("for (j=0; j<ct.rows(i).cells.length;j++) {" & vbCrLf)
        ' Skips positions already filled by a span from an earlier row. In the example, C lands in
        ' column 1 because tm[1][0] is already -1.
        strTemp.Append("while (tm[i][jr] != undefined) {jr++;}" & vbCrLf)
        ' A colSpan or rowSpan of 0 or missing is treated as 1 through the conditional.
        strTemp.Append("for (jh=jr; jh<jr+(ct.rows(i).cells(j).colSpan?ct.rows(i).cells(j).colSpan:1);jh++) {" & vbCrLf)
        strTemp.Append("for (jv=i; jv<i+(ct.rows(i).cells(j).rowSpan?ct.rows(i).cells(j).rowSpan:1);jv++)" & vbCrLf)
        ' Only the starting row records the cell index; the rows it covers below get -1.
        strTemp.Append("{if (jv==i){tm[jv][jh]=ct.rows(i).cells(j).cellIndex;}" & vbCrLf)
        strTemp.Append("else {tm[jv][jh]=-1;}}" & vbCrLf)
        strTemp.Append("}}}" & vbCrLf)
        strTemp.Append("return(tm);" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' Looks up an element through document.all in the browsers flagged at load time, and
        ' through getElementById otherwise.
        strTemp.Append("function " & strID & "_getObj(id) {if (" & strID & "_IEBrowse) {return document.all[id];}" & vbCrLf)
        strTemp.Append("else {return document.getElementById(id);}}" & vbCrLf & vbCrLf)

        ' Takes indexes into colGrades and passes the digits on. addColor(6,6,1) gives
        ' 'D','D','3', which becomes #DDDD33.
        strTemp.Append("function " & strID & "_addColor(r, g, b) {" & vbCrLf)
        strTemp.Append("var red = " & strID & "_colGrades[r];" & vbCrLf)
        strTemp.Append("var green = " & strID & "_colGrades[g];" & vbCrLf)
        strTemp.Append("var blue = " & strID & "_colGrades[b];" & vbCrLf)
        strTemp.Append(strID & "_addColorValue(red, green, blue);" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' Appends to the shared array at its current length, doubling each digit into a six-digit
        ' colour: '1','3','5' gives #113355.
        strTemp.Append("function " & strID & "_addColorValue(r, g, b) {" & vbCrLf)
        strTemp.Append(strID & "_colArray[" & strID & "_colArray.length] = '#' + r + r + g + g + b + b;" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' Fills colArray with eight greys from #111111 to #FFFFFF, then colour ramps. Each call
        ' appends 130 entries without resetting the array, and Init calls it once.
        strTemp.Append("function " & strID & "_genColors() {" & vbCrLf)
        strTemp.Append(strID & "_addColorValue('1','1','1');" & vbCrLf)
        strTemp.Append(strID & "_addColorValue('3','3','3');" & vbCrLf)
        strTemp.Append(strID & "_addColorValue('5','5','5');" & vbCrLf)
        strTemp.Append(strID & "_addColorValue('7','7','7');" & vbCrLf)
        strTemp.Append(strID & "_addColorValue('9','9','9');" & vbCrLf)
        strTemp.Append(strID & "_addColorValue('B','B','B');" & vbCrLf)
        strTemp.Append(strID & "_addColorValue('D','D','D');" & vbCrLf)
        strTemp.Append(strID & "_addColorValue('F','F','F');" & vbCrLf)

        ' Loops up to length, 8, step a through 1..7 (7 colours); loops up to length - 1 stop at
        ' 6. This first group yields 39 colours around grade 6 ('D').
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(6,6,a);" & vbCrLf)
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length - 1; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(6,a,6);" & vbCrLf)
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(a,6,6);" & vbCrLf)
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length - 1; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(a,a,6);" & vbCrLf)
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(a,6,a);" & vbCrLf)
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length - 1; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(6,a,a);" & vbCrLf)

        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length - 1; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(5,5,a);" & vbCrLf)
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(5,a,5);" & vbCrLf)
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(a,5,5);" & vbCrLf)
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(a,a,5);" & vbCrLf)
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(a,5,a);" & vbCrLf)
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(5,a,a);" & vbCrLf)

        ' Ramps against grade 0 ('1'), giving dark tones. Six loops of 7 give 42 colours, which
        ' with 8 greys, 39 and 41 makes 130.
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(0,0,a);" & vbCrLf)
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(0,a,0);" & vbCrLf)
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(a,0,0);" & vbCrLf)
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(a,a,0);" & vbCrLf)
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(a,0,a);" & vbCrLf)
        strTemp.Append("for (a = 1; a < " & strID & "_colGrades.length; a++)" & vbCrLf)
        strTemp.Append(strID & "_addColor(0,a,a);" & vbCrLf)
        strTemp.Append("return " & strID & "_colArray;" & vbCrLf)
        strTemp.Append("}" & vbCrLf & vbCrLf)

        ' Adds offsetTop up the offsetParent chain until document.body, giving the position
        ' relative to the body. An element at 10 inside a box at 50 whose offsetParent is the body
        ' gives 60.
        strTemp.Append("function " & strID & "_GetTopOfAbsoluteOffset(obj) {" & vbCrLf)
        strTemp.Append("var top = obj.offsetTop;" & vbCrLf)
        strTemp.Append("var parent = obj.offsetParent;" & vbCrLf)
        strTemp.Append("while (parent != document.body) {" & vbCrLf)
        strTemp.Append("top += parent.offsetTop;" & vbCrLf)
        strTemp.Append("parent = parent.offsetParent;" & vbCrLf)
        strTemp.Append("}" & vbCrLf)
        strTemp.Append("return top;" & vbCrLf)
        strTemp.Append("}" & vbCrLf)
        ' The same walk as the top version, using offsetLeft.
        strTemp.Append("function " & strID & "_GetLeftOfAbsoluteOffset(obj) {" & vbCrLf)
        strTemp.Append("var left = obj.offsetLeft;" & vbCrLf)
        strTemp.Append("var parent = obj.offsetParent;" & vbCrLf)
        strTemp.Append("while (parent != document.body) {" & vbCrLf)
        strTemp.Append("left += parent.offsetLeft;" & vbCrLf)
        strTemp.Append("parent = parent.offsetParent;" & vbCrLf)
        strTemp.Append("}" & vbCrLf)
        strTemp.Append("return left;" & vbCrLf)
        strTemp.Append("}" & vbCrLf)
        strTemp.Append("</script>" & vbCrLf & vbCrLf)

        Return strTemp.ToString
    End Function

    ''' <summary>
    ''' Joins two URL parts with exactly one slash after dropping one trailing backslash from each.
    ''' "icons/" with "/a.gif", "icons" with "a.gif" and "icons\" with "/a.gif" all give
    ''' icons/a.gif. A Nothing argument throws on EndsWith.
    ''' </summary>
    Private Function CombineUrl(ByVal Url1 As String, ByVal Url2 As String) As String
        ' Only one trailing backslash is removed, and backslashes elsewhere are kept.
        If Url1.EndsWith("\") Then Url1 = Url1.Substring(0, Url1.Length - 1)
        If Url2.EndsWith("\") Then Url2 = Url2.Substring(0, Url2.Length - 1)

        ' When Url1 already ends in a slash, a leading slash on Url2 is dropped, so the joint
        ' never doubles. With an empty Url1, "/x" is returned as is.
        If Url1.EndsWith("/") Then
            If Url2.StartsWith("/") Then Url2 = Url2.Substring(1)
            Return Url1 & Url2
        Else
            If Url2.StartsWith("/") Then
                Return Url1 & Url2
            Else
                Return Url1 & "/" & Url2
            End If
        End If
    End Function

End Class
