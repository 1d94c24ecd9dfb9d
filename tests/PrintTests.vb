Imports System.IO
Imports Xunit

' printreport(0…) saves, then prints every sheet through Excel; the stand-in (stubs/ole32.c)
' writes a line per printed sheet to the file that EXCEL_PRINTOUT names.
Public Class PrintTests
    ' Runs two pages and then the given commands through printMain, with printer.P1 configured.
    Private Shared Function Print(ByVal commands As String, Optional ByVal printerId As String = "") As Report
        Dim r As New Report(Report.PAGE & "pageopen(False,False)" & vbLf & "pageclose(False)" & vbLf & "pageopen(False,False)" & vbLf &
            "pageclose(False)" & vbLf & commands & vbLf)
        r.Write("report.ini", File.ReadAllText(Path.Combine(r.Dir, "report.ini"), Report.SJIS) & "printer.P1=Office printer" & vbLf)
        Environment.SetEnvironmentVariable("EXCEL_PRINTOUT", Path.Combine(r.Dir, "printed"))
        Assert.True(New torrelio.ReportUtil().printMain({"TestForm", "t"}, printerId))
        Return r
    End Function

    ' Each printed line as "saved file|sheet|copies|printer".
    Private Shared Function Lines(ByVal r As Report) As String()
        Return File.ReadAllLines(Path.Combine(r.Dir, "printed")).Select(Function(l) l.Split(vbTab)).
            Select(Function(f) Path.GetFileName(f(0)) & "|" & f(1) & "|" & f(2) & "|" & f(3)).ToArray()
    End Function

    <Fact>
    Public Sub PrinteridPrintsEachPageWorkbookOnItsPrinter()
        Dim r = Print("printerid(P1)" & vbLf & "printreport(0,True,False)")
        Dim saved = r.Files("out", "*.xlsx").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f)
        Assert.Equal(2, saved.Count())
        Assert.Equal(saved.Select(Function(f) f & "|1|1|Office printer"), Lines(r))
    End Sub

    <Fact>
    Public Sub PrintMainPrinterIdReachesThePrinter()
        Assert.All(Lines(Print("printreport(0,True,False)", "Lab printer")), Sub(l) Assert.EndsWith("|Lab printer", l))
    End Sub

    ' Ask (the default) prints the one workbook that holds every page; an unknown printer id leaves
    ' the default printer.
    <Fact>
    Public Sub AskPrintsOneWorkbookOnTheDefaultPrinter()
        Dim r = Print("printerid(NONE)" & vbLf & "printreport(0)")
        Dim saved As String = Path.GetFileName(Assert.Single(r.Files("out", "*.xlsx")))
        Assert.Equal({saved & "|1|1|", saved & "|2|1|"}, Lines(r))
    End Sub
End Class
