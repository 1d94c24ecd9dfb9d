' Reads application settings from INI files. A bootstrap app.ini, looked for in the current
' directory and then in the application folder, names in its [config] section the folder and
' default file name of the settings file. getString reads one key through the Win32
' GetPrivateProfileString call. getSectionStrings and getSectionAllString instead parse a whole
' section themselves as Shift-JIS text. Each public call stores its file-name argument in a field
' before resolving the path, and a failure returns False with a message kept for GetLastError.
Imports System.IO
Imports System.Text

Public Class z0property
	'============================================================================
	'	変数宣言
	'============================================================================
	Private Const LC_CLASS_NAME As String = "z0property"

	'>設定値
	Private Const LC_INI_FILENAME As String = "app.ini"
	''' <summary>
	''' The bootstrap file must hold both keys in this section. If either is missing, every lookup
	''' with a relative or empty file name fails.
	''' </summary>
	Private Const LC_INI_SECTION As String = "config"
	Private Const LC_INI_KEY_PATH As String = "path"
	Private Const LC_INI_KEY_FILE As String = "filename"
	''' <summary>
	''' This is the buffer capacity in characters given to the API, so at most 511 characters of a
	''' value come back, leaving room for the terminating null.
	''' </summary>
	Private Const BUFF_LEN As Integer = 512

	' Win32APIにより、iniファイルの取得
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32.dll" (ByVal lpApplicationName As String, _
            ByVal lpKeyName As String, _
            ByVal lpDefault As String, _
            ByVal lpReturnedString As StringBuilder, _
            ByVal nSize As UInt32, _
            ByVal lpFileName As String) As UInt32

	'============================================================================
	'	フィールド定義
	'============================================================================
	Private lvstr_errormessage As String

	Private lvstr_ini_filename As String

	'''<summary>プライベートサブルーチンlsetError</summary>
	'''<remarks>
	'''	エラーメッセージを設定する。
	'''</remarks>
	'''<param name="vpstr_value">エラーメッセージ</param>
	Private Sub lsetError( _
		ByVal vpstr_value As String _
	)
		lvstr_errormessage = "(" & LC_CLASS_NAME & ")->" & vpstr_value
	End Sub

	Private Sub lsetErrorException()
		lsetError("[Exception]" & Err.Description)
	End Sub

	''' <summary>プライベートサブルーチンlgetProfileString</summary>
	''' <param name="fileName">iniファイル名</param>
	''' <param name="sectionId">セクションID</param>
	''' <param name="keyword">キーワード</param>
	''' <param name="retValue">設定値</param>
	''' <param name="vPblnErr">設定値がない時Trueの場合にエラー</param>
	Private Function lgetProfileString(ByVal fileName As String, ByVal sectionId As String, ByVal keyword As String, ByRef retValue As String, Optional ByVal vPblnErr As Boolean = True) As Boolean
		Dim rc As Boolean = False
		Try
			Dim ret As UInt32
			' A sentinel default tells a missing key apart from an empty value. When the key is
			' absent the API copies this text, which is then turned into an empty string. A key
			' whose real value is exactly this text is treated as missing too.
			Dim vDefault As String = "@DefaultValue@"
			Dim wRetVal As New StringBuilder(BUFF_LEN)

			' INIファイルから指定のセクションのキー情報を取得する
			' 取得したキー情報が文字数オーバーなどで情報を取得できない場合は
			' 与えられたデフォルト値"@DefaultValue@"を返す
			ret = GetPrivateProfileString(sectionId, keyword, vDefault, wRetVal, Convert.ToUInt32(wRetVal.Capacity), fileName)

			' iniファイルから取得した値を戻り値に設定
			retValue = wRetVal.ToString()

			' iniファイルから取得した値が、取得不能（文字数オーバーなど）の場合
			' デフォルト値が返されるので、デフォルト値その逆の場合の
			' 正常取得値と判断し、終了コードを０に設定する。
			If retValue = vDefault Then
				retValue = String.Empty
				' With vPblnErr False a missing key is not an error: the function returns True
				' with retValue empty.
				If vPblnErr = True Then
					call lsetError("ファイル｢" & fileName & "｣からセクション｢" & sectionId & "｣キー｢" & keyword & "｣の取得に失敗しました。")
					Exit Try
				End If
			End If

			rc = True
		Catch ex As Exception
			lsetError(ex.Message)
		End Try
		Return rc
	End Function

	''' <summary>
	''' INIファイル名を生成する。
	''' </summary>
	''' <param name="vpstr_ini_filename">INIファイル名</param>
	''' <returns>設定結果</returns>
	Private Function lgetIniNamePath(ByRef vpstr_ini_filename As String) As Boolean
		dim lwkFilename As String
		dim lwkstr_Path As String
		dim lwkstr_iniFilename As String
		
		lwkstr_Path = String.Empty
		lwkstr_iniFilename = String.Empty
		
		' A name counts as absolute when its second character is a colon, as in "C:\x.ini", or
		' when it starts with two backslashes. Such a name is used unchanged and app.ini is not
		' read.
		If Mid(lvstr_ini_filename, 2, 1) = ":" _
		Or Left(lvstr_ini_filename, 2) = "\\"  Then
			'引数に絶対パスが指定されている場合
			lwkFilename = lvstr_ini_filename
			
		Else
			'相対パスの場合
			'①アプリケーションの起動フォルダからiniファイルを読み込む
			lwkFilename = Directory.GetCurrentDirectory & "\" & LC_INI_FILENAME
			
			' Dir returns an empty string when no file matches, so the current directory is tried
			' before the executable's folder.
			If Dir(lwkFilename) = "" Then
				'②アプリケーションの最上位フォルダからiniファイルを読み込む
				lwkFilename = My.Application.Info.DirectoryPath & "\" & LC_INI_FILENAME
				
				If Dir(lwkFilename) = "" Then
					'①と②が存在しない場合エラー用
					call lsetError("プロパティファイル｢" & lwkFilename & "｣が見つかりません。")
					' Leaving here returns the default False, with a message naming the second
					' location tried.
					exit function
				End If
			
			End If
			
			'iniファイルに記載されているパスを取得
			If Not lgetProfileString(lwkFilename, LC_INI_SECTION, LC_INI_KEY_PATH, lwkstr_Path) Then
				exit function
			End If
			'iniファイルに記載されているファイル名を取得
			If Not lgetProfileString(lwkFilename, LC_INI_SECTION, LC_INI_KEY_FILE, lwkstr_iniFilename) Then
				exit function
			End If

			'呼び出し元から渡された値があればそれをファイル名に
			If lvstr_ini_filename = "" Then
				' The path is joined without adding a separator, so it must end with a backslash.
				' Path "D:\conf\" with filename "main.ini" gives "D:\conf\main.ini"; a
				' caller-supplied "sub.ini" gives "D:\conf\sub.ini" instead.
				lwkFilename = lwkstr_Path & lwkstr_iniFilename

			Else
				lwkFilename = lwkstr_Path & lvstr_ini_filename

			End If

		End If
		vpstr_ini_filename = lwkFilename

		lgetIniNamePath = True
	End Function

	Public Function GetLastError() As String
	    GetLastError = lvstr_errormessage
	End Function

	''' <summary>
	''' プロパティ文字列取得
	''' </summary>
	''' <param name="vPstrSec">セクション</param>
	''' <param name="vPstrKey">キー</param>
	''' <param name="rPstrValue">バリュー値（戻り値）</param>
	''' <param name="vpstr_ini_filename"></param>
	''' <param name="vPblnErr">エラー時にエラーログ出力するか（通常：T,</param>
	''' <returns></returns>
	Public Function getString(ByVal vPstrSec As String, _
                              ByVal vPstrKey As String, _
                              ByRef rPstrValue As String, _
                              Optional ByRef vpstr_ini_filename As String = "", _
                              Optional ByRef vPblnErr As Boolean = True) _
                      As Boolean
	    Dim lwkFilename As String
		
		lwkFilename = String.Empty
		
	    ' lgetIniNamePath reads the name from this field, not from a parameter, so the field must
	    ' be set first. Its ByRef argument only receives the resolved path.
	    lvstr_ini_filename = vpstr_ini_filename

	    'ファイル名取得
		If Not lgetIniNamePath(lwkFilename) Then
			exit function
		End If

	    'iniファイルから設定値を読み込む
	    If Not lgetProfileString(lwkFilename, vPstrSec, vPstrKey, rPstrValue, vPblnErr) Then
			exit function
		End If

	    getString = true
	End Function

	''' <summary>
	''' セクション取得
	''' </summary>
	''' <param name="vpstr_section">セクション</param>
	''' <param name="rplng_count">取得数</param>
	''' <param name="rpstr_keys">キー（戻り値）</param>
	''' <param name="rpstr_values">バリュー（戻り値）</param>
	''' <param name="vpstr_ini_filename">ファイル名</param>
	''' <returns></returns>
	Public Function getSectionStrings(ByVal vpstr_section As String, _
	                                  ByRef rplng_count As Integer, _
	                                  ByRef rpstr_keys() As String, _
	                                  ByRef rpstr_values() As String, _
	                                  Optional ByRef vpstr_ini_filename As String = "") _
	                          As Boolean
	    ' Passes False for the section limit, so a bracketed part anywhere in a line can count as
	    ' a section header.
	    getSectionStrings = (getSectionAllString(vpstr_section, rplng_count, rpstr_keys, rpstr_values, vpstr_ini_filename, False))
	End Function

	''' <summary>
	''' セクション取得
	''' </summary>
	''' <param name="vpstr_section">セクション</param>
	''' <param name="rplng_count">取得数</param>
	''' <param name="rpstr_keys">キー（戻り値）</param>
	''' <param name="rpstr_values">バリュー（戻り値）</param>
	''' <param name="vpstr_ini_filename">ファイル名</param>
	''' <param name="vpbln_sectionlimit"></param>
	''' <returns></returns>
	Public Function getSectionAllString(ByVal vpstr_section As String, _
	                                    ByRef rplng_count As Integer, _
	                                    ByRef rpstr_keys() As String, _
	                                    ByRef rpstr_values() As String, _
	                                    Optional ByRef vpstr_ini_filename As String = "", _
	                                    Optional ByRef vpbln_sectionlimit As Boolean = False) _
	                            As Boolean
	    Dim lwkfilename As String
	    Dim lwkstr_line As String
	    Dim lwkstr_key As String
	    Dim lwkstr_value As String
	    Dim lwksta_pos As Short
	    Dim lwkend_pos As Short
	    Dim lwkIni As StreamReader = Nothing
	    Dim lwkblnFlg As Boolean
	    
	    getSectionAllString = False
		
	    lwkfilename = String.Empty
		
	    rplng_count = 0
	    ' Both arrays become Nothing here and stay so when no entry is found, with rplng_count 0.
	    Erase rpstr_keys
	    Erase rpstr_values
	
	    lvstr_ini_filename = vpstr_ini_filename
		
	    'ファイル名取得
	    If Not lgetIniNamePath(lwkfilename) Then
			exit function
		End If
	
		lwkIni = New StreamReader(lwkfilename, System.Text.Encoding.GetEncoding("shift-jis"))
	
	    If vpstr_section = "" Then
			' An empty section name starts collecting at once. Every key line in the file is then
			' returned, and section headers are skipped instead of ending the scan.
			lwkblnFlg = True
		End If
	
	    Do While lwkIni.Peek() > -1
		
        lwkstr_line = lwkIni.ReadLine()
        lwkstr_line = Trim(lwkstr_line)
		
		' Blank lines and lines starting with a semicolon or hash are treated as comments and
		' skipped.
		If (lwkstr_line <> "") and (InStr(";#",  Left(lwkstr_line, 1)) < 1) Then
			lwksta_pos = instr(lwkstr_line, "[")
			
			If vpbln_sectionlimit Then
				' With the limit on, a "[" after the first character is ignored, so "key=[a]" is
				' read as an entry, not a header.
				if lwksta_pos > 1 then
					lwksta_pos = 0
				End If
			    
			End If
			
			lwkend_pos = instr(lwkstr_line, "]")
			
			If (lwksta_pos > 0) and (lwkend_pos > 0) and (lwkend_pos > lwksta_pos) Then
				If vpstr_section <> "" Then
					If lwkblnFlg = True Then
						' A header met after the wanted section has started ends the scan, so only
						' the first matching section is read.
						Exit Do
					End if
					
					lwkstr_key = Mid(lwkstr_line, (lwksta_pos + 1), (lwkend_pos - lwksta_pos) - 1)
						
					' Names match without regard to case, so "[Print]" matches "print".
					If LCase(lwkstr_key) = LCase(vpstr_section) Then
						lwkblnFlg = True
						
					End if
					
				End If
				
			Else
				If lwkblnFlg = True Then
					
					lwksta_pos = instr(lwkstr_line, "=")
					
					' A line with no equals sign becomes a key with an empty value. Otherwise both
					' sides are trimmed, so "Name = Foo" gives key "Name" and value "Foo".
					if lwksta_pos < 1 Then
						lwkstr_key = lwkstr_line
						lwkstr_value = ""
					Else
						lwkstr_key = Trim(Left(lwkstr_line, lwksta_pos - 1))
						lwkstr_value = Trim(Mid(lwkstr_line, lwksta_pos + 1))
					End if
					
					' Both arrays grow by one slot per entry, keeping indices 0 to rplng_count - 1
					' filled in file order.
					ReDim Preserve rpstr_keys(rplng_count)
					ReDim Preserve rpstr_values(rplng_count)
					rpstr_keys(rplng_count) = lwkstr_key
					rpstr_values(rplng_count) = lwkstr_value
					rplng_count = rplng_count + 1
					
				End if
			
			End if
			
		End if
		
		Loop
    
		getSectionAllString = True
		
		If Not lwkIni Is Nothing Then
			Try
				lwkIni.Close
				lwkIni = Nothing
				
			Catch ex As Exception
				
			End try
			
		End if
		
	End Function
	
End Class
