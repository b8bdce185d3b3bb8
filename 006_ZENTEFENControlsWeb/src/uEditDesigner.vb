Option Strict On
Imports System.Web.UI
Imports System.Drawing
Imports System.Text
Imports System.Web.UI.Design

Public Class uEditDesigner
    Inherits ControlDesigner
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The design surface shows this fixed grey caption box in place of the control. Render reads
    ''' HttpContext.Current.Request, which is not there at design time.
    ''' </summary>
    Public Overrides Function GetDesignTimeHtml() As String
        Dim outputMsg As New StringBuilder
        outputMsg.Append("<table border='0' cellpadding='4' cellspacing='0' " & _
                        "style='border-width:1; border-collapse: collapse; " & _
                        "border-style: outset; padding: 3; background-color:#EEEEEE'>")
        outputMsg.Append("<tr><td><font face='verdana' size='3'>ZENTEFEN.NET uEditor</font></td></tr></table>")
        Return outputMsg.ToString()

    End Function
End Class
