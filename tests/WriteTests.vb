' Fills the template from t_item through printMain and checks the saved cells, and checks that an
' unknown command stops the script with a message.
Imports ClosedXML.Excel
Imports Xunit

' A report workbook from the database, through printMain.
Public Class WriteTests
    Const MAIN As String = Report.PAGE & "dbselect(items,@rs)" & vbLf

    <Fact>
    Public Sub WritesTheTableRowsIntoTheTemplate()
        Dim r As New Report(MAIN & "pageopen(True,True)" & vbLf & "putcell(1,1,Items)" & vbLf & "loop(Line,@rs)" & vbLf &
            "pageclose(False)" & vbLf & "printreport(1,False)" & vbLf & "[Line]" & vbLf & "putline(@rs.item,@rs.qty#)" & vbLf,
            "[items]" & vbLf & "select item, qty from t_item order by item")
        Assert.True(r.Run())
        Dim ws = r.Output()
        Assert.Equal("Items", ws.Cell(1, 1).GetString())
        Assert.Equal("Item", ws.Cell(2, 1).GetString())
        ' Head row 2 keeps the template's Item, and the data starts at row 3, the first body row.
        Assert.Equal({"apple", "pear, green", "plum"}, {ws.Cell(3, 1).Value, ws.Cell(4, 1).Value, ws.Cell(5, 1).Value})
        Assert.Equal(3.0, ws.Cell(3, 2).GetDouble())
        ' qty# makes the quantity a number cell rather than text.
        Assert.Equal(XLDataType.Number, ws.Cell(4, 2).DataType)
        Assert.Equal(5.0, ws.Cell(4, 2).GetDouble())
    End Sub

    <Fact>
    Public Sub AnUnknownCommandStopsTheScript()
        Dim r As New Report("[Main]" & vbLf & "frobnicate(1)" & vbLf)
        Assert.Contains("コマンド｢frobnicate｣は定義されていません。", r.Fails())
    End Sub
End Class
