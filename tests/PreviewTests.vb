Imports System.IO
Imports Xunit

' printreport(1,True,,pdf) exports a PDF beside the workbook and opens it with the program
' that FindExecutable names.
Public Class PreviewTests
    <Fact>
    Public Sub PdfPreviewHandsThePdfToXdgOpen()
        Dim r As New Report(Report.PAGE & "pageopen(False,False)" & vbLf & "putcell(3,1,Hello)" & vbLf & "pageclose(False)" & vbLf & "printreport(1,True,,pdf)" & vbLf)
        ' An xdg-open of the test's own, first on PATH, records what it is given.
        Dim bin As String = Path.Combine(r.Dir, "bin")
        Directory.CreateDirectory(bin)
        r.Write("bin/xdg-open", "#!/bin/sh" & vbLf & "echo ""$1"" > " & r.Dir & "/opened.tmp && mv " & r.Dir & "/opened.tmp " & r.Dir & "/opened" & vbLf)
        Process.Start("chmod", "+x " & bin & "/xdg-open").WaitForExit()
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", bin & ":" & oldPath)
        Try
            r.Run()
        Finally
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
        Dim pdf As String = Assert.Single(r.Files("out", "*.pdf"))
        Assert.Equal(Path.ChangeExtension(Assert.Single(r.Files("out", "*.xlsx")), ".pdf"), pdf)
        Assert.Equal("%PDF", File.ReadAllText(pdf).Substring(0, 4))
        Dim opened As String = Path.Combine(r.Dir, "opened")
        For i As Integer = 1 To 100
            If File.Exists(opened) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal(pdf, Path.GetFullPath(File.ReadAllText(opened).Trim()))
    End Sub
End Class
