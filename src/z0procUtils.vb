''' <summary>
''' Packs several string parameters into one string separated by backspace characters and unpacks
''' them again, keeping the last error message for getLastError.
''' </summary>
Friend Class z0procUtils

	'============================================================================
	'	変数宣言
	'============================================================================
	Private Const LC_CLASS_NAME As String = "z0procUtils"

	'============================================================================
	'	クラス変数宣言
	'============================================================================
	Private lvcls_str As New z0string
	
	'============================================================================
	'	フィールド定義
	'============================================================================
	Private lvstr_errormessage As String

	'''<summary>プライベートサブルーチンlsetError</summary>
	'''<remarks>
	'''	エラーメッセージを設定する。
	'''</remarks>
	'''<param name="vpstr_value">エラーメッセージ</param>
	Private Sub lsetError( _
		ByVal vpstr_value As String _
	)
		' Messages carry the class prefix, e.g. "(z0procUtils)->[Exception]" plus Err.Description
		' when set through lsetErrorException.
		lvstr_errormessage = "(z0procUtils)->" & vpstr_value
	End Sub

	Private Sub lsetErrorException()
		lsetError("[Exception]" & Err.Description)
	End Sub

	'''<summary>エラーメッセージ取得</summary>
	'''<returns>エラーメッセージ</returns>
	'''<remarks>
	'''	メソッドで最後に発したエラーメッセージが取得できる。
	'''</remarks>
	Public Function getLastError() As String
		getLastError = lvstr_errormessage
	End Function
	
	'''<summary>パラメータ追加</summary>
	'''<param name="vpstr_value">演算ﾃﾞｰﾀ</param>
	'''<param name="vpstr_param">追加ﾃﾞｰﾀ</param>
	'''<returns>演算結果</returns>
	Public Function addParam(ByVal vpstr_value As String, ByVal vpstr_param As String) As String
		' Each call appends the parameter and a backspace, so addParam(addParam("", "A"), "B")
		' gives A, backspace, B, backspace. An empty parameter adds only the separator.
		addParam = vpstr_value & vpstr_param & vbBack
	End Function
	
	'''<summary>パラメータ取得</summary>
	'''<param name="vpstr_value">演算ﾃﾞｰﾀ</param>
	'''<param name="rpstr_params">格納配列</param>
	Public Sub getParams(ByVal vpstr_value As String, _
							ByRef rpstr_params() As String)
		' The trailing backspace that addParam leaves is removed before the split.
		If Right(vpstr_value, 1) = vbBack Then
			' Only one trailing separator is removed, so for that example A, backspace, B is
			' passed to z0string's split_Renamed with backspace as the delimiter.
			vpstr_value = Left(vpstr_value, Len(vpstr_value) - 1)
		End If
		lvcls_str.split_Renamed(vpstr_value, vbBack, rpstr_params)
	End Sub
	
End Class
