' Writes script results into page cells and reads them back as text. It covers arithmetic and
' rounding modes, comparisons, text commands, case, group loops, iterate and subroutine, quoted
' SQL parameters, formulas, row variables and switching the template sheet.
Imports ClosedXML.Excel
Imports Xunit

' Script values, text, control flow and cell commands, written to a page.
Public Class ScriptTests
    ''' <summary>
    ''' Row gives columns 1 to count of one row as text; Column gives column 1 of rows first to
    ''' last.
    ''' </summary>
    Private Shared Function Row(ByVal ws As IXLWorksheet, ByVal rowNo As Integer, ByVal count As Integer) As String()
        Return Enumerable.Range(1, count).Select(Function(c) ws.Cell(rowNo, c).GetString()).ToArray()
    End Function

    Private Shared Function Column(ByVal ws As IXLWorksheet, ByVal first As Integer, ByVal last As Integer) As String()
        Return Enumerable.Range(first, last - first + 1).Select(Function(r) ws.Cell(r, 1).GetString()).ToArray()
    End Function

    <Fact>
    Public Sub ArithmeticWritesItsResults()
        ' 7.5 plus $a (2.5) gives 10, and minus 4 gives 6. For 17 and 5, div gives quotient 3 and
        ' remainder 2. Dividing by 0 gives a quotient of 0, and sum treats the unset $never as 0.
        Dim ws = Report.Sheet("setdouble($x,7.5)" & vbLf & "sum($x,$a)" & vbLf & "putcell(3,1,$x)" & vbLf & "diff($x,4)" & vbLf & "putcell(3,2,$x)" & vbLf &
            "div(17,5,$q,$m)" & vbLf & "putcell(3,3,$q)" & vbLf & "putcell(3,4,$m)" & vbLf & "div(1,0,$q,$m)" & vbLf & "putcell(3,5,$q)" & vbLf &
            "sum($never,1)" & vbLf & "putcell(3,6,$never)", a:="2.5")
        Assert.Equal({"10", "6", "3", "2", "0", "1"}, Row(ws, 3, 6))
    End Sub

    <Fact>
    Public Sub RealDivAndMultiRoundByMode()
        ' The fourth argument cuts (0), raises (1) or rounds (2) at the number of decimals in the
        ' fifth. With no fifth argument, realdiv keeps two decimals (10/3 gives 3.33 or 3.34) and
        ' multi keeps none (4.5 gives 4). Otherwise 2/3 rounds to 0.7, 3.375 gives 3.37, 3.4 and
        ' 3.38, and dividing by 0 gives 0.
        Dim ws = Report.Sheet("realdiv($v,10,3,0)" & vbLf & "putcell(3,1,$v)" & vbLf & "realdiv($v,10,3,1)" & vbLf & "putcell(3,2,$v)" & vbLf &
            "realdiv($v,2,3,2,1)" & vbLf & "putcell(3,3,$v)" & vbLf & "realdiv($v,1,0,0)" & vbLf & "putcell(3,4,$v)" & vbLf &
            "multi($v,1.5,2.25,0,2)" & vbLf & "putcell(4,1,$v)" & vbLf & "multi($v,1.5,2.25,1,1)" & vbLf & "putcell(4,2,$v)" & vbLf &
            "multi($v,1.5,2.25,2,2)" & vbLf & "putcell(4,3,$v)" & vbLf & "multi($v,1.5,3,0)" & vbLf & "putcell(4,4,$v)")
        Assert.Equal({"3.33", "3.34", "0.7", "0"}, Row(ws, 3, 4))
        Assert.Equal({"3.37", "3.4", "3.38", "4"}, Row(ws, 4, 4))
    End Sub

    <Fact>
    Public Sub CompareAndCmpGiveTheSign()
        Dim ws = Report.Sheet("compare($v,2,3)" & vbLf & "putcell(3,1,$v)" & vbLf & "compare($v,3,2)" & vbLf & "putcell(3,2,$v)" & vbLf &
            "cmp($v,5,5)" & vbLf & "putcell(3,3,$v)" & vbLf & "cmp($v,$a,3)" & vbLf & "putcell(3,4,$v)", a:="-4")
        Assert.Equal({"-1", "1", "0", "-1"}, Row(ws, 3, 4))
    End Sub

    <Fact>
    Public Sub TextCommandsBuildTheirValues()
        Dim ws = Report.Sheet("concatenate($v,ab,$a,cd)" & vbLf & "putcell(3,1,$v)" & vbLf &
            "substring($v,あいうえ,3,4)" & vbLf & "putcell(3,2,$v)" & vbLf & "substring($v,あいうえ,5,0)" & vbLf & "putcell(3,3,$v)" & vbLf &
            "formatstring($v,42,No.{0})" & vbLf & "putcell(3,4,$v)" & vbLf & "formatstring($v,,No.{0})" & vbLf & "putcell(3,5,$v)" & vbLf &
            "multiline($v,abcdef,4,1)" & vbLf & "putcell(3,6,$v)" & vbLf & "multiline($v,abcdef,4,2)" & vbLf & "putcell(3,7,$v)" & vbLf &
            "substring($v,日本語,1,3)" & vbLf & "putcell(3,8,$v)" & vbLf & "substring($v,日本語,3,3)" & vbLf & "putcell(3,9,$v)" & vbLf &
            "substring($v,あいうえ,9,0)" & vbLf & "putcell(3,10,$v)", a:="日本")
        Assert.Equal({"ab日本cd", "いう", "うえ", "No.42", "", "ef", "", "日", "本", ""}, Row(ws, 3, 10))
    End Sub

    <Fact>
    Public Sub CaseTakesTheMatchThenTheDefault()
        ' Values and results come in pairs after the tested value. An odd last argument is the
        ' default; with none, an unmatched value gives an empty string.
        Dim ws = Report.Sheet("case($v,B,A,1,B,2,Z)" & vbLf & "putcell(3,1,$v)" & vbLf & "case($v,Q,A,1,B,2,Z)" & vbLf & "putcell(3,2,$v)" & vbLf &
            "case($v,Q,A,1)" & vbLf & "putcell(3,3,$v)")
        Assert.Equal({"2", "Z", ""}, Row(ws, 3, 3))
    End Sub

    <Fact>
    Public Sub LoopRunsGroupSectionsAroundEachGroup()
        Dim ws = Report.Sheet("dbselect(items,@rs)" & vbLf & "loop(Line,@rs,G)",
            "[KeyInfo_G]" & vbLf & "keyvalue(@rs.grp)" & vbLf & "keybreakproc(GBegin,GEnd)" & vbLf & "[GBegin]" & vbLf & "putline(@rs.grp)" & vbLf &
            "[GEnd]" & vbLf & "putline(end)" & vbLf & "[Line]" & vbLf & "putline(@rs.item)" & vbLf,
            "[items]" & vbLf & "select grp, item from t_item order by grp, item")
        ' With rows ordered by grp, GBegin runs before the first row of each grp value and GEnd
        ' after its last.
        Assert.Equal({"A", "apple", "pear, green", "end", "B", "plum", "end"}, Column(ws, 3, 9))
    End Sub

    <Fact>
    Public Sub IterateAndSubroutineRunTheirSections()
        Dim ws = Report.Sheet("iterate(Twice,2)" & vbLf & "subroutine(Once)" & vbLf & "iterate(Twice,0)",
            "[Twice]" & vbLf & "putline(twice)" & vbLf & "[Once]" & vbLf & "putline(once)" & vbLf)
        Assert.Equal({"twice", "twice", "once", ""}, Column(ws, 3, 6))
    End Sub

    <Fact>
    Public Sub DbselectTakesQuotedParameters()
        ' The apostrophe in $a survives the quotes around &1, and the SQL comments do not stop the
        ' query; # after a field writes it as a number.
        Dim ws = Report.Sheet("new($p)" & vbLf & "addparam($p,$a)" & vbLf & "dbselect(echo,@rs,$p)" & vbLf & "putline(@rs.v,@rs.n#)", "",
            "[other]" & vbLf & "select 1" & vbLf & "[echo]" & vbLf & "select /* echo */ '&1' as v, 2 as n -- comment" & vbLf, a:="O'Brien日本")
        Assert.Equal("O'Brien日本", ws.Cell(3, 1).GetString())
        Assert.Equal(2.0, ws.Cell(3, 2).GetDouble())
    End Sub

    <Fact>
    Public Sub CellCommandsWriteFormulasAndFollowTheRow()
        ' $_row is the next free row, 5 after two putlines from row 3. \x2C stands for the comma
        ' inside SUM, and R6C1 is A6. $_bodystartrow and $_headendcol are 3 and 4, from the body
        ' and head areas in T.def.
        Dim ws = Report.Sheet("putline(x)" & vbLf & "putline(y)" & vbLf & "putcell($_row,1,next)" & vbLf &
            "putformula(6,1,SUM(1\x2C2))" & vbLf & "putformula(6,2,R6C1*2)" & vbLf & "putcell($_bodystartrow,3,$_headendcol)")
        Assert.Equal("next", ws.Cell(5, 1).GetString())
        Assert.Equal(4.0, ws.Cell(3, 3).GetDouble())
        Assert.Equal(3.0, ws.Cell(6, 1).GetDouble())
        Assert.Equal(6.0, ws.Cell(6, 2).GetDouble())
    End Sub

    <Fact>
    Public Sub ChgorgpagePicksAnotherTemplateSheet()
        Dim ws = Report.Sheet("", a:="x")
        Assert.Equal("Item", ws.Cell(2, 1).GetString())
        ' With $a equal to x, org now points at the other define, Sheet2.
        Dim r As New Report(Report.PAGE & "chgorgpage(org,$a,x,other)" & vbLf & "pageopen(False,False)" & vbLf & "pageclose(False)" & vbLf & "printreport(1,False)" & vbLf)
        Assert.True(r.Run("x"))
        Assert.Equal("Other", r.Output().Cell(2, 1).GetString())
    End Sub
End Class
