Imports System.IO
Imports System.Text
Imports ClosedXML.Excel
Imports Npgsql
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' One report laid out in a fresh folder that becomes the current directory, as the server has it:
' app.ini, the configuration INI, the script, the layout, the SQL and a template. Run calls
' printMain; Output opens the workbook it saved.
Public Class Report
    Public Const DB As String = "Host=127.0.0.1;Port=5439;Username=postgres;Password=secret;Database=torrelio"
    Public Shared ReadOnly SJIS As Encoding = Encoding.GetEncoding(932)
    ' A 2x2 PNG, for the template's picture and the database's image field.
    Public Shared ReadOnly PNG As Byte() = Convert.FromBase64String(
        "iVBORw0KGgoAAAANSUhEUgAAAAIAAAACCAIAAAD91JpzAAAAFklEQVR4nGP8z8DAwMDAxMDAwMDAAAANHQEDasKb6QAAAABJRU5ErkJggg==")
    Public ReadOnly Dir As String

    Shared Sub New()
        Using conn As New NpgsqlConnection(DB)
            conn.Open()
            Using cmd As New NpgsqlCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.sql")), conn)
                cmd.Parameters.AddWithValue("png", PNG)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The first report of the process decides whether commands are logged (debuglogfile).
        Call New Report("").Run()
    End Sub

    Public Sub New(ByVal script As String, Optional ByVal sql As String = "", Optional ByVal dbconnect As String = DB)
        Dir = Path.Combine(Path.GetTempPath(), "torrelio-" & Guid.NewGuid().ToString("N"))
        For Each d As String In {"src", "out", "work", "log"}
            Directory.CreateDirectory(Path.Combine(Dir, d))
        Next
        Write("app.ini", "[config]" & vbLf & "path=" & vbLf & "filename=report.ini")
        Write("report.ini", "[config]" & vbLf & "reptool.dir=src/" & vbLf & "rptpath=out/" & vbLf &
              "rptsrcpath=src/" & vbLf & "rptworkpath=work/" & vbLf & "rptfileext=xlsx" & vbLf &
              "dbconnect=" & dbconnect & vbLf & "dblogfile=log/db.log" & vbLf & "dbscriptpath=src/" & vbLf &
              "dbtimeout=30" & vbLf & "debuglogfile=log/debug.log" & vbLf)
        Write("src/T.properties", script)
        Write("src/T.def", "[define]" & vbLf & "org=Sheet1" & vbLf & "other=Sheet2" & vbLf &
              "[name]" & vbLf & "head=1,1,2,4" & vbLf & "body=3,1,20,4" & vbLf)
        Write("src/T.sql", sql)
        Using wb As New XLWorkbook()
            Dim ws = wb.AddWorksheet("Sheet1")
            ws.Cell(2, 1).Value = "Item"
            ws.Column(3).Width = 30
            ws.Cell(5, 3).Value = "bold"
            ws.Cell(5, 3).Style.Font.Bold = True
            ws.AddPicture(New MemoryStream(PNG), "logo").MoveTo(ws.Cell(1, 6))
            wb.AddWorksheet("Sheet2").Cell(2, 1).Value = "Other"
            wb.SaveAs(Path.Combine(Dir, "src", "T.xlsx"))
        End Using
        Directory.SetCurrentDirectory(Dir)
    End Sub

    Friend Const PAGE As String = "[Main]" & vbLf & "initparam(form,pid,a)" & vbLf & "dbuse(True)" & vbLf & "deforgpage(org)" & vbLf &
        "defheadarea(head)" & vbLf & "defbodyarea(body)" & vbLf

    ' Runs Main (PAGE, the page commands, printreport) and the other sections; returns the sheet.
    Friend Shared Function Sheet(ByVal commands As String, Optional ByVal sections As String = "", Optional ByVal sql As String = "",
                                 Optional ByVal a As String = "") As IXLWorksheet
        Dim r As New Report(PAGE & "pageopen(True,False)" & vbLf & commands & vbLf & "pageclose(False)" & vbLf &
            "printreport(1,False)" & vbLf & sections, sql)
        Assert.True(r.Run(a))
        Return r.Output()
    End Function

    ' Files are Shift-JIS, as the code reads them.
    Public Sub Write(ByVal name As String, ByVal text As String)
        File.WriteAllText(Path.Combine(Dir, name), text, SJIS)
    End Sub

    Public Function Run(ParamArray params() As String) As Boolean
        Dim all As New List(Of String) From {"TestForm", "t"}
        all.AddRange(params)
        Return New torrelio.ReportUtil().printMain(all.ToArray())
    End Function

    ' printMain's exception message.
    Public Function Fails(ParamArray params() As String) As String
        Return Assert.ThrowsAny(Of Exception)(Function() Run(params)).Message
    End Function

    Public Function Files(ByVal folder As String, ByVal pattern As String) As String()
        Return Directory.GetFiles(Path.Combine(Dir, folder), pattern)
    End Function

    Public Function Output() As IXLWorksheet
        Return New XLWorkbook(Assert.Single(Files("out", "*.xlsx"))).Worksheets.First()
    End Function

    Public Function Log(ByVal name As String) As String
        Return File.ReadAllText(Path.Combine(Dir, "log", name), SJIS)
    End Function
End Class
