Imports Xunit

' action(method,args…) calls the business object's method of that name.
Public Class ActionTests
    <Fact>
    Public Sub ActionCallsTheNamedMethod()
        Dim r As New Report("[Main]" & vbLf & "action(setPid,other)" & vbLf & "action(getPid)" & vbLf)
        Assert.False(r.Run())
        r.Write("src/T.properties", "[Main]" & vbLf & "action(noSuchMethod)" & vbLf)
        Assert.Contains("noSuchMethod", r.Fails())
    End Sub
End Class
