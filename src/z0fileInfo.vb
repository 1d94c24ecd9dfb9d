''' <summary>
''' Holds one Short file number in intFileNo and stores any value set; the constructor only calls an
''' empty initialize routine, so a new instance starts with the number at zero.
''' </summary>
Friend Class z0fileInfo

	Private MintFileNo As Short

    ''' <summary>
    ''' ファイルNo
    ''' </summary>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property intFileNo() As Short
        Get
            Return MintFileNo
        End Get
        Set(ByVal Value As Short)

            'ローカル格納
            MintFileNo = Value

        End Set
    End Property


    Private Sub Class_Initialize_Renamed()

        ' クラスの生成


    End Sub
	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
		Return


	End Sub

	Private Sub Class_Terminate_Renamed()

		' クラス消滅

	End Sub
End Class
