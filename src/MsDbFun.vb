Imports System.Configuration
Imports System.Data.SqlClient

Namespace Global.ToolsFun
    ''' <summary>
    ''' Connections to the accounting database, named "UIActUC" in the connectionStrings of
    ''' web.config.
    ''' </summary>
    Public Class MsDbFun
        Public Shared Function NewConn() As SqlConnection
            Return New SqlConnection(ConfigurationManager.ConnectionStrings("UIActUC").ConnectionString)
        End Function

        Public Shared Sub CloseConn(ByVal parConn As SqlConnection)
            If parConn IsNot Nothing Then
                parConn.Close()
                parConn.Dispose()
            End If
        End Sub
    End Class
End Namespace
