' Builds, as one string, the client-side JavaScript for one of the editor's colour pickers: a
' popup grid of swatches that applies the chosen colour to the editor's document. The constructor
' copies the editor's client id, menubar colours and form name once. CreateColorPicker bakes those
' values into the script. It prefixes every generated variable, function and element id with the
' editor id plus the picker id, so several pickers can share one page. The generated script calls
' functions and variables named with the editor prefix (_getObj, _colArray, _iLine, _uEditor,
' _objDialog and the offset helpers), so these have to be on the page when the picker runs.
Option Explicit On
Option Strict On

Imports ZENTEFEN.Controls.Collections

Public Class ColorManager
    ' Reference to our editor object
    Private uEditor As uEditor

    ' Form name of editor
    Private strFormName As String
    ''' <summary>
    ''' The colours are copied from the editor at construction. System.Drawing.Color is a structure,
    ''' so later changes to the editor's colours do not reach a ColorManager that already exists.
    ''' </summary>
    Private colMenubarColor As System.Drawing.Color
    Private colMenubarItemOverColor As System.Drawing.Color
    Private colMenubarItemOverBorder As System.Drawing.Color
    Private strID As String

    ' Constructor
    Public Sub New(ByVal objEditor As uEditor)
        Me.uEditor = objEditor
        ' Prefix for every generated name, and for the calls to the editor's own client functions,
        ' such as the prefixed _getObj.
        Me.strID = objEditor.TrimControlName(Me.uEditor.ClientID)
        Me.colMenubarColor = objEditor.MenubarColor
        Me.colMenubarItemOverColor = objEditor.MenubarItemOver
        Me.colMenubarItemOverBorder = objEditor.MenubarItemOverBorder
        Me.strFormName = objEditor.FormName
    End Sub

    ''' <summary>
    ''' Returns a script block for the picker named strObjID. Only "FontColor" and "Highlight" get
    ''' an execCommand and the hiding of the other popups; any other value gives a picker whose
    ''' setColor only hides the popup and resets the preview.
    ''' </summary>
    Public Function CreateColorPicker(ByVal strObjID As String) As String
        Dim strResult As New System.Text.StringBuilder
        ' For example, strID "ed1" and strObjID "FontColor" give "ed1_FontColor", so the popup div
        ' is "ed1_FontColor_DivLayer", the id that the Highlight picker hides.
        Dim strTempID As String = Me.strID & "_" & strObjID

        strResult.Append("<script language=""Javascript"">" & vbNewLine)

        ' Main Color Picker function
        strResult.Append("var " & strTempID & "_sInitColor = null;" & vbNewLine)
        ' State shared by the generated functions: _divSet makes the popup div get built only
        ' once, and _curId holds the id of the element that last opened it, which lets a second
        ' click close the popup.
        strResult.Append("var " & strTempID & "_divSet = false; " & "var " & strTempID & "_curId;" & vbNewLine & vbNewLine)

        ' setColor hides the popup, resets the preview cell to the menubar colour and then applies
        ' the colour to the editor document.
        strResult.Append("function " & strTempID & "_setColor(color) {" & vbNewLine)
        strResult.Append("var preview = " & Me.strID & "_getObj('" & strTempID & "_Preview');" & vbNewLine)
        strResult.Append("var picker = " & Me.strID & "_getObj('" & strTempID & "_DivLayer');" & vbNewLine)
        strResult.Append("picker.style.display = 'none';" & vbNewLine)
        strResult.Append("picker.style.zindex = 888888;" & vbNewLine)
        ' ColorTranslator.ToHtml gives a colour name for named colours and #RRGGBB for others;
        ' both are valid CSS here.
        strResult.Append("preview.style.background = '" & System.Drawing.ColorTranslator.ToHtml(Me.colMenubarColor) & "';" & vbNewLine)
        strResult.Append("preview.innerHTML = '&nbsp;';" & vbNewLine)

        If strObjID = "FontColor" Then
            ' ForeColor sets the text colour; the Highlight picker uses BackColor for the colour
            ' behind the text.
            strResult.Append(Me.strID & "_uEditor.document.execCommand(""ForeColor"", false, color);" & vbNewLine)
        ElseIf strObjID = "Highlight" Then
            strResult.Append(Me.strID & "_uEditor.document.execCommand(""BackColor"", false, color);" & vbNewLine)
        End If

        strResult.Append("}" & vbNewLine & vbNewLine)

        ' callColorDlg closes the popup and asks the form's dialog object for a colour, passing
        ' _sInitColor as the start value when it is set.
        strResult.Append("function " & strTempID & "_callColorDlg() {" & vbNewLine)
        strResult.Append("var picker = " & Me.strID & "_getObj('" & strTempID & "_DivLayer');" & vbNewLine)
        strResult.Append("picker.style.display = 'none';" & vbNewLine)

        strResult.Append("if (" & strTempID & "_sInitColor == null) { " & vbNewLine)
        strResult.Append("var " & strTempID & "_sColor = " & Me.strFormName & "." & Me.strID & "_objDialog.ChooseColorDlg(); }" & vbNewLine)

        strResult.Append("else {" & vbNewLine)
        strResult.Append("var " & strTempID & "_sColor = " & Me.strFormName & "." & Me.strID & "_objDialog.ChooseColorDlg(" & strTempID & "_sInitColor); }" & vbNewLine)
        ' The dialog result is turned into a hex string; toString(16) drops leading zeros, so it
        ' is padded below.
        strResult.Append(strTempID & "_sColor = " & strTempID & "_sColor.toString(16);" & vbNewLine)

        ' Example: a result of 255 becomes "ff" (length 2), gets "0000" in front and ends as
        ' "0000ff". No '#' is added before it reaches setColor.
        strResult.Append("if (" & strTempID & "_sColor.length < 6) {" & vbNewLine)
        strResult.Append("var " & strTempID & "_sTempString = ""000000"".substring(0,6-" & strTempID & "_sColor.length);" & vbNewLine)
        strResult.Append(strTempID & "_sColor = " & strTempID & "_sTempString.concat(" & strTempID & "_sColor);" & vbNewLine)
        strResult.Append("}" & vbNewLine)

        strResult.Append(strTempID & "_setColor(" & strTempID & "_sColor);" & vbNewLine)
        strResult.Append("}" & vbNewLine & vbNewLine)

        ' setDiv creates the popup once. If createElement or string innerHTML is not supported, it
        ' returns early and _divSet stays false, so each later pickColor call tries again.
        strResult.Append("function " & strTempID & "_setDiv() {" & vbNewLine)
        strResult.Append("if (!document.createElement) {return;}" & vbNewLine)

        strResult.Append("var " & Me.strID & "_elemDiv = document.createElement('div');" & vbNewLine)
        strResult.Append("if (typeof(" & Me.strID & "_elemDiv.innerHTML) != 'string') { return; }" & vbNewLine)

        strResult.Append(Me.strID & "_elemDiv.id = '" & strTempID & "_DivLayer';" & vbNewLine)
        strResult.Append(Me.strID & "_elemDiv.style.position = 'absolute';" & vbNewLine)
        strResult.Append(Me.strID & "_elemDiv.unselectable = 'on';" & vbNewLine)
        ' An Internet Explorer CSS filter that draws a drop shadow under the popup.
        strResult.Append(Me.strID & "_elemDiv.style.filter = 'progid:DXImageTransform.Microsoft.Shadow(color=""#888888"", Direction=120, Strength=3) alpha(Opacity=100)';" & vbNewLine)
        strResult.Append(Me.strID & "_elemDiv.style.display = 'none';" & vbNewLine)
        strResult.Append(Me.strID & "_elemDiv.style.border = '1px " & System.Drawing.ColorTranslator.ToHtml(Me.colMenubarColor) & " outset';" & vbNewLine)
        strResult.Append(Me.strID & "_elemDiv.style.background = '" & System.Drawing.ColorTranslator.ToHtml(Me.colMenubarColor) & "';" & vbNewLine)
        ' The table includes the _Preview cell, so setColor and UpdatePreview can only find the
        ' preview after this has run.
        strResult.Append(Me.strID & "_elemDiv.innerHTML = " & strTempID & "_getColorTable();" & vbNewLine)
        strResult.Append("document.body.appendChild(" & Me.strID & "_elemDiv);" & vbNewLine)
        strResult.Append(strTempID & "_divSet = true;" & vbNewLine)
        strResult.Append("}" & vbNewLine & vbNewLine)

        ' pickColor(id) opens the popup under the element with that id. It first hides the other
        ' colour popup and the toolbar menu so that only one popup is open.
        strResult.Append("function " & strTempID & "_pickColor(id) {" & vbNewLine)

        If strObjID = "FontColor" Then
            strResult.Append("var hideme = " & Me.strID & "_getObj('" & Me.strID & "_HighLightDivLayer');" & vbNewLine)
            strResult.Append("if (hideme != null) {hideme.style.display = 'none';}" & vbNewLine)
            strResult.Append("var hideme = " & Me.strID & "_getObj('" & Me.strID & "_TbMenu_TbMenu');" & vbNewLine)
            strResult.Append("if (hideme != null) {hideme.style.display = 'none';}" & vbNewLine)
        ElseIf strObjID = "Highlight" Then
            strResult.Append("var hideme = " & Me.strID & "_getObj('" & Me.strID & "_FontColor_DivLayer');" & vbNewLine)
            strResult.Append("if (hideme != null) {hideme.style.display = 'none';}" & vbNewLine)
            strResult.Append("var hideme = " & Me.strID & "_getObj('" & Me.strID & "_TbMenu_TbMenu');" & vbNewLine)
            strResult.Append("if (hideme != null) {hideme.style.display = 'none';}" & vbNewLine)
        End If

        ' The div is built on first use, so the swatch HTML is not created until the picker is
        ' first opened.
        strResult.Append("if (!" & strTempID & "_divSet) {" & strTempID & "_setDiv();}" & vbNewLine)

        strResult.Append("var picker = " & Me.strID & "_getObj('" & strTempID & "_DivLayer');" & vbNewLine)
        ' A second click on the same button while the popup is shown acts as a toggle and closes
        ' it.
        strResult.Append("if (id == " & strTempID & "_curId && picker.style.display == 'block') {" & vbNewLine)
        strResult.Append("picker.style.display = 'none';" & vbNewLine)
        strResult.Append("return;" & vbNewLine)
        strResult.Append("}" & vbNewLine & vbNewLine)

        strResult.Append(strTempID & "_curId = id;" & vbNewLine)
        strResult.Append("var thelink = " & Me.strID & "_getObj(id);" & vbNewLine)
        ' The popup is placed 20 px below the top of the clicked element and lined up with its
        ' left edge.
        strResult.Append("picker.style.top = " & Me.strID & "_GetTopOfAbsoluteOffset(thelink) + 20;" & vbNewLine)
        strResult.Append("picker.style.left = " & Me.strID & "_GetLeftOfAbsoluteOffset(thelink);" & vbNewLine)
        strResult.Append("picker.style.display = 'block';" & vbNewLine)
        strResult.Append("}" & vbNewLine & vbNewLine)

        ' getColorTable returns HTML text with four parts. The top row holds a preview cell
        ' spanning _iLine columns. Next come the swatches from _colArray, _iLine per row. The last
        ' two rows are "More Colors..." and "None".
        strResult.Append("function " & strTempID & "_getColorTable() {" & vbNewLine)

        strResult.Append("var colors = " & Me.strID & "_colArray;" & vbNewLine)
        strResult.Append("var tableCode = '';" & vbNewLine)
        strResult.Append("tableCode += '<table border=""0"" cellspacing=""6"" cellpadding=""0"">';" & vbNewLine)
        strResult.Append("tableCode += '<tr><td style=""border: 1px #000000 dotted; font-family:verdana; font-size: 8pt;"" ';" & vbNewLine)
        strResult.Append("tableCode += 'colspan=""' + " & Me.strID & "_iLine + '"">';" & vbNewLine)
        strResult.Append("tableCode += '<table width=""100%"" cellspacing=""0"" cellpadding=""3""><tr>';" & vbNewLine)
        strResult.Append("tableCode += '<td id=""" & strTempID & "_Preview"" style=""font-family:verdana; font-size: 8pt;"">';" & vbNewLine)
        strResult.Append("tableCode += '&nbsp;&nbsp;&nbsp;';" & vbNewLine)
        strResult.Append("tableCode += '</td></tr></table>';" & vbNewLine)
        strResult.Append("tableCode += '</td></tr>';" & vbNewLine)

        strResult.Append("for (i = 0; i < colors.length; i++) {" & vbNewLine)
        ' Rows open when i is a multiple of _iLine and close when i is one less than a multiple.
        ' With _iLine 8 and 20 colours, rows open at 0, 8 and 16 and close at 7 and 15.
        strResult.Append("if (i % " & Me.strID & "_iLine == 0) {tableCode += '<tr>';}" & vbNewLine)
        strResult.Append("tableCode += '<td style=""border: 1px #000000 solid; width: 5px;"" bgcolor=""#ffffff""><a style=""color: ' " & vbNewLine)
        strResult.Append("+ colors[i] + '; background: ' + colors[i] + '; font-size: 10px; padding: 0px; font-face: tahoma; font-weight: none;"" title=""' " & vbNewLine)
        ' The script text sits inside single-quoted JavaScript strings, so quotes around the
        ' colour argument are written as \'. Each swatch calls setColor with its colour.
        strResult.Append("+ colors[i] + '"" href=""javascript:" & strTempID & "_setColor(\'' + colors[i] + '\');""' " & vbNewLine)
        strResult.Append("+ 'onMouseOver=""" & strTempID & "_UpdatePreview(\'' + colors[i] + '\');""><font size=""1"">&nbsp;&nbsp;&nbsp;</font></a></td>';" & vbNewLine)
        strResult.Append("if (i % " & Me.strID & "_iLine == " & Me.strID & "_iLine - 1) {tableCode += '</tr>';}" & vbNewLine)
        strResult.Append("}" & vbNewLine & vbNewLine)

        ' The loop counter keeps its final value after the loop. In the example, i ends at 20, and
        ' 20 % 8 is 4, so the unfinished last row is closed here. When the count is an exact
        ' multiple, no extra tag is added.
        strResult.Append("if (i % " & Me.strID & "_iLine != 0) {tableCode += '</tr>';}" & vbNewLine)

        strResult.Append("tableCode += '<tr><td style=""font-family:verdana; cursor:hand; font-size: 8pt;"" colspan=""' + " & Me.strID & "_iLine + '"">';" & vbNewLine)
        ' The hover and normal border and background colours are fixed into the HTML as literal
        ' values when the script is built. The link opens the colour dialog through callColorDlg.
        strResult.Append("tableCode += '<a style=""text-decoration: none; width:100%; padding:3px; border: 1px " & System.Drawing.ColorTranslator.ToHtml(Me.colMenubarColor) & " solid"" onmouseover=\'this.style.border=""1px " & System.Drawing.ColorTranslator.ToHtml(Me.colMenubarItemOverBorder) & " solid""; this.style.background=\""" & System.Drawing.ColorTranslator.ToHtml(Me.colMenubarItemOverColor) & "\"";\' onmouseout=\'this.style.border=""1px " & System.Drawing.ColorTranslator.ToHtml(Me.colMenubarColor) & " solid"";this.style.background=\""" & System.Drawing.ColorTranslator.ToHtml(Me.colMenubarColor) & "\"";\'  href=""javascript:" & strTempID & "_callColorDlg();""><font color=""#000000"">More Colors...</a></font>';")
        strResult.Append("tableCode += '</td></tr>';" & vbNewLine & vbNewLine)

        strResult.Append("tableCode += '<tr><td style=""font-family:verdana; cursor:hand; font-size: 8pt;"" colspan=""' + " & Me.strID & "_iLine + '"">';" & vbNewLine)
        ' "None" passes an empty string to setColor, which hands it to execCommand as the colour.
        strResult.Append("tableCode += '<a style=""text-decoration: none; width:100%; padding:3px; border: 1px " & System.Drawing.ColorTranslator.ToHtml(Me.colMenubarColor) & " solid"" onmouseover=\'this.style.border=""1px " & System.Drawing.ColorTranslator.ToHtml(Me.colMenubarItemOverBorder) & " solid""; this.style.background=\""" & System.Drawing.ColorTranslator.ToHtml(Me.colMenubarItemOverColor) & "\"";\' onmouseout=\'this.style.border=""1px " & System.Drawing.ColorTranslator.ToHtml(Me.colMenubarColor) & " solid"";this.style.background=\""" & System.Drawing.ColorTranslator.ToHtml(Me.colMenubarColor) & "\"";\' href=""javascript:" & strTempID & "_setColor(\'\');""><font color=""#000000"">None</font></a>';" & vbNewLine & vbNewLine)
        strResult.Append("tableCode += '</td></tr>';" & vbNewLine)

        strResult.Append("tableCode += '</table>';" & vbNewLine & vbNewLine)
        strResult.Append("return tableCode;")
        strResult.Append("}" & vbNewLine & vbNewLine)

        ' Called on mouse-over of a swatch, it shows the colour both as the preview background and
        ' as text.
        strResult.Append("function " & strTempID & "_UpdatePreview(strColHex) {" & vbNewLine)
        strResult.Append("var preview = " & Me.strID & "_getObj('" & strTempID & "_Preview');" & vbNewLine)
        strResult.Append("preview.style.background = strColHex;" & vbNewLine)
        strResult.Append("preview.innerHTML = strColHex;" & vbNewLine)
        strResult.Append("}" & vbNewLine & vbNewLine)

        strResult.Append("</script>" & vbNewLine & vbNewLine)

        ' The caller has to put this script into the page, together with the prefixed helper
        ' functions it calls.
        Return strResult.ToString
    End Function

End Class
