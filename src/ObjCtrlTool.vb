Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Global.MyWebTools
    ''' <summary>Reads and writes the value of a text control (a Label, a TextBox) found by id.</summary>
    Public Class ObjCtrlTool
        ''' <summary>
        ''' Control.FindControl looks only within parContainer's naming container, so a control
        ''' inside a nested one, such as a grid row, is not found from the page, and a miss gives
        ''' Nothing.
        ''' </summary>
        Public Shared Function FindCtrl(ByVal parContainer As Control, ByVal parID As String) As Control
            Return parContainer.FindControl(parID)
        End Function

        Public Shared Function GetCtrlVal(ByVal parContainer As Control, ByVal parID As String) As String
            ' A missing control and one without an ITextControl Text, such as a Panel, both read
            ' as "".
            Dim objCtrl As ITextControl = TryCast(FindCtrl(parContainer, parID), ITextControl)
            If objCtrl Is Nothing Then Return ""
            Return objCtrl.Text
        End Function

        Public Shared Sub SetCtrlVal(ByVal parCtrl As Control, ByVal parValue As String)
            Dim objCtrl As ITextControl = TryCast(parCtrl, ITextControl)
            ' Such controls are left unchanged, and so is the Nothing that a failed lookup passes
            ' in from the overload below.
            If objCtrl IsNot Nothing Then objCtrl.Text = parValue
        End Sub

        Public Shared Sub SetCtrlVal(ByVal parContainer As Control, ByVal parID As String, ByVal parValue As String)
            SetCtrlVal(FindCtrl(parContainer, parID), parValue)
        End Sub

        Public Shared Sub SetCtrlVisible(ByVal parCtrl As Control, ByVal parVisible As Boolean)
            If parCtrl IsNot Nothing Then parCtrl.Visible = parVisible
        End Sub
    End Class
End Namespace
