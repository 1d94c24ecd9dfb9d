''' <summary>
''' 定型帳票用ビジネスオブジェクト
''' </summary>
''' <remarks></remarks>
Public Class NormalReport
    '定型帳票のPID
    Private lvstr_pid As String
    '定型帳票のPIDを設定する
    Public Sub setPid(ByVal vpstr_value As String)
        lvstr_pid = UCase(vpstr_value)
    End Sub
    '定型帳票のPIDを取得する
    Public Function getPid() As String
        Return lvstr_pid
    End Function
End Class
