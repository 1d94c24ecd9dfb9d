Imports Xunit

' dbprocedure calls a PostgreSQL function; its first output 0 means success.
Public Class ProcedureTests
    ' The command after dbprocedure is unknown, so reaching it shows that the script went on.
    Private Shared Function RunProcedure(ByVal proc As String, ByVal code As String) As String
        Dim r As New Report("[Main]" & vbLf & "initparam(form,pid,code)" & vbLf & "dbuse(True)" & vbLf &
            "new($in)" & vbLf & "addparam($in,p_code)" & vbLf & "new($val)" & vbLf & "addparam($val,$code)" & vbLf &
            "new($out)" & vbLf & "addparam($out,r_status)" & vbLf & "addparam($out,r_msg)" & vbLf &
            "dbprocedure(" & proc & ",$in,$val,$out)" & vbLf & "reached" & vbLf)
        Return r.Fails(code)
    End Function

    <Fact>
    Public Sub ZeroStatusLetsTheScriptGoOn()
        Assert.Contains("コマンド｢reached｣は定義されていません。", RunProcedure("p_check", "ok"))
    End Sub

    <Fact>
    Public Sub OtherStatusStopsWithTheSecondOutput()
        Assert.Contains("PRNURIDEN_PROC[bad x]", RunProcedure("p_check", "x"))
    End Sub

    <Fact>
    Public Sub MissingProcedureStopsWithTheDatabaseMessage()
        Assert.Contains("p_missing", RunProcedure("p_missing", "ok"))
    End Sub
End Class
