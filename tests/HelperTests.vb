' Calls z0database, z0property and z0string directly, with no script, and checks their results for
' SQL sections with an argument, rollback, row reading, settings with defaults, and the text and
' rounding rules.
Imports Xunit
Imports torrelio

' The public helper classes, used directly by a caller.
Public Class HelperTests
    ''' <summary>
    ''' xUnit makes one instance per test, so each test gets a fresh current folder whose report.ini
    ''' and src/T.sql these helpers read; &amp;1 becomes the argument after the section name.
    ''' </summary>
    Private ReadOnly r As New Report("", "[ins]" & vbLf & "insert into t_log values ('&1')" & vbLf &
        "[count]" & vbLf & "select count(*) as n from t_log where v = '&1'" & vbLf)

    Private Shared Function Count(ByVal db As z0database, ByVal v As String) As Integer
        Dim rs As New z0dbResultset
        Assert.True(db.openResultsetFile(rs, "T", "count", v))
        Count = db.getLongValue(rs, "n")
        db.closeResultset(rs)
    End Function

    <Fact>
    Public Sub DatabaseRunsFilesAndRollsBack()
        Dim db As New z0database
        Assert.True(db.connect())
        Assert.True(db.execute("delete from t_log"))
        Assert.True(db.executeFile("T", "ins", "kept"))
        Assert.True(db.tranBegin())
        Assert.True(db.executeFile("T", "ins", "dropped"))
        Assert.Equal(1, Count(db, "dropped"))
        ' Before the rollback the same connection sees the uncommitted row; afterwards it is gone,
        ' and the row from before tranBegin stays.
        Assert.True(db.tranRollback())
        Assert.Equal(0, Count(db, "dropped"))
        Assert.Equal(1, Count(db, "kept"))
        Dim rs As New z0dbResultset
        Assert.True(db.openResultset(rs, "select v from t_log"))
        Dim rows As New List(Of String)
        Do While Not db.isEOF(rs)
            rows.Add(db.getStringValue(rs, "v"))
            db.moveNext(rs)
        Loop
        Assert.Equal({"kept"}, rows)
        Assert.False(db.execute("select nosuch"))
        Assert.Contains("nosuch", db.getLastError())
        db.disconnect()
    End Sub

    <Fact>
    Public Sub PropertyReadsSettingsAndSections()
        Dim prop As New z0property
        Dim v As String = Nothing
        Assert.True(prop.getString("config", "RptFileExt", v))
        Assert.Equal("xlsx", v)
        Assert.True(prop.getString("Define", "org", v, "src/T.def"))
        Assert.Equal("Sheet1", v)
        Assert.False(prop.getString("config", "nosuch", v))
        ' With the fifth argument False, a missing key still succeeds and gives an empty string.
        Assert.True(prop.getString("config", "nosuch", v, "", False))
        Assert.Equal("", v)
        Dim n As Integer, keys() As String = Nothing, values() As String = Nothing
        Assert.True(prop.getSectionStrings("name", n, keys, values, "src/T.def"))
        Assert.Equal({"head", "body"}, keys)
        Assert.Equal({"1,1,2,4", "3,1,20,4"}, values)
    End Sub

    <Fact>
    Public Sub StringHelpersFollowTheirRules()
        Dim s As New z0string
        Assert.Equal("=""a""&CHAR(44)&""b""", s.getCsvString("a,b"))
        Assert.Equal("-", s.getCsvString(DBNull.Value, "-"))
        ' round takes halves away from zero (-2.5 to -3), up lifts 1.21 to 1.3, down takes -1.29
        ' to -1.2, and an unknown mode leaves 1.2 unchanged.
        Assert.Equal({-3.0, 3.0, 1.3, -1.2, 1.2}, {s.roundValue(-2.5, 0, "round"), s.roundValue(2.5, 0, "round"),
            s.roundValue(1.21, 1, "up"), s.roundValue(-1.29, 1, "down"), s.roundValue(1.2, 1, "other")})
        Assert.Equal("b", s.toknitem(",", "a, b ,c", 1))
        ' length counts あ as two, so aあb is 4; rightValue("日本語",2) counts the same width and
        ' returns the single character 語.
        Assert.Equal(4, s.length("aあb"))
        Assert.Equal("語", s.rightValue("日本語", 2))
    End Sub
End Class
