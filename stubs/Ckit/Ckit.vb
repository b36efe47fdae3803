' Stand-in for the maker's licence kit (outside code that can't be had here). It plays a licence
' server that always refuses: no licence is ever obtained, whatever is passed in.
Public Module Ckit
    Public swApplication As SolidWorks.Interop.sldworks.SldWorks
    Public g_AddinMenuSW As Integer

    Private Const REFUSED As String = "ライセンスを取得できませんでした。"

    ' 残期間表示
    Public Sub Lkcheck()
        MessageBox.Show(REFUSED, "残期間表示")
    End Sub

    ' ライセンス返却
    Public Sub Henkyaku()
        MessageBox.Show(REFUSED, "ライセンス返却")
    End Sub
End Module

Public Module MTimeCheck
    Public ReadOnly DefautDate As DateTime = DateTime.MinValue

    ' The server refuses every request.
    Public Function LicCheck(atStartup As Boolean) As Boolean
        Return False
    End Function
End Module
