Imports System.Web.UI.WebControls

Namespace Global.ToolsFun
    ''' <summary>
    ''' Drop-down list helpers. A code table gives the value in its first column and the text in
    ''' its second.
    ''' </summary>
    Public Class WebDDListFun
        ''' <summary>
        ''' Fills the list from the table. parFirstText, when given, adds a first item of that text
        ''' whose value is parFirstValue (empty by default). parShowCode puts the code before the
        ''' text; parSort orders the items by code. A table of Nothing leaves the list empty.
        ''' </summary>
        Public Shared Sub SetItems(ByVal parDDL As ListControl, ByVal parDT As DataTable,
                                   Optional ByVal parFirstText As String = Nothing, Optional ByVal parFirstValue As String = Nothing,
                                   Optional ByVal parShowCode As Boolean = False, Optional ByVal parSort As Boolean = False)
            parDDL.Items.Clear()
            If parFirstText IsNot Nothing Then parDDL.Items.Add(New ListItem(parFirstText, parFirstValue & ""))
            If parDT Is Nothing Then Return
            Dim objView As New DataView(parDT)
            If parSort Then objView.Sort = parDT.Columns(0).ColumnName
            For Each objRow As DataRowView In objView
                Dim strText As String = objRow(1) & ""
                If parShowCode Then strText = objRow(0) & " " & strText
                parDDL.Items.Add(New ListItem(strText, objRow(0) & ""))
            Next
        End Sub

        ''' <summary>The index of the item whose value is parValue, or -1.</summary>
        Public Shared Function FindIdx(ByVal parItems As ListItemCollection, ByVal parValue As String) As Integer
            Return parItems.IndexOf(parItems.FindByValue(parValue & ""))
        End Function

        ''' <summary>
        ''' Selects the item whose value is parValue. With parText, an item of that text and value
        ''' is added first when the list has none.
        ''' </summary>
        Public Shared Sub SetItem(ByVal parItems As ListItemCollection, ByVal parValue As String, Optional ByVal parText As String = Nothing)
            Dim objItem As ListItem = parItems.FindByValue(parValue & "")
            If objItem Is Nothing AndAlso parText IsNot Nothing Then
                objItem = New ListItem(parText, parValue & "")
                parItems.Add(objItem)
            End If
            If objItem IsNot Nothing Then objItem.Selected = True
        End Sub
    End Class
End Namespace
