Imports System
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ZENTEFEN
Imports System.Text
''' <summary>
''' Builds the client-side script for the table context menu of one uEditor. The constructor
''' snapshots the editor's trimmed client id, icon path and menubar colours, so property changes
''' made on the editor after construction do not reach the generated script.
''' </summary>
Public Class TableManager
    Private uEditor As uEditor
    Private strID As String
    Private strIconPath As String = ""
    Private colMenubarColor As Color
    Private colMenubarItemOverColor As Color
    Private colMenubarItemOverBorder As Color

    Public Sub New(ByVal objEditor As uEditor)
        Me.uEditor = objEditor
        ' TrimControlName drops one leading underscore, for example "_Editor1" becomes "Editor1";
        ' every JavaScript name below is built from this value, so it must match the prefix used
        ' by the editor's other page scripts.
        strID = Me.uEditor.TrimControlName(Me.uEditor.ClientID)
        strIconPath = objEditor.IconPath
        colMenubarColor = objEditor.MenubarColor
        colMenubarItemOverColor = objEditor.MenubarItemOver
        colMenubarItemOverBorder = objEditor.MenubarItemOverBorder

    End Sub
#Region " TableMenu "
    ''' <summary>
    ''' Returns one script block whose globals and functions all start with strID &amp; "_TbMenu",
    ''' so two editors on the same page get separate menus. For example, strID "Editor1" yields the
    ''' div id "Editor1_TbMenu_TbMenu" and the function "Editor1_TbMenu_displayTbMenu".
    ''' </summary>
    Public Function CreateTableMenu() As String
        Dim TbMenuName As String = strID & "_TbMenu"
        Dim uEditorName As String = strID & "_uEditor"

        Dim sbTableMenu As New StringBuilder
        sbTableMenu.Append("<script language=""Javascript"">" & vbCrLf)
        ' TbDivSet lets the menu div be built lazily on first display. TbCurrentID remembers which
        ' toolbar element opened the menu, so a second click on it can close the menu.
        sbTableMenu.Append("var " & TbMenuName & "_TbDivSet = false; var " & TbMenuName & "_TbCurrentID;" & vbCrLf)
        sbTableMenu.Append("var " & TbMenuName & "_TbMenuOption = new Array();" & vbCrLf)
        ' Entries 1 and 4 are created without arguments and act as separators, because
        ' getTableMenu tests for exactly those indices. Inserting or reordering entries means
        ' updating that test as well. Row and column commands pass the editor name strID &
        ' "_uEditor" to page functions prefixed with strID.
        sbTableMenu.Append(TbMenuName & "_TbMenuOption[0] = new " & TbMenuName & "_MenuItem(""Insert Table"", ""javascript:" & strID & "_insertTable()"", """ & strIconPath & "/tbMenu_table.gif"");" & vbCrLf)
        sbTableMenu.Append(TbMenuName & "_TbMenuOption[1] = new " & TbMenuName & "_MenuItem();" & vbCrLf)
        sbTableMenu.Append(TbMenuName & "_TbMenuOption[2] = new " & TbMenuName & "_MenuItem(""Insert Table Row"", ""javascript:" & strID & "_table_insert_row('" & uEditorName & "')"", """ & strIconPath & "/tbMenu_insertrow.gif"");" & vbCrLf)
        sbTableMenu.Append(TbMenuName & "_TbMenuOption[3] = new " & TbMenuName & "_MenuItem(""Insert Table Column"", ""javascript:" & strID & "_table_insert_column('" & uEditorName & "')"", """ & strIconPath & "/tbMenu_insertcol.gif"");" & vbCrLf)
        sbTableMenu.Append(TbMenuName & "_TbMenuOption[4] = new " & TbMenuName & "_MenuItem();" & vbCrLf)
        sbTableMenu.Append(TbMenuName & "_TbMenuOption[5] = new " & TbMenuName & "_MenuItem(""Delete Table Row"", ""javascript:" & strID & "_table_delete_row('" & uEditorName & "')"", """ & strIconPath & "/tbMenu_deleterow.gif"");" & vbCrLf)
        sbTableMenu.Append(TbMenuName & "_TbMenuOption[6] = new " & TbMenuName & "_MenuItem(""Delete Table Column"", ""javascript:" & strID & "_table_delete_column('" & uEditorName & "')"", """ & strIconPath & "/tbMenu_deletecol.gif"");" & vbCrLf & vbCrLf)

        ' Creates the hidden, absolutely positioned menu div once and appends it to the body. If
        ' the browser lacks createElement or a string innerHTML, it returns early and TbDivSet
        ' stays false.
        sbTableMenu.Append("function " & TbMenuName & "_setTbDiv() {" & vbCrLf)
        sbTableMenu.Append("if(!document.createElement) { return; }" & vbCrLf)
        sbTableMenu.Append(" var elemDiv = document.createElement('div');" & vbCrLf)
        sbTableMenu.Append("if (typeof(elemDiv.innerHTML) != 'string') { return; }" & vbCrLf)
        sbTableMenu.Append("elemDiv.id = '" & TbMenuName & "_TbMenu';" & vbCrLf)
        sbTableMenu.Append("elemDiv.style.position = 'absolute';" & vbCrLf)
        sbTableMenu.Append("elemDiv.style.display = 'none';" & vbCrLf)
        sbTableMenu.Append("elemDiv.style.width = '188px';" & vbCrLf)
        sbTableMenu.Append("elemDiv.style.border = '1px " & ColorTranslator.ToHtml(colMenubarColor) & " outset';" & vbCrLf)
        sbTableMenu.Append("elemDiv.style.background = 'white';" & vbCrLf)
        ' The shadow and alpha filter syntax is understood only by Internet Explorer; other
        ' browsers ignore the style.
        sbTableMenu.Append("elemDiv.style.filter = 'progid:DXImageTransform.Microsoft.Shadow(color=""#888888"", Direction=120, Strength=3) alpha(Opacity=100)';" & vbCrLf)
        sbTableMenu.Append("elemDiv.innerHTML = " & TbMenuName & "_getTableMenu();" & vbCrLf)
        sbTableMenu.Append("document.body.appendChild(elemDiv);" & vbCrLf)
        sbTableMenu.Append(TbMenuName & "_TbDivSet = true;" & vbCrLf)
        sbTableMenu.Append("}" & vbCrLf & vbCrLf)

        ' Each item also carries the separator row markup. Only separator entries use it; the
        ' other entries use text, command and image.
        sbTableMenu.Append("function " & TbMenuName & "_MenuItem(text, command, image) {" & vbCrLf)
        sbTableMenu.Append("this.text = text;" & vbCrLf)
        sbTableMenu.Append("this.command = command;" & vbCrLf)
        sbTableMenu.Append("this.image = image;" & vbCrLf)
        sbTableMenu.Append("this.seperator = '<tr><td colspan=""2"" style=""background: graytext;""></td></tr><tr><td colspan=""2"" style=""background: white;""></td></tr>';" & vbCrLf)
        sbTableMenu.Append("}" & vbCrLf & vbCrLf)

        ' Builds the menu as nested tables. Each non-separator entry becomes one row holding an
        ' icon cell in the menubar colour and a link cell whose href is the item's javascript:
        ' command.
        sbTableMenu.Append("function " & TbMenuName & "_getTableMenu() {" & vbCrLf)
        sbTableMenu.Append("var tableCode = '';" & vbCrLf)
        sbTableMenu.Append("tableCode += '<table border=""0"" cellspacing=""1"" width=""100%"" cellpadding=""0"">';" & vbCrLf)
        sbTableMenu.Append("tableCode += '<tr><td style=""font-family:verdana; font-size: 8pt;"">';" & vbCrLf)
        sbTableMenu.Append("tableCode += '<table width=""100%"" cellspacing=""0"" cellpadding=""2"">';" & vbCrLf)
        sbTableMenu.Append("for (i = 0; i < " & TbMenuName & "_TbMenuOption.length; i++) {" & vbCrLf)
        sbTableMenu.Append("if (i == 1 || i == 4)" & vbCrLf)
        sbTableMenu.Append("{tableCode += " & TbMenuName & "_TbMenuOption[i].seperator;" & vbCrLf)
        sbTableMenu.Append("}else{" & vbCrLf)
        sbTableMenu.Append("tableCode += '<tr><td align=""center"" style=""background: " & ColorTranslator.ToHtml(colMenubarColor) & "; width:20px"" font-family:verdana; font-size: 8pt;"">';" & vbCrLf)
        sbTableMenu.Append("tableCode += '<img src=""' + " & TbMenuName & "_TbMenuOption[i].image + '"" border=""0"" align=""absmiddle""></td>';" & vbCrLf)
        sbTableMenu.Append("tableCode += '<td style=""font-family:verdana; font-size: 8pt;"">';" & vbCrLf)
        sbTableMenu.Append("tableCode += '<a style=""text-decoration: none; width:100%; padding:3px; border: 1px white solid"" ';" & vbCrLf)
        ' The quoting runs through three layers: VB "" gives ", and \' and \" are JavaScript
        ' escapes inside the single-quoted string. The border is assigned twice, and the second
        ' assignment, using MenubarItemOverBorder, is the one that stays.
        sbTableMenu.Append("tableCode += 'onmouseover=\'this.style.border=""1px " & ColorTranslator.ToHtml(colMenubarItemOverColor) & " solid"";this.style.border=""1px " & ColorTranslator.ToHtml(colMenubarItemOverBorder) & " solid""; this.style.background=\""" & ColorTranslator.ToHtml(colMenubarItemOverColor) & "\"";\' ';" & vbCrLf)
        sbTableMenu.Append("tableCode += 'onmouseout=\'this.style.border=""1px white solid"";this.style.background=\""white\"";\' ';" & vbCrLf)
        sbTableMenu.Append("tableCode += 'href=""' + " & TbMenuName & "_TbMenuOption[i].command + '"">';" & vbCrLf)
        sbTableMenu.Append("tableCode += '<font color=""#000000"">' + " & TbMenuName & "_TbMenuOption[i].text + '</a></td></tr>';" & vbCrLf)
        sbTableMenu.Append("}}" & vbCrLf)
        sbTableMenu.Append("tableCode += '</table></td></tr>';" & vbCrLf)
        sbTableMenu.Append("tableCode += '</table>';" & vbCrLf)
        sbTableMenu.Append("return tableCode;" & vbCrLf)
        sbTableMenu.Append("}" & vbCrLf & vbCrLf)

        ' Entry point for the toolbar button. It first hides the highlight and font-colour popups
        ' so only one popup shows, then builds the div if needed.
        sbTableMenu.Append("function " & TbMenuName & "_displayTbMenu(id) {" & vbCrLf)
        sbTableMenu.Append("var hideme = " & strID & "_getObj('" & strID & "_HighLightDivLayer');" & vbCrLf)
        sbTableMenu.Append("if (hideme != null) {hideme.style.display = 'none';}" & vbCrLf)
        sbTableMenu.Append("var hideme = " & strID & "_getObj('" & strID & "_FontColor_DivLayer');" & vbCrLf)
        sbTableMenu.Append("if (hideme != null) {hideme.style.display = 'none';}" & vbCrLf)
        sbTableMenu.Append("if (!" & TbMenuName & "_TbDivSet) { " & TbMenuName & "_setTbDiv(); }" & vbCrLf)
        sbTableMenu.Append("var tableMenu = " & strID & "_getObj('" & TbMenuName & "_TbMenu');" & vbCrLf)
        ' A repeat click on the button that opened the menu, while the menu is visible, acts as a
        ' toggle and closes it.
        sbTableMenu.Append("if (id == " & TbMenuName & "_TbCurrentID && tableMenu.style.display == 'block') {" & vbCrLf)
        sbTableMenu.Append("tableMenu.style.display = 'none';" & vbCrLf)
        sbTableMenu.Append("return;" & vbCrLf)
        sbTableMenu.Append("}" & vbCrLf & vbCrLf)

        sbTableMenu.Append(TbMenuName & "_TbCurrentID = id;" & vbCrLf)
        sbTableMenu.Append("var thelink = " & strID & "_getObj(id);" & vbCrLf)
        ' Places the menu 20 pixels below the top of the clicked element, left-aligned with it,
        ' using the page's absolute-offset helpers.
        sbTableMenu.Append("tableMenu.style.top = " & strID & "_GetTopOfAbsoluteOffset(thelink) + 20;" & vbCrLf)
        sbTableMenu.Append("tableMenu.style.left = " & strID & "_GetLeftOfAbsoluteOffset(thelink);" & vbCrLf)
        sbTableMenu.Append("tableMenu.style.display = 'block';" & vbCrLf)
        sbTableMenu.Append("}" & vbCrLf & vbCrLf)
        sbTableMenu.Append("</script>" & vbCrLf)

        Return sbTableMenu.ToString
    End Function
#End Region
End Class
