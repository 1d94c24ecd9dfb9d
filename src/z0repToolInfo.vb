' Holds the settings for one command: the command text, a parameter count and the parameters
' themselves. The parameters are typed Object, so any value can be stored there. The count is a
' separate property, and nothing here keeps it in step with the parameters.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Friend Class z0repToolInfo
	
	'コマンド
	Private lvstr_command As String '  as string
	Public Property strCommand() As String
		Get
			strCommand = lvstr_command
		End Get
		Set(ByVal Value As String)
			lvstr_command = Value
		End Set
	End Property
	
	'パラメータの数
	Private lvlng_paramcount As Integer '  as long
	Public Property lngParamCount() As Integer
		Get
			lngParamCount = lvlng_paramcount
		End Get
		Set(ByVal Value As Integer)
			lvlng_paramcount = Value
		End Set
	End Property
	
	'パラメータ
	Private lvstr_params As Object '  as variant
	Public Property strParams() As Object
		Get
			strParams = lvstr_params
		End Get
		Set(ByVal Value As Object)
			lvstr_params = Value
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
