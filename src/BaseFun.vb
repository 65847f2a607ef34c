Namespace Global.ToolsFun
    Public Class BaseFun
        ''' <summary>
        ''' The last day of a month of a ROC year, as "yyyy/MM/dd": code data in force on that day
        ''' is the data of that month. 114, 3 gives "2025/03/31".
        ''' </summary>
        Public Shared Function GetBasicDataStopDate(ByVal parYear As Integer, ByVal parMonth As Integer) As String
            Return Format(DateSerial(parYear + 1911, parMonth + 1, 0), "yyyy/MM/dd")
        End Function
    End Class
End Namespace
