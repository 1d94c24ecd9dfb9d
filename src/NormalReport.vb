''' <summary>
''' 定型帳票用ビジネスオブジェクト
''' </summary>
''' <remarks></remarks>
Public Class NormalReport
    '定型帳票のPID
    Private lvstr_pid As String
    '定型帳票のPIDを設定する
    Public Sub setPid(ByVal vpstr_value As String)
        ' Stored upper-cased, so getPid returns "ABC" after setPid("abc").
        lvstr_pid = UCase(vpstr_value)
    End Sub
    '定型帳票のPIDを取得する
    Public Function getPid() As String
        Return lvstr_pid
    End Function
    'スクリプトのactionから、同名のメソッドを残りの引数で呼び出す
    Public Function dispatch(ByVal vpobj_tool As Object, ByVal vpstr_method As String, ByVal vpstr_params() As String) As Object
        ' Looks up the public method of this object named vpstr_method at run time, passes
        ' vpstr_params as its arguments and returns that method's result.
        Return CallByName(Me, vpstr_method, CallType.Method, vpstr_params)
    End Function
End Class
