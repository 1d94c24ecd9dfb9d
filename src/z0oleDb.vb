' Wraps Npgsql access to a PostgreSQL database in a small procedural API. A z0oleDbConnection
' holds the open connection and any current transaction. A z0oleDbRecordSet holds a fully loaded
' DataTable and a reader already on its first row. Callers connect, optionally begin a
' transaction, run execute or openResultset, walk rows with isEOF, the get*Value readers and
' moveNext, then close the record set, commit or roll back, and disconnect. Failures return False
' instead of throwing and leave a message for getLastError.
Imports Npgsql

''' <summary>連結情報クラス</summary>
Public Class z0oleDbConnection
	'============================================================================
	'   クラス変数宣言
	'============================================================================
	''' <summary>コネクション</summary>
	Public clsConn As Npgsql.NpgsqlConnection = Nothing

	''' <summary>トランザクション</summary>
	Public clsTran As Npgsql.NpgsqlTransaction = Nothing

	''' <summary>初期処理</summary>
	Public Sub New()
		'----------------------------------------------------------------------------
		'   接続定義ｵﾌﾞｼﾞｪｸﾄ作成
		'----------------------------------------------------------------------------
		clsConn = New Npgsql.NpgsqlConnection()
	End Sub
End Class

''' <summary>レコードセットクラス</summary>
Public Class z0oleDbRecordSet
	'============================================================================
	'   クラス変数宣言
	'============================================================================
	''' <summary>ﾃｰﾌﾞﾙｵﾌﾞｼﾞｪｸﾄ</summary>
	Public clsTbl As DataTable = Nothing

	''' <summary>レコードセットオブジェクト</summary>
	Public clsRdr As DataTableReader = Nothing

	''' <summary>ファイル終端フラグ</summary>
	Public blnEOF As Boolean = False

End Class

''' <summary>
''' Each instance carries the last error message and the command timeout, so the commands that
''' should use a timeout must go through the same instance that called connect.
''' </summary>
Public Class z0oleDb

    '============================================================================
    '   定数変数宣言
    '============================================================================
    Private Const LCS_MODULE As String = "z0oleDb"

    Private LVS_msg As String
    Private LVS_err As String
    ''' <summary>
    ''' -1 means no timeout was requested. openResultset and execute only override the command's own
    ''' timeout when this is 0 or more, so connect(db, s, 30) makes later commands use 30 seconds.
    ''' </summary>
    Private LVL_timeout As Integer = -1


    Private Sub lgetError(ByRef p_msg As String)
        p_msg = LVS_msg
    End Sub

    Private Sub lsetError(ByVal p_msg As String)
        LVS_msg = p_msg
    End Sub

    Private Sub lsetErrorLib(ByVal p_msg As String)
        LVS_msg = "<z0oleDb>" & vbCrLf & p_msg
    End Sub

    Private Sub lsetErrorException()
        ' Formats the current Err object, e.g. "<z0oleDb:SYSTEM>", a line break, then the
        ' provider's message. Successful calls do not clear it, so it stays until the next
        ' failure.
        LVS_msg = "<z0oleDb:SYSTEM>" & vbCrLf & Err.Description
    End Sub

    Public Function getLastError() As String
        getLastError = String.Empty
        ' The private getter fills the ByRef function result, so the text is whatever the latest
        ' failure stored, or Nothing if none has happened yet.
        call lgetError(getLastError)
    End Function

    Public Function connect(ByRef vpobj_db As z0oleDbConnection, _
                            ByVal connStr As String, _
                            Optional ByVal vplng_timeout As Integer = -1) _
                     As Boolean

        'エラーが発生した時はException処理に移動
        On Error GoTo ERR_CATCH

        'データベースパラメータ取得
        If vpobj_db Is Nothing Then

            ' A connection is only created and opened when the caller passes Nothing. An existing
            ' object is left as it is and the call still returns True without changing the
            ' timeout. The object reaches the caller's variable before Open runs, so after a
            ' failed Open that variable holds the unopened connection object.
            vpobj_db = New z0oleDbConnection
            vpobj_db.clsConn.ConnectionString = connStr
            vpobj_db.clsConn.Open()

            ' This is reached only after Open succeeds, because an exception jumps straight to
            ' ERR_CATCH.
            LVL_timeout = vplng_timeout

        End If
        connect = True

ERR_EXIT:
        'On Error goto で謳われているエラーを解除
        On Error GoTo 0
        Exit Function

        'Exception処理
