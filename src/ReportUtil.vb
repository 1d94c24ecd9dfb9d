'  ファイルID		：@(#)ReportUtil.vbp
' 
'  処理概要			: serverから参照する関数集
' 
Public Class ReportUtil
	Public Const NAME_SYSTEM As String = "TORTATRO"
	
	''' <summary>
	''' 帳票の検索項目の検索後印刷
	''' </summary>
	''' <param name="pparams(0)">現在のフォーム名</param>
	''' <param name="pparams(1)">印刷パラメータPID</param>
	''' <param name="pparams(2)">印刷パラメータSection(フォーム毎に異なる)</param>
	''' <param name="pparams(n)">印刷パラメータSection(フォーム毎に異なる)</param>
	''' <param name="vpstr_printerid">印刷先プリンタID(z0prt001参照)</param>
	''' <returns>True：正常にプリンタへの印刷が実行できた,False：正常にプリンタへの印刷が行われなかった,Excpetion：システムエラー(戻り値にシステムエラーを含む)</returns>
	''' <remarks></remarks>
	Public Function printMain(ByVal pparams() As String, Optional ByVal vpstr_printerid As String = "") As Boolean

		Dim lclsRepUtil As New NormalReport
		Dim lclsRepTool As New z0repTool
		Dim lstr_params As String = String.Empty
		Dim lclsUtil As New z0repUtils
		Dim lbln_ret As Boolean = False
		'帳票パラメータ退避用
		Dim param As String
		'帳票パラメータ内容退避用
		Dim paramDetail As String

		'印刷パラメータ内容を退避
		param = pparams(1)

		' Every element is folded into one string with addParam, the form name at index 0
		' included, and that string is what setParameters receives.
		If Not pparams Is Nothing Then
			For i As Integer = 0 To pparams.Length - 1
				' addParam returns the extended string, so the running result is fed back in on
				' each pass.
				lstr_params = lclsUtil.addParam(lstr_params, pparams(i))
			Next
		End If

		'パラメータを帳票情報にセット
		lclsRepUtil.setPid(param)
		lclsRepTool.setParameters(lstr_params)

		'印刷
		If Not lclsRepTool.doPrint(lclsRepUtil, "Main", "", vpstr_printerid) Then
			' A failed print is raised as an exception carrying the tool's last error instead of
			' returning False.
			Throw New Exception(lclsRepTool.getLastError())
		End If

		' Zero sheets returns False without an error, so False here means nothing was printed
		' rather than a failure.
		If lclsRepTool.getSheetCount() < 1 Then
			'印刷データがゼロのときでもエラーとしない
		Else
			'印刷済
			lbln_ret = True
		End If

		lclsUtil = Nothing
		lclsRepTool = Nothing
		lclsRepUtil = Nothing

        Return lbln_ret

    End Function

End Class
