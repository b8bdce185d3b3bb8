Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Public Class qqLog
	Public Shared Sub AddLog(ByVal ErrMsg As String)
		Dim myPara(0) As SqlParameter
		myPara(0) = New SqlParameter("@ErrDes", ErrMsg)
		myPara(0).Size = 500
		SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_ErrLog", myPara)
	End Sub
End Class