ERR_CATCH:
        ' Resume clears the pending error and leaves through ERR_EXIT, so the function returns its
        ' default False; the other methods here use the same pattern.
        Call lsetErrorException()
        Resume ERR_EXIT

    End Function

    Public Sub disconnect(ByRef rpobj_db As z0oleDbConnection)
        '----------------------------------------------------------------------------
        '   初期処理
        '----------------------------------------------------------------------------
        If Not rpobj_db Is Nothing Then
            ' Close errors are swallowed so that the caller's reference is still set to Nothing,
            ' which makes a second disconnect call do nothing.
            Try
                rpobj_db.clsConn.Close()
                rpobj_db.clsConn = Nothing
            Catch ex As Exception
            End Try

            rpobj_db = Nothing
        End If
    End Sub

    Public Function openResultset(ByRef vpobj_db As z0oleDbConnection, _
                                  ByRef rpobj_rs As z0oleDbRecordSet, _
                                  ByVal vpstr_sql As String) _
                                  As Boolean
        Dim cmd As NpgsqlCommand
        Dim dap As NpgsqlDataAdapter

        '----------------------------------------------------------------------------
        '   初期処理
        '----------------------------------------------------------------------------
        'エラーが発生した時はException処理に移動
        On Error GoTo ERR_CATCH

        ' The record set reaches the caller before the query runs, so on failure the caller holds
        ' an object whose reader and table may be Nothing.
        rpobj_rs = New z0oleDbRecordSet

        'DataTable型テーブルに読み込む
        cmd = New NpgsqlCommand()
        cmd.Connection = vpobj_db.clsConn
        ' clsTran is Nothing unless tranBegin has stored a transaction; when one is stored, every
        ' command is tied to it.
        cmd.Transaction = vpobj_db.clsTran
        cmd.CommandText = vpstr_sql
        cmd.CommandType = CommandType.Text
        ' add st 2020/02/17
        If (LVL_timeout >= 0) Then
            cmd.CommandTimeout = LVL_timeout
        End If
        ' add ed 2020/02/17
        dap = New NpgsqlDataAdapter(cmd)

        rpobj_rs.clsTbl = New DataTable()
        ' Fill loads all rows into memory, so the command and adapter can be disposed at once and
        ' the rows stay readable while the connection runs other statements.
        dap.Fill(rpobj_rs.clsTbl)

        rpobj_rs.clsRdr = rpobj_rs.clsTbl.CreateDataReader()
        dap.Dispose()
        dap = Nothing
        cmd.Dispose()
        cmd = Nothing

        ' The reader is advanced once here, so the first row is current as soon as the set opens.
        ' Callers read values before calling moveNext, and an empty result sets blnEOF at once.
        If rpobj_rs.clsRdr.Read() = False Then
            rpobj_rs.blnEOF = True
        End If

        openResultset = True

ERR_EXIT:
        'On Error goto で謳われているエラーを解除
        On Error GoTo 0
        Exit Function

        'Exception処理
ERR_CATCH:
        Call lsetErrorException()
        Resume ERR_EXIT

    End Function

    Public Sub closeResultset(ByRef rpobj_rs As z0oleDbRecordSet)
        '----------------------------------------------------------------------------
        '   初期処理
        '----------------------------------------------------------------------------
        If Not rpobj_rs Is Nothing Then
            ' Expects a record set from a successful openResultset. The reader is closed before
            ' the table it reads from is disposed.
            rpobj_rs.clsRdr.Close()
            rpobj_rs.clsRdr = Nothing
            rpobj_rs.clsTbl.Dispose()
            rpobj_rs.clsTbl = Nothing
            rpobj_rs = Nothing
        End If
    End Sub

    Public Function execute(ByRef vpobj_db As z0oleDbConnection, _
                            ByVal vpstr_sql As String) As Boolean
        Dim cmd As NpgsqlCommand
        Dim lng As Long

        '初期処理
        'エラーが発生した時はException処理に移動
        On Error GoTo ERR_CATCH
        cmd = New NpgsqlCommand()
        cmd.Connection = vpobj_db.clsConn
        cmd.Transaction = vpobj_db.clsTran
        cmd.CommandText = vpstr_sql
        cmd.CommandType = CommandType.Text
        ' add st 2020/02/17
        If (LVL_timeout >= 0) Then
            cmd.CommandTimeout = LVL_timeout
        End If
        ' add ed 2020/02/17
        lng = cmd.ExecuteNonQuery()
        cmd.Dispose()
        cmd = Nothing
        execute = True

ERR_EXIT:
        'On Error goto で謳われているエラーを解除
        On Error GoTo 0
        Exit Function

        'Exception処理
ERR_CATCH:
        Call lsetErrorException()
        Resume ERR_EXIT

    End Function

    Public Function tranBegin(ByRef rpobj_db As z0oleDbConnection) As Boolean
        'エラーが発生した時はException処理に移動
        On Error GoTo ERR_CATCH
        ' The transaction is kept on the connection object, so execute and openResultset attach it
        ' to their commands until a later tranBegin replaces it.
        rpobj_db.clsTran = rpobj_db.clsConn.BeginTransaction()
        tranBegin = True

ERR_EXIT:
        'On Error goto で謳われているエラーを解除
        On Error GoTo 0
        Exit Function

        'Exception処理
