' Thin wrapper that passes parameter building and reading to a z0procUtils instance. The
' constructor creates that instance, so addParam and getParams only work on objects built through
' New. An error text can be kept and read back through getLastError.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Friend Class z0repUtils
	
	'********************************************************************
	'*                                                                  *
	'*      処理概要    :  ユーティリティ                              *
	'*      特記事項    :  機能一覧                                    *
	'*                   (addParam, getParams)                          *
	'*                                                                  *
	'*      改定履歴    :  2013.11.11                                  *
	'*                                                                  *
	'********************************************************************
	
	'クラス名
	Private Const LC_CLASS_NAME As String = "z0repUtils" 'as string
	
	'自クラス
	Private lvcls_proc As z0procUtils '  as z0procUtils
	
	'エラーメッセージ
	Private lvstr_errormessage As String '  as string
	
	''' <summary>
	''' Every stored message gets the class prefix, so "x" becomes "(z0repUtils)-&gt;x".
	''' </summary>
	Private Sub lsetError(ByVal vpstr_value As String) 'as void
		lvstr_errormessage = "(z0repUtils)->" & vpstr_value
	End Sub
	
	Private Sub lsetErrorException() 'as void
		' Reads the current VB Err description, so it only holds something useful inside an error
		' handler after a failure.
		Call lsetError("[Exception]" & VB.Err.Description)
	End Sub
	
	Public Function getLastError() As String 'as string
		' Returns Nothing until lsetError has run, and after that the last message stored.
		getLastError = lvstr_errormessage
	End Function
	
	'機能：パラメータを設定する
	Public Function addParam(ByVal vpstr_value As String, ByVal vpstr_param As String) As String 'as string
		' Both arguments are passed through unchanged, and the result comes back from the shared
		' lvcls_proc.
		addParam = lvcls_proc.addParam(vpstr_value, vpstr_param)
	End Function
	
	'機能：パラメータを取得する
	Public Sub getParams(ByVal vpstr_value As String, ByRef rpstr_params() As String) 'as void
		' rpstr_params is passed ByRef, so whatever lvcls_proc puts in it reaches the caller.
		Call lvcls_proc.getParams(vpstr_value, rpstr_params)
	End Sub
	
	Public Sub New()
		lvcls_proc = New z0procUtils
	End Sub
	
End Class
