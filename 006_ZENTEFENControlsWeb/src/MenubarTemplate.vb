''' <summary>
''' Builds the HTML for a rich-text editor toolbar as one string. MenubarTemplates decides which
''' controls appear and in what order. MenubarRelations supplies the surrounding container, the row
''' break and the grabber images. MenubarItems supplies each button, drop-down list and separator.
''' Both helper classes copy the editor's client id, icon path and colours once, when they are
''' constructed, and every fragment prefixes its element ids, class names and client-side function
''' calls with that trimmed id. A template must open with BeginOfMenuBar and close with
''' EndOfMenuBar; the fragments in between are concatenated left to right in toolbar order.
''' </summary>
Public Class MenubarTemplates
    ''' <summary>
    ''' Only handed on to the helper classes; the templates read nothing from the editor themselves.
    ''' </summary>
    Private uEditor As uEditor

    Sub New(ByVal objEditor As uEditor)
        MyBase.New()
        Me.uEditor = objEditor
    End Sub

    ''' <summary>
    ''' Builds the two-row layout. The first row holds clipboard, undo, list, alignment, insert and
    ''' guideline buttons; the second holds font, colour, text-style and rule controls. Both helpers
    ''' are created fresh on each call, so every render picks up the editor's current IconPath,
    ''' MenubarColor and Width rather than values cached from an earlier render.
    ''' </summary>
    Public Function FullMenuTemaplate() As String
        Dim strHtmlBuilder As New System.Text.StringBuilder
        Dim objMenubarRelations As New MenubarRelations(Me.uEditor)
        Dim objMenubarItems As New MenubarItems(Me.uEditor)

        ' The div opened here stays open until EndOfMenuBar at the end of the method, so every
        ' control appended in between lands inside the coloured bar.
        strHtmlBuilder.Append(objMenubarRelations.BeginOfMenuBar())
        strHtmlBuilder.Append(objMenubarRelations.MenuBarGrabber())

        strHtmlBuilder.Append(objMenubarItems.Cut())
        strHtmlBuilder.Append(objMenubarItems.Copy())
        strHtmlBuilder.Append(objMenubarItems.Paste())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())

        strHtmlBuilder.Append(vbCrLf + vbCrLf)
        strHtmlBuilder.Append(objMenubarItems.Undo())
        strHtmlBuilder.Append(objMenubarItems.Redo())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())

        strHtmlBuilder.Append(objMenubarItems.NumberedList())
        strHtmlBuilder.Append(objMenubarItems.BulletedList())
        strHtmlBuilder.Append(objMenubarItems.UnIndent())
        strHtmlBuilder.Append(objMenubarItems.Indent())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())

        strHtmlBuilder.Append(objMenubarItems.AlignLeft())
        strHtmlBuilder.Append(objMenubarItems.AlignCenter())
        strHtmlBuilder.Append(objMenubarItems.AlignRight())
        strHtmlBuilder.Append(objMenubarItems.Justify())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())

        ' Table, FontColor and HighlightColor each emit extra pop-up markup ahead of their button,
        ' with element ids fixed per editor. Call each of them only once per menu bar.
        strHtmlBuilder.Append(objMenubarItems.Table())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())
        strHtmlBuilder.Append(objMenubarItems.Image())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())
        strHtmlBuilder.Append(objMenubarItems.HyperLink())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())
        strHtmlBuilder.Append(objMenubarItems.TextBox())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())
        strHtmlBuilder.Append(objMenubarItems.ToggleGuideLines())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())

        ' The <br> inside this separator is what pushes everything after it onto a second line.
        ' The second grabber then marks the start of that row.
        strHtmlBuilder.Append(objMenubarRelations.MenuBarSeperator())

        strHtmlBuilder.Append(objMenubarRelations.MenuBarGrabber())

        ' The three drop-down lists are spaced by Spacer, a single non-breaking space, instead of
        ' the separator image used between button groups.
        strHtmlBuilder.Append(objMenubarItems.FontDropDownList())
        strHtmlBuilder.Append(objMenubarItems.Spacer())
        strHtmlBuilder.Append(objMenubarItems.FontSizeDropDownList())
        strHtmlBuilder.Append(objMenubarItems.Spacer())
        strHtmlBuilder.Append(objMenubarItems.FontStyleDropDownList())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())

        strHtmlBuilder.Append(objMenubarItems.FontColor())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())
        strHtmlBuilder.Append(objMenubarItems.HighlightColor())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())

        strHtmlBuilder.Append(objMenubarItems.Bold())
        strHtmlBuilder.Append(objMenubarItems.Italics())
        strHtmlBuilder.Append(objMenubarItems.Underline())
        strHtmlBuilder.Append(objMenubarItems.StrikeThrough())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())

        strHtmlBuilder.Append(objMenubarItems.SuperScript())
        strHtmlBuilder.Append(objMenubarItems.SubScript())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())
        strHtmlBuilder.Append(objMenubarItems.HorizontalRule())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())

        strHtmlBuilder.Append(objMenubarRelations.EndOfMenuBar())
        Return strHtmlBuilder.ToString()
    End Function

    ''' <summary>
    ''' Builds a shorter single-row layout. MenuBarSeperator is never called, so all controls stay
    ''' on one line. It keeps the font, size and colour controls plus list, three-way alignment and
    ''' basic text-style buttons. It drops clipboard, undo, insert, highlight and style-list
    ''' controls.
    ''' </summary>
    Public Function StandardTemaplate() As String
        Dim strHtmlBuilder As New System.Text.StringBuilder
        Dim objMenubarRelations As New MenubarRelations(Me.uEditor)
        Dim objMenubarItems As New MenubarItems(Me.uEditor)

        strHtmlBuilder.Append(objMenubarRelations.BeginOfMenuBar())
        strHtmlBuilder.Append(objMenubarRelations.MenuBarGrabber())

        strHtmlBuilder.Append(objMenubarItems.FontDropDownList())
        strHtmlBuilder.Append(objMenubarItems.Spacer())
        strHtmlBuilder.Append(objMenubarItems.FontSizeDropDownList())
        strHtmlBuilder.Append(objMenubarItems.Spacer())
        strHtmlBuilder.Append(objMenubarItems.FontColor())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())

        strHtmlBuilder.Append(objMenubarItems.NumberedList())
        strHtmlBuilder.Append(objMenubarItems.BulletedList())
        strHtmlBuilder.Append(objMenubarItems.UnIndent())
        strHtmlBuilder.Append(objMenubarItems.Indent())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())

        strHtmlBuilder.Append(objMenubarItems.AlignLeft())
        strHtmlBuilder.Append(objMenubarItems.AlignCenter())
        strHtmlBuilder.Append(objMenubarItems.AlignRight())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())

        strHtmlBuilder.Append(objMenubarItems.Bold())
        strHtmlBuilder.Append(objMenubarItems.Italics())
        strHtmlBuilder.Append(objMenubarItems.Underline())
        strHtmlBuilder.Append(objMenubarItems.ItemSeperator())

        ' Without this the div opened by BeginOfMenuBar would be left open and swallow the markup
        ' that follows the toolbar.
        strHtmlBuilder.Append(objMenubarRelations.EndOfMenuBar())
        Return strHtmlBuilder.ToString()
    End Function
