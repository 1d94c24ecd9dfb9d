' Runs reports through printMain and checks the saved file's folder, name and sheet name, pictures
' placed from a database field and from a file, and what the debug and database logs record.
Imports System.IO
Imports Xunit

' Output naming, images from the database, and the logs.
Public Class OutputTests
    <Fact>
    Public Sub DstpathPrefixAndSheetprefixNameTheOutput()
        Dim r As New Report(Report.PAGE & "dstpath(out2/)" & vbLf & "pageopen(False,False)" & vbLf & "dstprefix(pre)" & vbLf &
            "sheetprefix(Inv)" & vbLf & "pageclose(False)" & vbLf & "printreport(1,False)" & vbLf)
        Directory.CreateDirectory(Path.Combine(r.Dir, "out2"))
        Assert.True(r.Run())
        ' dstpath sends the workbook to out2, leaving the configured out folder empty.
        Assert.Empty(r.Files("out", "*"))
        Dim saved As String = Path.GetFileName(Assert.Single(r.Files("out2", "*.xlsx")))
        ' The name is the prefix, an underscore, the template name T, fourteen digits and an
        ' eight-digit counter from 00000001.
        Assert.Matches("^pre_T_\d{14}_00000001\.xlsx$", saved)
        ' sheetprefix(Inv) names the first page's sheet Inv1.
        Assert.Equal("Inv1", New ClosedXML.Excel.XLWorkbook(Path.Combine(r.Dir, "out2", saved)).Worksheets.Single().Name)
    End Sub

    ' tempimage decodes the field (one leading character, then the PNG's hex digit pairs); putimage
    ' places it; a null field places none.
    Private Shared Function Pictures(ByVal item As String) As ClosedXML.Excel.Drawings.IXLPictures
        Dim r As New Report(Report.PAGE & "new($p)" & vbLf & "addparam($p,$a)" & vbLf & "dbselect(img,@rs,$p)" & vbLf &
            "pageopen(False,False)" & vbLf & "tempimage(pic,@rs.img)" & vbLf & "putimage(3,2,0,0,10,10,pic)" & vbLf &
            "pageclose(False)" & vbLf & "printreport(1,False)" & vbLf,
            "[img]" & vbLf & "select convert_to(substr(img::text, 2), 'UTF8') as img from t_item where item = '&1'" & vbLf)
        Assert.True(r.Run(item))
        Return r.Output().Pictures
    End Function

    <Fact>
    Public Sub TempimageAndPutimagePlaceTheDatabasePicture()
        ' The template's logo is always copied, so the placed picture is the other one.
        Dim placed = Pictures("apple").Single(Function(p) p.Name <> "logo")
        Assert.Equal("B3", placed.TopLeftCell.Address.ToStringRelative())
        Dim bytes(7) As Byte
        placed.ImageStream.Position = 0
        placed.ImageStream.Read(bytes, 0, 8)
        Assert.Equal(Report.PNG.Take(8), bytes)
        ' plum's field is null, so only the logo is left.
        Assert.Equal("logo", Pictures("plum").Single().Name)
    End Sub

    <Fact>
    Public Sub PutolePlacesTheFileAsAPicture()
        Dim file As String = Path.Combine(Path.GetTempPath(), "torrelio-ole.png")
        IO.File.WriteAllBytes(file, Report.PNG)
        Dim placed = Report.Sheet("putole(3,2,0,0,10,10,$a)", a:=file).Pictures.Single(Function(p) p.Name <> "logo")
        Assert.Equal("B3", placed.TopLeftCell.Address.ToStringRelative())
    End Sub

    <Fact>
    Public Sub LogsListTheCommandsAndMaskThePassword()
        Dim r As New Report(Report.PAGE & "dbselect(items,@rs)" & vbLf & "pageopen(False,False)" & vbLf & "putcell(3,1,$a)" & vbLf &
            "pageclose(False)" & vbLf & "printreport(1,False)" & vbLf, "[items]" & vbLf & "select 1" & vbLf)
        r.Run("logged")
        Dim debug As String = r.Log("debug.log")
        Assert.Contains(",T,putcell,3,3,1,$a", debug)
        ' The script line is logged with $a unresolved, and the replayed SETVALUE is logged with
        ' the value passed to Run.
        Assert.Contains(",T,lcommandLoop:SETVALUE,3,1,logged", debug)
        Dim db As String = r.Log("db.log")
        ' The connection string is logged with the password masked.
        Assert.Contains("password=*****", db)
        Assert.Contains("select 1", db)
        Assert.DoesNotContain("secret", db)
    End Sub
End Class
