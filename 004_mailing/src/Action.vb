''' <summary>
''' Ids of tblAction, the rights that isAllowed checks for a user.
''' </summary>
Public Enum AuthFunctionEnum
    Manage_Recipient_list = 1
    Add_Email_Address = 2
    Import_Email_Address = 3
    Export_Email_Address = 4
    Website_Sign_up_form_generate = 5
End Enum

''' <summary>
''' The same rights under the names the import and export pages use; ViewUserGroup lets a user see
''' every owner's lists.
''' </summary>
Public Enum Action
    ImportList = AuthFunctionEnum.Import_Email_Address
    ExportList = AuthFunctionEnum.Export_Email_Address
    ViewUserGroup = 17
End Enum
