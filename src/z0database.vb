' Wraps one database connection for the reporting server. connect reads the connection string, log
' file, SQL script folder and timeout from the config section and opens lvobj_db, which every
' later query, stored procedure, transaction and result-set call shares, so connect must come
' first. Statements come either as text or from section-structured .sql files that
' lgetScriptFromFile strips of comments and fills with &1, &2 parameters. Result sets travel to
' callers inside z0dbResultset and are read, stepped and closed back through this class. A failure
' stores a message that getLastError hands out and makes the method return False, and statements
' are logged with their outcome.
Option Strict Off
Option Explicit On
Imports Npgsql
Imports System.Data

'  ファイルID		：@(#)z0database.cls
' 
'  処理概要			: database関連クラス
' 
Public Class z0database

	'モジュール名
	Private Const LCS_MODULE As String = "z0database"

	'プライベートメンバ変数
	Private lvobj_db As z0oleDbConnection
	''' <summary>
	''' Holds the latest error text set by lsetError or lsetErrorException and read by getLastError;
	''' a later failure, including a failed log write, replaces it.
	''' </summary>
	Private lvstr_msg As String
	Private lvstr_err As String
	Private lvstr_connect As String 'DB接続文字列
	''' <summary>
	''' Set by connect; while it is empty lputLog writes nothing.
	''' </summary>
	Private lvstr_logfilename As String 'ログ出力先
	''' <summary>
	''' Set by connect and joined directly in front of relative SQL file names with no separator
	''' added, so the configured value must end in one.
	''' </summary>
	Private lvstr_scriptdir As String 'SQLファイル格納先

	'接続オブジェクトのインスタンス
	Private lvcls_ado As New z0oleDb 'データベースオブジェクト
	Private lvcls_str As New z0string 'ストリング
	Private lvcls_prop As New z0property 'プロパティ

	' 機能      : エラーメッセージを返す
	' 
	' 返り値    : True
	' 
	' 機能説明  : 
	' 
	' 備考      : 

	Private Sub lgetError(ByRef p_msg As String)
		p_msg = lvstr_msg
	End Sub
	Private Sub lsetError(ByVal p_msg As String)
		lvstr_msg = p_msg
	End Sub
	Private Sub lsetErrorLib(ByVal p_msg As String)
		lvstr_msg = "<z0database>" & vbCrLf & p_msg
	End Sub
	''' <summary>
	''' Takes the text from the VB Err object, which a Catch block also fills, so it serves both the
	''' Try/Catch and the On Error handlers here.
	''' </summary>
	Private Sub lsetErrorException()
		lvstr_msg = "<z0database:SYSTEM>" & vbCrLf & Err.Description
	End Sub

	''' <summary>
	''' Returns True with the SQL text in rPstr_value, or False with an error set when the section
	''' is missing or reading throws; rPstr_value is left untouched on failure.
	''' </summary>
	Private Function lgetScriptFromFile(ByVal vPstrFileName As String, ByVal vPstrID As String, ByVal vPstrParam As String, ByRef rPstr_value As String) As Boolean

		'-------------------------------------------------------
		' 機能      : SQLファイル解析
		' 
		' 返り値    : True-正常終了 False-異常終了
		' 
		' 備考      : 
		'-------------------------------------------------------
		Try

		Dim objFile As IO.StreamReader
		Dim lstr_sql As String
		Dim lstr_Line As String
		Dim lbln_Flg As Boolean
		Dim lbln_now_section As Boolean
		Dim lbln_section_found As Boolean
		Dim lstr_value As String
		Dim larr_param() As String
		Dim lint_Index As Integer
		Dim lsht_paramIndex As Short
		Dim lint_commentIndex1 As Integer
		Dim lint_commentIndex2 As Integer
		Dim lstr_filename As String
		Dim lbln_exist As Boolean

			lstr_sql = String.Empty

			Erase larr_param

			lstr_filename = vPstrFileName
			' A name without a drive colon as its second character, such as "sales", is taken as
			' relative and prefixed with the script folder; "C:\sql\sales" is used as it is.
			If Mid(lstr_filename, 2, 1) <> ":" Then
			lstr_filename = lvstr_scriptdir & vPstrFileName
			End If
			' .sql is appended unless it already appears anywhere in the name, compared
			' case-insensitively: "sales" becomes "sales.sql", while "Sales.SQL" is kept.
			lstr_filename = IIf(InStr(LCase(lstr_filename), LCase(".sql")), lstr_filename, lstr_filename & ".sql")

			' Parameters arrive separated by backspace characters; one trailing separator is
			' removed before the string is split on that character into larr_param.
			If Right(vPstrParam, 1) = ControlChars.Back Then
				vPstrParam = Left(vPstrParam, Len(vPstrParam) - 1)
			End If

			lvcls_str.split_Renamed(vPstrParam, ControlChars.Back, larr_param)

			' A blank section ID means the whole file is taken, so both flags start set and the
			' section-header handling below is skipped.
			If Trim(vPstrID) = "" Then
				lbln_now_section = True
				lbln_section_found = True
			End If

			' The file is read as Shift_JIS; a file that cannot be opened throws and ends in the
			' Catch as a False return.
			objFile = New IO.StreamReader(lstr_filename, System.Text.Encoding.GetEncoding("shift-jis"))

			Do While objFile.Peek() > -1 'ファイルの終わりまで読み込んでいます。
				lstr_Line = objFile.ReadLine()

				'コメントを処理する（--）
				lint_Index = InStr(lstr_Line, "--")
				' Text from the first -- to the end of the line is dropped before block comments
				' are examined.
				If lint_Index > 0 Then
					lstr_Line = Left(lstr_Line, lint_Index - 1)
				End If

				'コメントを処理する（/**/）
				lbln_Flg = False
				Do	'複数行を処理するため
					lint_commentIndex1 = InStr(lstr_Line, "/*")
					lint_commentIndex2 = InStr(lstr_Line, "*/")

					' The Or of the two positions is non-zero whenever either marker was found.
					If (lint_commentIndex1 Or lint_commentIndex2) Then
						If ((lint_commentIndex1 > 0 And lint_commentIndex2 > 0 And (lint_commentIndex1 < lint_commentIndex2)) Or _
							(lint_commentIndex1 > 0 And lint_commentIndex2 = 0)) Then
							If lint_commentIndex2 > 0 Then
								lstr_Line = Left(lstr_Line, lint_commentIndex1 - 1) & Mid(lstr_Line, lint_commentIndex2 + 2)
								lbln_exist = False
							Else
								lstr_Line = Left(lstr_Line, lint_commentIndex1 - 1)
								lbln_exist = True
							End If
						Else
							lstr_Line = Mid(lstr_Line, lint_commentIndex2 + 2)
							lbln_exist = False
						End If
						lbln_Flg = True
					End If
				Loop While (lint_commentIndex1 Or lint_commentIndex2)

				'空白
				lstr_value = Trim(Replace(lstr_Line, vbTab, " "))
				' Blank and comment-only lines are skipped, so they never add empty lines to the
				' SQL.
				If lstr_value = "" Then
					GoTo LOOP_CONTINUE
				End If

				'コメント中
				If lbln_exist And lbln_Flg = False Then
					GoTo LOOP_CONTINUE
				End If

				If Trim(vPstrID) <> "" Then '指定されたセクションor最後までのときは無視
					' A line such as "[Name]" is a section header; the name is trimmed and
					' compared case-insensitively with vPstrID.
					If ((Left(lstr_value, 1) = "[") And (Right(lstr_value, 1) = "]")) Then    'セクション開始
						If (UCase(Trim(Mid(lstr_value, 2, Len(lstr_value) - 2))) = UCase(vPstrID)) Then
							lbln_now_section = True
							lbln_section_found = True
							GoTo LOOP_CONTINUE
						ElseIf lbln_now_section = True Then
							' A header with a different name after the wanted section ends
							' reading; headers before it fall through to the skip below.
							Exit Do
						End If
					End If
					If lbln_now_section <> True Then
						GoTo LOOP_CONTINUE
					End If
				End If
				' Kept lines are joined with CRLF, using the untrimmed line so indentation and
				' tabs survive.
				If lstr_sql <> "" Then
					lstr_sql = lstr_sql & vbCrLf
				End If
				lstr_sql = lstr_sql & lstr_Line

LOOP_CONTINUE:
			Loop

			' A non-blank vPstrID whose header never appeared is an error even when the file had
			' other text.
			If lbln_section_found <> True Then
				lsetError("SQLファイルに指定されたセクションが見つかりませんでした。" & vbCrLf & vbCrLf & _
					"ファイル" & vbTab & "->" & lstr_filename & vbCrLf & _
					"セクション" & vbTab & "->" & vPstrID)
				GoTo LOOP_EXIT
			End If

			If Trim(lstr_sql) <> "" Then
				' Placeholders are &1 for the first parameter, &2 for the second and so on. Going
				' from the highest index down replaces "&12" before "&1", which would otherwise
				' match its first two characters; with twelve values "&12" gets the twelfth.
				For lsht_paramIndex = UBound(larr_param) To 0 Step -1
					lstr_sql = Replace(lstr_sql, "&" & lsht_paramIndex + 1 & "", larr_param(lsht_paramIndex))
				Next lsht_paramIndex
			End If

			rPstr_value = lstr_sql

			lgetScriptFromFile = True

LOOP_EXIT:
			' Errors while closing are swallowed so they cannot change the result already decided.
			If objFile Is Nothing = False Then
				Try
					objFile.Close()
					objFile = Nothing
				Catch ex As Exception
				End Try
			End If

		Catch ex As Exception
			' Any exception leaves the function False with the system message taken from the Err
			' object.
			Call lsetErrorException()
		End Try

	End Function

    ''' <summary>
    ''' 指定されたファイルにログを出力する
    ''' </summary>
    ''' <param name="strFilename"></param>
    ''' <param name="strLine"></param>
    ''' <remarks></remarks>
    Private Sub outputFileLog(ByVal strFilename As String, ByVal strLine As String)
        Try
            ' A failure to create the directory is ignored; the append below still runs and throws
            ' if the path cannot be written.
            Dim dirname As String = System.IO.Path.GetDirectoryName(strFilename)
            If Not System.IO.Directory.Exists(dirname) Then
                System.IO.Directory.CreateDirectory(dirname)
            End If
        Catch ex As Exception
            'プロセス起動済の場合がある
        End Try

        Dim sjisEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("shift_jis")
        ' Each call appends one Shift_JIS line ending in CRLF, creating the file when it does not
        ' exist.
        System.IO.File.AppendAllText(strFilename, (strLine & ControlChars.CrLf), sjisEnc)
    End Sub


	'先頭にコメントを入れたログ書き込み
	Private Function lputLog(ByVal vpstr_value As String, ByVal vpbln_ok As Boolean) As Boolean

		' Any failure while writing jumps to Err, which replaces lvstr_msg with the system message
		' and leaves the result False.
		On Error GoTo Err
		' With no log file configured the function returns False and writes nothing.
		If lvstr_logfilename = "" Then Exit Function
		Dim lstr_spacer As String
		lstr_spacer = ControlChars.CrLf & "-------------------------------------------------------------------------------------"
		' A failure entry carries the current lvstr_msg, which is why callers set the error before
		' logging.
		If vpbln_ok = False Then
			Call outputFileLog(lvstr_logfilename, lstr_spacer & ControlChars.CrLf & _
				"[Error]" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & ControlChars.CrLf & _
				lvstr_msg)
		Else
			Call outputFileLog(lvstr_logfilename, lstr_spacer & ControlChars.CrLf & _
				"[Success]" & Format(Now(), "yyyy/MM/dd HH:mm:ss"))
		End If
		' The statement or text itself follows the header as a separate append.
		Call outputFileLog(lvstr_logfilename, vpstr_value)
		lputLog = True
LOG_EXIT:
		On Error GoTo 0
		Exit Function
Err:
		Call lsetErrorException()
		Resume LOG_EXIT
	End Function

    ''' <summary>
    ''' 最後のエラーメッセージを返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getLastError() As String

        Dim lstr_msg As String = String.Empty
        Call lgetError(lstr_msg)
        Return lstr_msg

    End Function

    ''' <summary>
    ''' ログ出力用に接続文字列のパスワードを伏せる
    ''' </summary>
    ''' <param name="vpstr_connect"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function lgetMaskedConnect(ByVal vpstr_connect As String) As String
        ' DbConnectionStringBuilder matches keys case-insensitively, so both "Password=x" and
        ' "PWD=x" are masked; a string it cannot parse yields an empty string rather than the raw
        ' text.
        Try
            Dim lobj_builder As New System.Data.Common.DbConnectionStringBuilder()
            lobj_builder.ConnectionString = vpstr_connect
            For Each lstr_key As String In New String() {"password", "pwd"}
                If lobj_builder.ContainsKey(lstr_key) Then lobj_builder(lstr_key) = "*****"
            Next
            Return lobj_builder.ConnectionString
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ' 機能      : 接続
    ' 
    ' 返り値    : True-成功、False-失敗
    ' 
    ' 機能説明  : 
    ' 
    ' 備考      :   
    Public Function connect() As Boolean

        Dim lstr_value As String
        Dim lint_value As Integer
        Dim lbln_start As Boolean
        connect = False
        lbln_start = False
        Dim lstr_work As String

        lstr_value = String.Empty

        ' The four settings are read from the config section of the property file in this order:
        ' connection string, log file, script folder, timeout, all through the same lstr_value.
        With lvcls_prop
            If Not .getString("config", "dbconnect", lstr_value, "", True) Then
                'システムエラー
            End If
        End With
        lvstr_connect = lstr_value

        'プロパティファイルからログファイル名をセット
        With lvcls_prop
            If Not .getString("config", "dblogfile", lstr_value, "", True) Then
                'システムエラー
            End If
        End With
        ' Must be set before the lputLog call at the end of this function, or that call writes
        ' nothing.
        lvstr_logfilename = lstr_value

        'プロパティファイルからSQLスクリプトフォルダをセット
        With lvcls_prop
            If Not .getString("config", "dbscriptpath", lstr_value, "", True) Then
                'システムエラー
            End If
        End With
        lvstr_scriptdir = lstr_value

        'プロパティファイルからコネクトタイムアウトをセット
        With lvcls_prop
            If Not .getString("config", "dbtimeout", lstr_value, "", True) Then
                'システムエラー
            End If
        End With
        ' Val takes the leading number: "30" gives 30, "30s" gives 30, and a blank or non-numeric
        ' value gives 0.
        lint_value = Val(lstr_value)

        'データベース接続
        If Not lvcls_ado.connect(lvobj_db, lvstr_connect, lint_value) Then
            ' The connection library's message is copied into lvstr_msg so getLastError reports
            ' it.
            lsetError(lvcls_ado.getLastError())
            GoTo LOOP_EXIT
        End If
        lbln_start = True

        connect = True

LOOP_EXIT:
        If connect = False Then
            If lbln_start Then
                '自動切断
                Call lvcls_ado.disconnect(lvobj_db)
                lbln_start = False
            End If
        End If
        'ログ用文字列（パスワードは出力しない）
        lstr_work = "connect string: " & lgetMaskedConnect(lvstr_connect)
        ' Logged on both success and failure with any password masked; on failure the entry also
        ' carries the connection error.
        Call lputLog(lstr_work, connect)

    End Function
	
	' 機能      : 切断
	' 
	' 戻り値    : True-成功、False-失敗
	' 
	' 機能説明  : 
	' 
	' 備考      :   
    Public Sub disconnect()

		Call lvcls_ado.disconnect(lvobj_db)

	End Sub
	
	
	' 機能      : 検索結果を返す
	' 
	' 戻り値    : True
	' 
	' 機能説明  : 
	' 
	' 備考	   :   
    Public Function openResultset(ByRef vpcls_rs As z0dbResultset, ByVal p_sql As String) As Boolean

        Dim lobj_rs As z0oleDbRecordSet = Nothing

        openResultset = False

        ' Runs p_sql on the shared connection; the caller passes an existing z0dbResultset, which
        ' receives the record set only on success.
        If Not lvcls_ado.openResultset(lvobj_db, lobj_rs, p_sql) Then
            lsetError(lvcls_ado.getLastError())
            GoTo LOOP_EXIT
        End If

        vpcls_rs.objRs = lobj_rs

        openResultset = True

LOOP_EXIT:
        ' The SQL is logged whether or not it ran, with the error text on failure.
        Call lputLog(p_sql, openResultset)

    End Function
	
    ''' <summary>
    ''' SQLファイルを読み込み、検索結果を返す
    ''' </summary>
    ''' <param name="vpstr_filename"></param>
    ''' <param name="vpstr_section"></param>
    ''' <param name="vpstr_params"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function openResultsetFile(ByRef vpcls_rs As z0dbResultset, ByVal vpstr_filename As String, ByVal vpstr_section As String, ByVal vpstr_params As String) As Boolean

        '-------------------------------------------------------
        ' 機能      : SQLファイル取得
        ' 
        ' 返り値    : True-正常終了 False-異常終了
        ' 
        ' 備考      : 
        '-------------------------------------------------------
        Dim lstr_sql As String = String.Empty
        openResultsetFile = False

        'SQLファイルからSQL文を取得
        If Not lgetScriptFromFile(vpstr_filename, vpstr_section, vpstr_params, lstr_sql) Then
            ' lgetScriptFromFile has already set its own error; no query runs and nothing is
            ' logged for this call.
            GoTo LOOP_EXIT
        End If

        'クエリ実行
        If Not openResultset(vpcls_rs, lstr_sql) Then
            GoTo LOOP_EXIT
        End If

        openResultsetFile = True
LOOP_EXIT:

    End Function
	
	
	' 機能      : 検索結果クローズ
	' 
	' 戻り値    :  
	' 
	' 機能説明  : 
	' 
	' 備考      :   
    Public Sub closeResultset(ByRef vpcls_rs As z0dbResultset)

        ' The stored Object is cast back to the record-set type, and clearing objRs afterwards
        ' leaves the holder empty for reuse.
        Call lvcls_ado.closeResultset(CType(vpcls_rs.objRs, z0oleDbRecordSet))
        vpcls_rs.objRs = Nothing

    End Sub
	
    ''' <summary>
    ''' sql実行
    ''' </summary>
    ''' <param name="p_sql"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function execute(ByVal p_sql As String) As Boolean

        execute = False

        ' Same pattern as openResultset without a result: runs on the shared connection, copies
        ' the library error on failure and logs p_sql with the outcome.
        If Not lvcls_ado.execute(lvobj_db, p_sql) Then
            lsetError(lvcls_ado.getLastError())
            GoTo LOOP_EXIT
        End If

        execute = True

LOOP_EXIT:
        Call lputLog(p_sql, execute)
    End Function


    ''' <summary>
    ''' SQLファイルを読み込みexecute実行
    ''' </summary>
    ''' <param name="vpstr_filename"></param>
    ''' <param name="vpstr_section"></param>
    ''' <param name="vpstr_params"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function executeFile(ByVal vpstr_filename As String, ByVal vpstr_section As String, ByVal vpstr_params As String) As Boolean
        '-------------------------------------------------------
        ' 機能      : SQLファイル取得
        ' 
        ' 返り値    : True-正常終了 False-異常終了
        ' 
        ' 備考      : 
        '-------------------------------------------------------
        Dim lstr_sql As String = String.Empty
        executeFile = False

        'SQLファイルからSQL文を取得
        If Not lgetScriptFromFile(vpstr_filename, vpstr_section, vpstr_params, lstr_sql) Then
            ' A parse failure keeps the message from lgetScriptFromFile and skips execution and
            ' logging.
            GoTo LOOP_EXIT
        End If

        'クエリ実行
        If Not execute(lstr_sql) Then
            GoTo LOOP_EXIT
        End If

        executeFile = True
LOOP_EXIT:

    End Function

    ''' <summary>
    ''' Calls a stored procedure by name: the first lngParamCnt entries of vntParamIds and
    ''' vntParamValues are bound as inputs, lngResCnt output parameters are declared from vntResIds,
    ''' and their values are copied into vntResValues in that same order, so every array must hold
    ''' at least its count.
    ''' </summary>
    Public Function doProcedure(ByVal vpstr_procId As String, _
                                ByVal lngParamCnt As Integer, ByRef vntParamIds() As Object, ByRef vntParamValues() As Object, _
                                ByVal lngResCnt As Integer, ByRef vntResIds() As Object, ByRef vntResValues() As Object) As Boolean

        Dim cmd As NpgsqlCommand
        Dim i As Integer

        doProcedure = False
        Try
            ' Runs inside the current transaction when there is one.
            cmd = New NpgsqlCommand(vpstr_procId, lvobj_db.clsConn, lvobj_db.clsTran)
            cmd.CommandType = CommandType.StoredProcedure
            For i = 0 To lngParamCnt - 1
                cmd.Parameters.AddWithValue(vntParamIds(i), vntParamValues(i))
            Next
            For i = 0 To lngResCnt - 1
                cmd.Parameters.Add(vntResIds(i), NpgsqlTypes.NpgsqlDbType.Unknown).Direction = ParameterDirection.Output
            Next
            cmd.ExecuteNonQuery()
            ' Outputs are handed back in the order of vntResIds.
            For i = 0 To lngResCnt - 1
                vntResValues(i) = cmd.Parameters(vntResIds(i)).Value
            Next
            cmd.Dispose()
            doProcedure = True
        Catch ex As Exception
            ' Only the exception message is kept, without the z0database prefix; the log entry
            ' below records the procedure name either way, never the parameter values.
            lsetError(ex.Message)
        End Try

        Call lputLog("storedProcedure[" & vpstr_procId & "]", doProcedure)

    End Function

    ''' <summary>
    ''' トランザクション開始
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function tranBegin() As Boolean

        tranBegin = False

        ' Transaction calls copy the library error on failure but write nothing to the log.
        If Not lvcls_ado.tranBegin(lvobj_db) Then
            lsetError(lvcls_ado.getLastError())
            GoTo LOOP_EXIT
        End If

        tranBegin = True
LOOP_EXIT:

    End Function

    ''' <summary>
    ''' トランザクションコミット
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function tranCommit() As Boolean

        tranCommit = False

        If Not lvcls_ado.tranCommit(lvobj_db) Then
            lsetError(lvcls_ado.getLastError())
            GoTo LOOP_EXIT
        End If

        tranCommit = True
LOOP_EXIT:

    End Function

    ''' <summary>
    ''' トランザクションロールバック
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function tranRollback() As Boolean

        tranRollback = False

        If Not lvcls_ado.tranRollback(lvobj_db) Then
            lsetError(lvcls_ado.getLastError())
            GoTo LOOP_EXIT
        End If

        tranRollback = True
LOOP_EXIT:

    End Function

    ''' <summary>
    ''' カラム数を返す
    ''' </summary>
    ''' <param name="vpcls_rs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getColCount(ByRef vpcls_rs As z0dbResultset) As Integer

        ' Each reader here casts objRs back to z0oleDbRecordSet and delegates, so the holder must
        ' have been filled by openResultset.
        Return lvcls_ado.getColCount(CType(vpcls_rs.objRs, z0oleDbRecordSet))

    End Function

    ''' <summary>
    ''' カラム名を返す
    ''' </summary>
    ''' <param name="vpcls_rs"></param>
    ''' <param name="vplng_no"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getColName(ByRef vpcls_rs As z0dbResultset, ByVal vplng_no As Integer) As String

        Return lvcls_ado.getColName(CType(vpcls_rs.objRs, z0oleDbRecordSet), vplng_no)

	End Function
	
	' 機能      : 文字データの取得
	' 
	' 戻り値    : 文字
	' 
	' 機能説明  : 
	' 
	' 備考      :   

    Public Function getStringValue(ByRef vpcls_rs As z0dbResultset, ByVal vpstr_field As String) As String

        'Getの結果から全角チルダ（＜WAVE_DASH＞）を除く
        Return Replace(lvcls_ado.getStringValue(CType(vpcls_rs.objRs, z0oleDbRecordSet), vpstr_field), "〜", "～")

	End Function
    Public Function getLongValue(ByRef vpcls_rs As z0dbResultset, ByVal vpstr_field As String) As Integer

        Return lvcls_ado.getLongValue(CType(vpcls_rs.objRs, z0oleDbRecordSet), vpstr_field)

	End Function
    Public Function getDoubleValue(ByRef vpcls_rs As z0dbResultset, ByVal vpstr_field As String) As Double

        Return lvcls_ado.getDoubleValue(CType(vpcls_rs.objRs, z0oleDbRecordSet), vpstr_field)

	End Function

    Public Function getByteaValue(ByRef vpcls_rs As z0dbResultset, ByVal vpstr_field As String) As Byte()

        Return lvcls_ado.getByteaValue(CType(vpcls_rs.objRs, z0oleDbRecordSet), vpstr_field)

    End Function

    ''' <summary>
    ''' Sqlでの入力値
    ''' </summary>
    ''' <param name="vpstr_value">出力対象値</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getSqlString(ByVal vpstr_value As String) As String

        ' Doubles each single quote, so it's becomes it''s; no surrounding quotes are added, so
        ' the caller places the result inside quotes in the SQL text.
        Return lvcls_str.replace_Renamed(vpstr_value, "'", "''")

    End Function
    ''' <summary>
    ''' Sqlでの入力値
    ''' </summary>
    ''' <param name="vpstr_value">出力対象値</param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function getSqlLong(ByVal vpstr_value As String) As String

        ' An empty string becomes the SQL literal null; any other text, such as "12", is returned
        ' unchanged.
        Return IIf(vpstr_value = "", "null", vpstr_value)

    End Function
    ''' <summary>
    ''' EOFチェック
    ''' </summary>
    ''' <param name="vpcls_rs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function isEOF(ByRef vpcls_rs As z0dbResultset) As Boolean

        Return lvcls_ado.isEOF(CType(vpcls_rs.objRs, z0oleDbRecordSet))

    End Function
    ''' <summary>
    ''' 検索結果を移動する
    ''' </summary>
    ''' <param name="vpcls_rs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function moveNext(ByRef vpcls_rs As z0dbResultset) As Boolean

        ' If the library call throws, the assignment is skipped, moveNext stays False and the
        ' library's last error is still copied.
        On Error Resume Next

        moveNext = lvcls_ado.moveNext(CType(vpcls_rs.objRs, z0oleDbRecordSet))
        If Not moveNext Then lsetError(lvcls_ado.getLastError())

        On Error GoTo 0
    End Function
End Class
