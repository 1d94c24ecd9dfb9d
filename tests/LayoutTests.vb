' Runs page layout commands through a full report and opens the saved workbook with ClosedXML. It
' checks headers, footers, page breaks, merges, fills, superscript, row and column formats,
' pictures and borders.
Imports System.Drawing
Imports ClosedXML.Excel
Imports Xunit

' Page layout commands, written to the command file and replayed onto the sheet.
Public Class LayoutTests
    <Fact>
    Public Sub HeaderAndFooterFillTheNamedPart()
        ' middle names no part, so Lost reaches neither the left nor the right header, and Head
        ' stays in the center.
        Dim ps = Report.Sheet("putheader(center,Head)" & vbLf & "putfooter(right,Foot)" & vbLf & "putheader(middle,Lost)").PageSetup
        Assert.Equal("Head", ps.Header.Center.GetText(XLHFOccurrence.OddPages))
        Assert.Equal("Foot", ps.Footer.Right.GetText(XLHFOccurrence.OddPages))
        Assert.Equal("", ps.Header.Left.GetText(XLHFOccurrence.OddPages) & ps.Header.Right.GetText(XLHFOccurrence.OddPages))
    End Sub

    <Fact>
    Public Sub PageBreaksStartTheGivenColumnAndRow()
        ' Each command names the first column or row of the new page, and the sheet records the
        ' one before it, so 3 gives 2 and 10 gives 9; vpagebreak(1) adds nothing.
        Dim ps = Report.Sheet("vpagebreak(3)" & vbLf & "hpagebreak(10)" & vbLf & "vpagebreak(1)").PageSetup
        Assert.Equal({2}, ps.ColumnBreaks)
        Assert.Equal({9}, ps.RowBreaks)
    End Sub

    <Fact>
    Public Sub MergeCellsTakesSizes()
        ' The arguments are row 7 and column 2, then 2 rows and 3 columns, which gives B7 to D8.
        Dim ws = Report.Sheet("mergecells(7,2,2,3)")
        Assert.Equal("B7:D8", Assert.Single(ws.MergedRanges).RangeAddress.ToStringRelative())
    End Sub

    <Fact>
    Public Sub SetCellBgColorFillsWithTheRgbColour()
        Dim ws = Report.Sheet("setcellbgcolor(8,5,$a)", a:="255,128,0")
        Assert.Equal(Color.FromArgb(255, 128, 0).ToArgb(), ws.Cell(8, 5).Style.Fill.BackgroundColor.Color.ToArgb())
    End Sub

    <Fact>
    Public Sub SuperFontRaisesTheListedCharacters()
        ' A putline cell is a formula, which is left as it is.
        Dim ws = Report.Sheet("putcell(9,1,m2x3)" & vbLf & "superfont(9,1,$a)" & vbLf & "putline(m2 wire)" & vbLf & "superfont(3,1,$a)", a:="2,4")
        Dim rt = ws.Cell(9, 1).RichText
        Dim raised = rt.Where(Function(s) s.VerticalAlignment = XLFontVerticalTextAlignmentValues.Superscript).Select(Function(s) s.Text)
        Assert.Equal("m2x3", rt.Text)
        ' Positions are counted from 1, so 2 and 4 in m2x3 raise the 2 and the 3.
        Assert.Equal({"2", "3"}, raised)
        Assert.Equal("m2 wire", ws.Cell(3, 1).GetString())
    End Sub

    ' Past the end of the source rows the format starts again at their first row (template C5 is bold).
    <Fact>
    Public Sub RowFormatsRepeatTheSourceRows()
        ' Four rows from row 8 all copy the one source row 5, so rows 8 to 11 are bold.
        Dim ws = Report.Sheet("formatspecialrowrange(8,4,5,1)")
        Assert.True({8, 9, 10, 11}.All(Function(n) ws.Cell(n, 3).Style.Font.Bold))
        Dim r As New Report(Report.PAGE & "pageopen(True,True)" & vbLf & "putline(a)" & vbLf & "putline(b)" & vbLf & "putline(c)" & vbLf &
            "pageclose(False)" & vbLf & "printreport(1,False)" & vbLf)
        ' A body area of row 5 alone gives one source row; the three putlines land on rows 5 to 7,
        ' and each takes its bold format.
        r.Write("src/T.def", "[define]" & vbLf & "org=Sheet1" & vbLf & "[name]" & vbLf & "head=1,1,4,4" & vbLf & "body=5,1,5,4" & vbLf)
        Assert.True(r.Run())
        ws = r.Output()
        Assert.True({5, 6, 7}.All(Function(n) ws.Cell(n, 3).Style.Font.Bold))
    End Sub

    <Fact>
    Public Sub FormatSpecialColCopiesWidthAndStyle()
        ' Template column 3 is 30 wide with C5 bold; the destination is column 5.
        Dim ws = Report.Sheet("formatspecialcol(5,0,3,1)")
        Assert.Equal(30.0, ws.Column(5).Width)
        Assert.True(ws.Cell(5, 5).Style.Font.Bold)
        ' Column 6 stays plain, so only the one source column is copied.
        Assert.False(ws.Cell(5, 6).Style.Font.Bold)
    End Sub

    <Fact>
    Public Sub ShowImageTakesAHiddenPictureOff()
        ' Showing with 0 removes the template's logo picture; 1 keeps it.
        Assert.Empty(Report.Sheet("showimage(logo,0)").Pictures)
        Assert.Equal("logo", Assert.Single(Report.Sheet("showimage(logo,1)").Pictures).Name)
    End Sub

    ' The existing layout commands: setborder, formatspecialrow, formatspecialrowrange.
    <Fact>
    Public Sub BordersAndRowFormatsReachTheSheet()
        Dim ws = Report.Sheet("setborder(0,3,0,2,2,1,101000,1,1,1)" & vbLf & "formatspecialrow(0,12,5,1)" & vbLf & "formatspecialrowrange(14,1,5,1)")
        ' Only B3 and B4 are checked: top on row 3, bottom on row 4 and no left side; rows 12 and
        ' 14 copy the bold template row 5.
        Assert.NotEqual(XLBorderStyleValues.None, ws.Cell(3, 2).Style.Border.TopBorder)
        Assert.NotEqual(XLBorderStyleValues.None, ws.Cell(4, 2).Style.Border.BottomBorder)
        Assert.Equal(XLBorderStyleValues.None, ws.Cell(3, 2).Style.Border.LeftBorder)
        Assert.True(ws.Cell(12, 3).Style.Font.Bold)
        Assert.True(ws.Cell(14, 3).Style.Font.Bold)
    End Sub
End Class
