' Drives printMain into one failure at a time and checks that the exception names the cause, that
' a refused connection is logged without the password, and that a failed replay still releases its
' files.
Imports System.IO
Imports Xunit

' The mistakes the code reports, each through printMain.
Public Class ErrorTests
    <Fact>
    Public Sub MissingAppIniIsReported()
        Dim r As New Report(Report.PAGE)
        ' The constructor always writes app.ini, so it is deleted afterwards.
        File.Delete(Path.Combine(r.Dir, "app.ini"))
        Assert.Contains("app.ini｣が見つかりません。", r.Fails())
    End Sub

    <Fact>
    Public Sub MissingSettingIsReported()
        Dim r As New Report(Report.PAGE)
        r.Write("report.ini", "[config]" & vbLf & "rptpath=out/" & vbLf)
        Assert.Contains("キー｢reptool.dir｣の取得に失敗しました。", r.Fails())
    End Sub

    <Fact>
    Public Sub MissingSqlSectionIsReported()
        Dim r As New Report(Report.PAGE & "dbselect(nosuch,@rs)" & vbLf, "[items]" & vbLf & "select 1" & vbLf)
        Assert.Contains("SQLファイルに指定されたセクションが見つかりませんでした。", r.Fails())
    End Sub

    <Fact>
    Public Sub FailedConnectionIsReportedAndLogged()
        ' Port 1 makes the connect fail while the string still holds the password, so the log can
        ' be searched for it.
        Dim r As New Report(Report.PAGE, dbconnect:="Host=127.0.0.1;Port=1;Username=postgres;Password=secret;Database=torrelio")
        Assert.Contains("<z0oleDb:SYSTEM>", r.Fails())
        Assert.Contains("[Error]", r.Log("db.log"))
        Assert.DoesNotContain("secret", r.Log("db.log"))
    End Sub

    ' A replayed command that fails (row 0) stops printing; the command file and the template are
    ' closed all the same, so they open unshared.
    <Fact>
    Public Sub FailedPrintStepClosesItsFiles()
        Dim r As New Report(Report.PAGE & "pageopen(False,False)" & vbLf & "putcell(0,0,x)" & vbLf & "pageclose(False)" & vbLf &
            "printreport(0,True,False)" & vbLf)
        Assert.Contains("CmdSetValue", r.Fails())
        For Each f As String In r.Files("work", "*.txt").Concat(r.Files("src", "T.xlsx"))
            ' Opening with FileShare.None throws while another handle is open, so this succeeds
            ' only for files that were closed.
            File.Open(f, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
        Next
    End Sub
End Class
