''' <summary>
''' Second step of the list import, mapping columns of a source table onto the fields of a mailing
''' list entry. On first load it reads the connection string from session strOrgCon and offers the
''' tables found there. ButShow_Click stores the chosen table in session and fills twelve field
''' dropdowns with that table's columns. ButStart_Click collects the chosen columns and adds
''' GroupId, Replace and Category left in session by ListImportAddPre, plus the connection and table
''' name. It hands all of these to an ImportAddvance object, starts its DoImport on a background
''' thread, and redirects at once. ButShow must therefore run before ButStart, since the table name
''' travels only through session.
''' </summary>
Public Class ListImportAddSchema
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents DdTable As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ButShow As System.Web.UI.WebControls.Button
    Protected WithEvents DdEmailAddress As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DdFirstName As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DdLastName As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DdSex As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DdCompany As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DdAddress As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DdPostCode As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DdCity As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DdCountry As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DdOtherInfo1 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DdOtherInfo2 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DdisHtml As System.Web.UI.WebControls.DropDownList
    Protected WithEvents LbErr As System.Web.UI.WebControls.Label
    Protected WithEvents ButStart As System.Web.UI.WebControls.Button
    Protected WithEvents PHMap As System.Web.UI.WebControls.PlaceHolder

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not Me.Page.IsPostBack Then
            ' The mapping panel stays hidden until a table has been chosen with ButShow.
            PHMap.Visible = False
            ShowTable()
        End If
    End Sub

    Sub ShowTable()
        Dim strConnect As String = Session("strOrgCon")

        Dim ListTable As ArrayList = ImportAddFunction.GetListOfObjectMs(strConnect)
        ' With no tables found there is nothing to map, so the Show button is disabled and the
        ' user is given a link back to the previous step.
        If ListTable.Count < 1 Then
            ButShow.Enabled = False
            LbErr.Text = "sorry, we can not  retrieve table information from the data source your provided<br> <a href=""ListImportAdd.aspx"">click here</a> to go back"
            Exit Sub
        End If

        DdTable.DataSource = ListTable
        DdTable.DataBind()
    End Sub

    Private Sub ButShow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButShow.Click
        Dim strConnect As String = Session("strOrgCon")
        Dim tablename As String = DdTable.SelectedValue
        ' Kept in session because ButStart_Click reads the table name from there, not from
        ' DdTable.
        Session("TableName") = tablename
        PHMap.Visible = True

        ' One column list feeds all twelve dropdowns, so any column can be chosen for any field,
        ' and the same column may be picked for several fields.
        Dim ListColumn As ArrayList = ImportAddFunction.getListOfColumnsMs(strConnect, tablename)
        DdEmailAddress.DataSource = ListColumn
        DdEmailAddress.DataBind()

        DdFirstName.DataSource = ListColumn
        DdFirstName.DataBind()

        DdLastName.DataSource = ListColumn
        DdLastName.DataBind()

        DdSex.DataSource = ListColumn
        DdSex.DataBind()

        DdCompany.DataSource = ListColumn
        DdCompany.DataBind()

        DdAddress.DataSource = ListColumn
        DdAddress.DataBind()

        DdPostCode.DataSource = ListColumn
        DdPostCode.DataBind()

        DdCity.DataSource = ListColumn
        DdCity.DataBind()

        DdCountry.DataSource = ListColumn
        DdCountry.DataBind()

        DdOtherInfo1.DataSource = ListColumn
        DdOtherInfo1.DataBind()

        DdOtherInfo2.DataSource = ListColumn
        DdOtherInfo2.DataBind()

        DdisHtml.DataSource = ListColumn
        DdisHtml.DataBind()
    End Sub


    Private Sub ButStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButStart.Click
        Dim rfEmailAddress As String = DdEmailAddress.SelectedValue
        Dim rfFirstName As String = DdFirstName.SelectedValue
        Dim rfLastName As String = DdLastName.SelectedValue
        Dim rfSex As String = DdSex.SelectedValue
        Dim rfCompany As String = DdCompany.SelectedValue
        Dim rfAddress As String = DdAddress.SelectedValue
        Dim rfPostCode As String = DdPostCode.SelectedValue
        Dim rfCity As String = DdCity.SelectedValue
        Dim rfCountry As String = DdCountry.SelectedValue
        Dim rfOtherInfo1 As String = DdOtherInfo1.SelectedValue
        Dim rfOtherInfo2 As String = DdOtherInfo2.SelectedValue
        Dim rfIsHtml As String = DdisHtml.SelectedValue

        Dim ImportAdd As New ImportAddvance

        ' A category id is passed on only when the previous page stored one.
        If Not Session("Category") = Nothing Then
            ImportAdd.CategoryId = Session("Category")
        End If

        ImportAdd.GroupId = Session("GroupId")
        ImportAdd.ReplaceExisting = Session("Replace")

        ' A dropdown still showing the "select..." entry counts as unmapped and leaves the
        ' matching ImportAdd field unset. A source column with that exact name therefore cannot be
        ' mapped.
        If Not rfEmailAddress = "select..." Then
            ImportAdd.rfEmailAddress = rfEmailAddress
        End If

        If Not rfFirstName = "select..." Then
            ImportAdd.rfFirstName = rfFirstName
        End If
        If Not rfLastName = "select..." Then
            ImportAdd.rfLastName = rfLastName
        End If
        If Not rfSex = "select..." Then
            ImportAdd.rfSex = rfSex
        End If
        If Not rfCompany = "select..." Then
            ImportAdd.rfCompany = rfCompany
        End If
        If Not rfAddress = "select..." Then
            ImportAdd.rfAddress = rfAddress
        End If
        If Not rfPostCode = "select..." Then
            ImportAdd.rfPostCode = rfPostCode
        End If
        If Not rfCity = "select..." Then
            ImportAdd.rfCity = rfCity
        End If
        If Not rfCountry = "select..." Then
            ImportAdd.rfCountry = rfCountry
        End If
        If Not rfOtherInfo1 = "select..." Then
            ImportAdd.rfOtherInfo1 = rfOtherInfo1
        End If
        If Not rfOtherInfo2 = "select..." Then
            ImportAdd.rfOtherInfo2 = rfOtherInfo2
        End If
        If Not rfIsHtml = "select..." Then
            ImportAdd.rfIsHtml = rfIsHtml
        End If

        ' The connection and table are read from session here, so a session that has expired since
        ' ButShow leaves the import without a source.
        ImportAdd.strConnect = Session("strOrgCon")
        ImportAdd.TableName = Session("TableName")
        ' DoImport runs on its own thread so the request can return at once, and the import
        ' continues after the redirect. The below-normal priority lets it give way to threads
        ' serving other requests.
        Dim ImportThread As System.Threading.Thread = New System.Threading.Thread(AddressOf ImportAdd.DoImport)
        ImportThread.Priority = System.Threading.ThreadPriority.BelowNormal
        ImportThread.Start()
        ' The redirect only reports that the import has started; nothing here waits for DoImport
        ' or checks its outcome.
        Response.Redirect("ListImportDone.aspx")
    End Sub

End Class
