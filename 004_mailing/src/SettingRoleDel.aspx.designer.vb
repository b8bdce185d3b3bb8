Partial Public Class SettingRoleDel

    '''<summary>
    '''DdRole control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DdRole As System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''RemoveRole control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RemoveRole As System.Web.UI.WebControls.Button
End Class