End Class


''' <summary>
''' Produces the container-level markup around the toolbar controls rather than the controls
''' themselves.
''' </summary>
Public Class MenubarRelations
    Private uEditor As uEditor
    ''' <summary>
    ''' Prefix for every generated id and class; computed once in the constructor.
    ''' </summary>
    Private strID As String
    Private strIconPath As String = ""
    Private colMenubarColor As System.Drawing.Color
    ''' <summary>
    ''' Only this class needs the width, since just the outer div is sized.
    ''' </summary>
    Private unitWidth As System.Web.UI.WebControls.Unit

    Sub New(ByVal objEditor As uEditor)
        MyBase.New()
        Me.uEditor = objEditor
        ' The editor is cast to Control to read its ClientID. The trimmed result becomes the
        ' prefix, e.g. ids such as <prefix>_Menubar.
        strID = Me.uEditor.TrimControlName((CType(Me.uEditor, System.Web.UI.Control).ClientID))
        ' Overwrites the empty initializer. If IconPath is Nothing, CombineUrl throws a
        ' NullReferenceException on its first EndsWith call.
        strIconPath = objEditor.IconPath
        colMenubarColor = objEditor.MenubarColor
        unitWidth = objEditor.Width
    End Sub

    Public Function BeginOfMenuBar() As String
        ' Example: with Width of Unit.Pixel(600) and MenubarColor of Color.FromArgb(240,240,240),
        ' this emits style="width:600px; background-color: #F0F0F0; ...". ColorTranslator.ToHtml
        ' gives a colour name for named colours and #RRGGBB otherwise.
        Return vbCrLf & vbCrLf & "<div id=""" & strID & "_Menubar"" style=""width:" & unitWidth.ToString() & "; background-color: " & System.Drawing.ColorTranslator.ToHtml(colMenubarColor) & "; padding-top:1px; padding-bottom:2px; padding-left:2px; padding-right:0px;"">" & vbCrLf & vbCrLf
    End Function

    ''' <summary>
    ''' Closes only the div from BeginOfMenuBar; it carries no id of its own.
    ''' </summary>
    Public Function EndOfMenuBar() As String
        Return "</div>" + vbCrLf + vbCrLf
    End Function

    ''' <summary>
    ''' Use instead of the Begin/End pair, not with it. The div is already closed and hidden, but
    ''' keeps the &lt;prefix&gt;_Menubar id, so script that looks the element up still finds one.
    ''' </summary>
    Public Function EmptyMenuBar() As String
        Return vbCrLf & "<div id=""" & strID & "_Menubar"" style=""display:none""></div>" & vbCrLf & vbCrLf
    End Function

    Public Function MenuBarSeperator() As String
        ' Only 2 pixels high. Its leading <br> is the part that forces the line break between
        ' toolbar rows.
        Return vbCrLf & "<br><img src=""" & CombineUrl(strIconPath, "/menu_Menusep.gif") & """" & " unselectable=""on"" height=""2"" class=""" & strID & "_MenuBarSeperator"">"
    End Function

    Public Function MenuBarGrabber() As String
        ' Fixed 6x18 image followed by a non-breaking space, so the first control does not touch
        ' the grabber.
        Return "<img src=""" & CombineUrl(strIconPath, "/menu_grab.gif") & """" & " unselectable=""on"" width=""6"" align=""absmiddle"" height=""18"">&nbsp;" + vbCrLf
    End Function
    ''' <summary>
    ''' Joins a base path and a file name with one slash between them. "icons/" + "/menu_grab.gif"
    ''' and "icons" + "/menu_grab.gif" both give "icons/menu_grab.gif". "icons" + "menu_x.gif" gives
    ''' "icons/menu_x.gif". A trailing backslash on the base is removed first, so "icons\" behaves
    ''' like "icons".
    ''' </summary>
    Private Function CombineUrl(ByVal Url1 As String, ByVal Url2 As String) As String
        If Url1.EndsWith("\") Then
            Url1 = Url1.Substring(0, Url1.Length - 1)
        End If

        If Url2.EndsWith("\") Then
            Url2 = Url1.Substring(0, Url1.Length - 1)
        End If

        ' Both sides carry a slash, so the file's leading slash is dropped to avoid "//".
        If Url1.EndsWith("/") Then
            If Url2.StartsWith("/") Then
                Url2 = Url2.Substring(1)
            End If
            Return Url1 & Url2

        Else
            ' Here the base has no trailing slash. The file's own leading slash is reused if
            ' present; otherwise one is inserted.
            If Url2.StartsWith("/") Then
                Return Url1 & Url2
            Else
                Return Url1 & "/" & Url2
            End If
        End If
    End Function
End Class

''' <summary>
''' Each public function returns one self-contained control fragment; the templates decide order and
''' grouping. The buttons share one shape: class &lt;prefix&gt;_MenuBtn, unselectable="on" so
''' clicking does not take the selection away from the edit area, a tooltip, a 16x16 icon, and two
''' trailing line breaks.
''' </summary>
Public Class MenubarItems
    Private uEditor As uEditor
    Private strID As String
    Private strIconPath As String = ""
    Private colMenubarColor As System.Drawing.Color

    Sub New(ByVal objEditor As uEditor)
        MyBase.New()
        Me.uEditor = objEditor
        ' Same prefix derivation as MenubarRelations, so ids and function names from both classes
        ' agree for one editor.
        strID = Me.uEditor.TrimControlName(CType(Me.uEditor, System.Web.UI.Control).ClientID)
        strIconPath = objEditor.IconPath
        colMenubarColor = objEditor.MenubarColor
    End Sub

    Public Function FontDropDownList() As String
        Dim strHtmlBuilder As New System.Text.StringBuilder
        ' On change, the chosen value is passed to <prefix>_cmdExec as the 'fontname' argument.
        ' The list is then reset to index 0 so the "Font" placeholder shows again. Because change
        ' only fires when the selection moves, this reset also lets the same font be picked twice
        ' in a row.
        strHtmlBuilder.Append("<select style=""font-family: sans-serif, arial, tahoma, verdana; cursor:hand; font-color: #333333; font-size: 11px;"" onchange=""" & strID & "_cmdExec('fontname',this[this.selectedIndex].value); this.selectedIndex=0; this.focus()"">" + vbCrLf)
        ' The placeholder has no value attribute and is the initial selection. Selecting it again
        ' raises no change, so it never reaches cmdExec.
        strHtmlBuilder.Append("<option selected>Font</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Arial"">Arial</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Arial Black"">Arial Black</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Arial Narrow"">Arial Narrow</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Comic Sans MS"">Comic Sans MS</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Courier New"">Courier New</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""System"">System</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Tahoma"">Tahoma</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Times New Roman"">Times New Roman</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Verdana"">Verdana</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Wingdings"">Wingdings</option>" + vbCrLf)
        strHtmlBuilder.Append("</select>" + vbCrLf + vbCrLf)

        Return strHtmlBuilder.ToString()
    End Function

    Public Function FontSizeDropDownList() As String
        Dim strHtmlBuilder As New System.Text.StringBuilder
        ' Values 1 to 7 go to the 'fontsize' command unchanged; the list resets to "Size" after
        ' each pick, as in FontDropDownList.
        strHtmlBuilder.Append("<select style=""font-family: sans-serif, arial, tahoma, verdana; cursor:hand; font-color: #333333; font-size: 11px;"" onChange=""" & strID & "_cmdExec('fontsize',this[this.selectedIndex].value); this.selectedIndex=0; this.focus()"">" + vbCrLf)
        strHtmlBuilder.Append("<option selected>Size</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""1"">1</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""2"">2</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""3"">3</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""4"">4</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""5"">5</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""6"">6</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""7"">7</option>" + vbCrLf)
        strHtmlBuilder.Append("</select>" + vbCrLf + vbCrLf)

        Return strHtmlBuilder.ToString()
    End Function

    Public Function FontStyleDropDownList() As String
        Dim strHtmlBuilder As New System.Text.StringBuilder
        ' The option values here are the same display strings shown to the user, passed as the
        ' argument of 'formatBlock'.
        strHtmlBuilder.Append("<select style=""font-family: sans-serif, arial, tahoma, verdana; cursor:hand; font-color: #333333; font-size: 11px;"" onChange=""" & strID & "_cmdExec('formatBlock',this[this.selectedIndex].value); this.selectedIndex=0; this.focus()"">" + vbCrLf)
        strHtmlBuilder.Append("<option selected>Style</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Normal"">Normal</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Heading 1"">Heading 1</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Heading 2"">Heading 2</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Heading 3"">Heading 3</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Heading 4"">Heading 4</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Heading 5"">Heading 5</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Address"">Address</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Formatted"">Formatted</option>" + vbCrLf)
        strHtmlBuilder.Append("<option value=""Definition Term"">Definition Term</option>" + vbCrLf)
        strHtmlBuilder.Append("</select>" + vbCrLf + vbCrLf)

        Return strHtmlBuilder.ToString()
    End Function

    Public Function Cut() As String
        ' Unlike the other buttons, this one also writes the menubar colour into a backgroundColor
        ' attribute.
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" backgroundColor=""" & System.Drawing.ColorTranslator.ToHtml(colMenubarColor) & """ onClick=""" + strID + "_cmdExec('Cut')"" title=""Cut"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_cut.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function Copy() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_cmdExec('Copy')"" title=""Copy"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_copy.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function Paste() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_cmdExec('Paste')"" title=""Paste"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_paste.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function NumberedList() As String
        ' The list, indent and alignment buttons differ only in the command name passed to
        ' <prefix>_cmdExec, the tooltip and the icon file.
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_cmdExec('insertorderedlist')"" title=""Numbered List"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_numlist.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function BulletedList() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_cmdExec('insertunorderedlist')"" title=""Bullets"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_bullets.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function UnIndent() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_cmdExec('outdent')"" title=""Decrease Indent"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_unindent.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function Indent() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_cmdExec('indent')"" title=""Increase Indent"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_indent.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function Undo() As String
        ' Undo and Redo call their own <prefix>_Undo and <prefix>_Redo functions instead of going
        ' through <prefix>_cmdExec.
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onclick=""" & strID & "_Undo();"" title=""Undo"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_undo.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function Redo() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onclick=""" & strID & "_Redo()"" title=""Redo"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_redo.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function Rule() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" backgroundcolor: " & System.Drawing.ColorTranslator.ToHtml(colMenubarColor) & "; unselectable=""on"" onClick=""" + strID + "_cmdExec('Cut')"" title=""Cut"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_cut.gif") & """" & "></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function Image() As String
        ' Image, HyperLink, ToggleGuideLines and TextBox likewise call a dedicated prefixed
        ' function rather than a cmdExec command.
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_insertImage()"" title=""Insert Picture"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_insertimg.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function HyperLink() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_createLink()"" title=""Create Hyperlink"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_link.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function Table() As String
        ' The table pop-up markup from TableManager is emitted directly before its button.
        Dim objTableMgr As New TableManager(Me.uEditor)
        Dim strHtml As String = objTableMgr.CreateTableMenu()
        ' The button's id, <prefix>_tablebutton, is also passed as the argument of
        ' <prefix>_TbMenu_displayTbMenu. Keep the attribute and the argument identical.
        strHtml = strHtml & "<BUTTON unselectable=""on"" CLASS=""" & strID & "_MenuBtn"" onclick=""" & strID & "_TbMenu_displayTbMenu('" & strID & "_tablebutton');"" id=""" & strID & "_tablebutton"" title=""Insert Table"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_table.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf

        Return strHtml
    End Function

    Public Function Bold() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onclick=""" & strID & "_cmdExec('bold')"" title=""Bold"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_bold.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function StrikeThrough() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onclick=""" & strID & "_cmdExec('StrikeThrough')"" title=""StrikeThrough"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_strike.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function Italics() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onclick=""" & strID & "_cmdExec('Italic')"" title=""Italics"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_italics.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function Underline() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onclick=""" & strID & "_cmdExec('Underline')"" title=""Underline"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_underline.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function AlignLeft() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_cmdExec('justifyleft')"" title=""Align Left"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_left.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function AlignCenter() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_cmdExec('justifycenter')"" title=""Align Center"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_center.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function AlignRight() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_cmdExec('justifyright')"" title=""Align Right"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_right.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function Justify() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_cmdExec('justifyfull')"" title=""Justify Text"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_justify.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function FontColor() As String
        ' The picker markup from ColorManager comes first. The suffix "FontColor" given to
        ' CreateColorPicker is repeated in the button id <prefix>_FontColor and in the called
        ' function <prefix>_FontColor_pickColor. Change all three together.
        Dim objColorMgr As New ColorManager(Me.uEditor)
        Dim strHtml As String = objColorMgr.CreateColorPicker("FontColor")
        strHtml = strHtml & "<BUTTON unselectable=""on"" CLASS=""" & strID & "_MenuBtn"" ID=""" & strID & "_FontColor"" onClick=""" & strID & "_FontColor" & "_pickColor('" & strID & "_FontColor')"" title=""Font Color"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_fontcolor.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf

        Return strHtml
    End Function

    Public Function HighlightColor() As String
        ' Same pattern as FontColor with the suffix "Highlight": picker name, button id
        ' <prefix>_Highlight and function <prefix>_Highlight_pickColor must stay in step.
        Dim objColorMgr As New ColorManager(Me.uEditor)
        Dim strHtml As String = objColorMgr.CreateColorPicker("Highlight")
        strHtml = strHtml & "<BUTTON unselectable=""on"" CLASS=""" & strID & "_MenuBtn"" ID=""" & strID & "_Highlight"" onClick=""" & strID & "_Highlight" & "_pickColor('" & strID & "_Highlight')"" title=""Highlight"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_highlight.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf

        Return strHtml
    End Function

    Public Function SuperScript() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_cmdExec('superscript')"" title=""Superscript"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_superscript.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function SubScript() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_cmdExec('subscript')"" title=""Subscript"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_subscript.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function ToggleGuideLines() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_toggleGuidelines()"" title=""Toggle Table GuideLines"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_toggleguidelines.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function TextBox() As String
        ' The click calls <prefix>_InsertFloatFont, despite the button's tooltip.
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_InsertFloatFont()"" title=""Insert TextBox"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_textbox.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function HorizontalRule() As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strID & "_cmdExec('InsertHorizontalRule')"" title=""Insert Horizontal Rule"" style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "/menu_hoz.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    ''' <summary>
    ''' The strIconPath parameter shadows the field of the same name, so the icon folder comes from
    ''' the caller. The file name has no leading slash, so CombineUrl adds one unless the folder
    ''' ends in "/": "img" gives "img/menu_test_button.gif". The script and tooltip are placed
    ''' unchanged inside double-quoted attributes, so they must not contain a double quote.
    ''' </summary>
    Public Function CustomMenu(ByVal strScriptCommand As String, ByVal strMenuTip As String, ByVal strIconPath As String) As String
        Return "<BUTTON CLASS=""" & strID & "_MenuBtn"" unselectable=""on"" onClick=""" & strScriptCommand & """ title=""" & strMenuTip & """ style=""cursor:hand;""><img src=" & """" & CombineUrl(strIconPath, "menu_test_button.gif") & """" & " width=""16"" height=""16""></BUTTON>" + vbCrLf + vbCrLf
    End Function

    Public Function ItemSeperator() As String
        ' A 2-pixel-wide image with a non-breaking space on each side. Its class,
        ' <prefix>_MenuItemSeperator, lets styles target this editor's separators.
        Return "&nbsp;<img src=""" & CombineUrl(strIconPath, "/menu_sep.gif") & """" & " unselectable=""on"" width=""2"" align=""absmiddle"" class=""" & strID & "_MenuItemSeperator"">&nbsp;" + vbCrLf + vbCrLf
    End Function

    Public Function Spacer() As String
        ' Only a non-breaking space; unlike ItemSeperator it draws no image.
        Return "&nbsp;" + vbCrLf
    End Function

    ''' <summary>
    ''' Duplicate of MenubarRelations.CombineUrl. Edit both copies together, or icon URLs from the
    ''' two classes will be joined differently.
    ''' </summary>
    Private Function CombineUrl(ByVal Url1 As String, ByVal Url2 As String) As String
        If Url1.EndsWith("\") Then
            Url1 = Url1.Substring(0, Url1.Length - 1)
        End If

        If Url2.EndsWith("\") Then
            Url2 = Url1.Substring(0, Url1.Length - 1)
        End If

        If Url1.EndsWith("/") Then
            If Url2.StartsWith("/") Then
                Url2 = Url2.Substring(1)
            End If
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
