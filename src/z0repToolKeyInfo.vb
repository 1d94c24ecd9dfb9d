' Holds the key settings for one break-processing entry: an ID, two single key strings, a key
' count with the keys held as Object, and begin and end section strings. Each property only stores
' and returns its own field. Setting one never updates another, so lngKeyCount must be kept in
' step with strKeys by whoever fills them.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Friend Class z0repToolKeyInfo
	
	'回帳ID(TBL内容を特定するためのキー)
	Private lvstr_id As String 'as string
	Public Property strId() As String
		Get
			strId = lvstr_id
		End Get
		Set(ByVal Value As String)
			lvstr_id = Value
		End Set
	End Property
	
	'キー（ブレイク処理で使用）
	Private lvstr_newkey As String '  as string
	Public Property strNewKey() As String
		Get
			strNewKey = lvstr_newkey
		End Get
		Set(ByVal Value As String)
			lvstr_newkey = Value
		End Set
	End Property
	
	'参照用キー
	Private lvstr_nowkey As String '  as string
	Public Property strNowKey() As String
		Get
			strNowKey = lvstr_nowkey
		End Get
		Set(ByVal Value As String)
			lvstr_nowkey = Value
		End Set
	End Property
	
	'キーの数
	Private lvlng_keycount As Integer '  as long
	Public Property lngKeyCount() As Integer
		Get
			lngKeyCount = lvlng_keycount
		End Get
		Set(ByVal Value As Integer)
			lvlng_keycount = Value
		End Set
	End Property
	
	'キー
	Private lvstr_keys As Object '  as variant
	Public Property strKeys() As Object
		Get
			strKeys = lvstr_keys
		End Get
		Set(ByVal Value As Object)
			lvstr_keys = Value
		End Set
	End Property
	
	'コマンド名
	Private lvstr_secbegin As String '  as string
	Public Property strSecbegin() As String
		Get
			strSecbegin = lvstr_secbegin
		End Get
		Set(ByVal Value As String)
			lvstr_secbegin = Value
		End Set
	End Property
	
	'コマンド名
	Private lvstr_secend As String '  as string
	Public Property strSecend() As String
		Get
			strSecend = lvstr_secend
		End Get
		Set(ByVal Value As String)
			lvstr_secend = Value
		End Set
	End Property
	
	
	Private Sub Class_Initialize_Renamed()
	End Sub
	Public Sub New()
		Class_Initialize_Renamed()
	End Sub
	Private Sub Class_Terminate_Renamed()
	End Sub
End Class
