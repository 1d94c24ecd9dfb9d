' Groups a loop key with a set of break keys and their count. clsBreaks is typed Object, so any
' value is accepted without a type check. lngBreakCount is stored on its own and is not derived
' from clsBreaks.
Option Strict Off
Option Explicit On
Friend Class z0repToolLoopInfo
	
	'ループキー
	Private lvstr_rskey As String '  as string
	Public Property strRskey() As String
		Get
			strRskey = lvstr_rskey
		End Get
		Set(ByVal Value As String)
			lvstr_rskey = Value
		End Set
	End Property
	
	'ブレイクキーの数
	Private lvlng_breakcount As Integer '  as long
	Public Property lngBreakCount() As Integer
		Get
			lngBreakCount = lvlng_breakcount
		End Get
		Set(ByVal Value As Integer)
			lvlng_breakcount = Value
		End Set
	End Property
	
	'キーセット
	Private lvcls_breaks As Object '  as z0repToolKeyInfo
	Public Property clsBreaks() As Object
		Get
			clsBreaks = lvcls_breaks
		End Get
		Set(ByVal Value As Object)
			lvcls_breaks = Value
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
