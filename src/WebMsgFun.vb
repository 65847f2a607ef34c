Imports System.Web
Imports System.Web.UI

Namespace Global.ToolsFun
    Public Class WebMsgFun
        ''' <summary>
        ''' Shows a message to the user of the current page as a browser alert. Messages of one
        ''' request are shown one after another.
        ''' </summary>
        Public Shared Sub Show(ByVal parMsg As String)
            Dim objPage As Page = TryCast(HttpContext.Current.Handler, Page)
            If objPage Is Nothing Then Return
            Dim strScript As String = "alert(" & HttpUtility.JavaScriptStringEncode(parMsg, True) & ");"
            objPage.ClientScript.RegisterStartupScript(GetType(WebMsgFun), "msg" & strScript.GetHashCode(), strScript, True)
        End Sub
    End Class
End Namespace