ERR_CATCH:
        Call lsetErrorException()
        Resume ERR_EXIT

    End Function

    Public Function tranCommit(ByRef rpobj_db As z0oleDbConnection) As Boolean
        'エラーが発生した時はException処理に移動
        On Error GoTo ERR_CATCH
        ' With no transaction begun this does nothing and still returns True. The committed
        ' transaction object stays in clsTran afterward.
        If Not rpobj_db.clsTran Is Nothing Then
            rpobj_db.clsTran.Commit()
        End If
        tranCommit = True

ERR_EXIT:
        'On Error goto で謳われているエラーを解除
        On Error GoTo 0
        Exit Function

        'Exception処理
ERR_CATCH:
        Call lsetErrorException()
        Resume ERR_EXIT

    End Function

    Public Function tranRollback(ByRef rpobj_db As z0oleDbConnection) As Boolean
        'エラーが発生した時はException処理に移動
        On Error GoTo ERR_CATCH
        If Not rpobj_db.clsTran Is Nothing Then
            rpobj_db.clsTran.Rollback()
        End If
        tranRollback = True

ERR_EXIT:
        'On Error goto で謳われているエラーを解除
        On Error GoTo 0
        Exit Function

        'Exception処理
ERR_CATCH:
        Call lsetErrorException()
        Resume ERR_EXIT

    End Function

    Public Function getColCount(ByRef vpobj_rs As z0oleDbRecordSet) As Integer
        getColCount = vpobj_rs.clsRdr.FieldCount()
    End Function

    Public Function getColName(ByRef vpobj_rs As z0oleDbRecordSet, _
                               ByVal vplng_no As Integer) As String
        ' Column numbers start at 0, so getColName(rs, 0) gives the first column's name.
        getColName = vpobj_rs.clsRdr.GetName(vplng_no)
    End Function

    Public Function getStringValue(ByRef vpobj_rs As z0oleDbRecordSet, _
                                   ByVal vpstr_field As String) As String

        Dim lwkobj As Object

        '初期処理
        getStringValue = String.Empty

        'フィールドの値を取得する
        On Error Resume Next
        ' On Error Resume Next suppresses errors such as an unknown field name, and a database
        ' NULL leaves the empty string set above.
        lwkobj = vpobj_rs.clsRdr(vpstr_field)

        'フィールド値がNULLの場合の対応
        If Not IsDBNull(lwkobj) Then
            getStringValue = lwkobj
        End If
        On Error GoTo 0
    End Function

    Public Function getLongValue(ByRef vpobj_rs As z0oleDbRecordSet, _
                                 ByVal vpstr_field As String) As Integer
        Dim lwkobj As Object

        'フィールドの値を取得する
        On Error Resume Next
        lwkobj = vpobj_rs.clsRdr(vpstr_field)

        'フィールド値がNULLの場合の対応
        If Not IsDBNull(lwkobj) Then
            ' The value is converted implicitly to Integer. A NULL, or a conversion error skipped
            ' by Resume Next, leaves the function's default of 0; getDoubleValue behaves the same
            ' with Double.
            getLongValue = lwkobj
        End If
        On Error GoTo 0
    End Function

    Public Function getDoubleValue(ByRef vpobj_rs As z0oleDbRecordSet, _
                                   ByVal vpstr_field As String) As Double
        Dim lwkobj As Object

        'フィールドの値を取得する
        On Error Resume Next
        lwkobj = vpobj_rs.clsRdr(vpstr_field)

        'フィールド値がNULLの場合の対応
        If Not IsDBNull(lwkobj) Then
            getDoubleValue = lwkobj
        End If
        On Error GoTo 0
    End Function

    Public Function getByteaValue(ByRef vpobj_rs As z0oleDbRecordSet, _
                                  ByVal vpstr_field As String) As Byte()

        Dim lwkobj As Object

        '初期処理
        getByteaValue = Nothing

        'フィールドの値を取得する
        On Error Resume Next
        lwkobj = vpobj_rs.clsRdr(vpstr_field)

        'フィールド値がNULLの場合の対応
        If Not IsDBNull(lwkobj) Then
            ' A NULL or a failed read leaves Nothing, so callers must test for Nothing before
            ' using the array.
            getByteaValue = lwkobj
        End If
        On Error GoTo 0
    End Function

    Public Function isEOF(ByRef vpobj_rs As z0oleDbRecordSet) As Boolean
        isEOF = vpobj_rs.blnEOF
    End Function

    Public Function moveNext(ByRef vpobj_rs As z0oleDbRecordSet) As Boolean
        On Error Resume Next
        ' When Read returns False the end is marked. blnEOF is never reset, so a record set cannot
        ' be walked again.
        If vpobj_rs.clsRdr.Read() = False Then
            vpobj_rs.blnEOF = True
        End If
        ' Success is judged from Err.Number because Resume Next suppressed any exception.
        moveNext = (Err.Number = 0)
        If Not moveNext Then Call lsetErrorException()
        On Error GoTo 0
    End Function

End Class
