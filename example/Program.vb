' The caller's part: hands the form name, the report id and its parameters to printMain.
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length = 0 Then args = New String() {"Example", "SAMPLE", "fruit"}
        Try
            Console.WriteLine("printMain: " & New torrelio.ReportUtil().printMain(args))
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module
