' Holds two empty ArrayLists and a Hashtable, created with each instance as public fields that
' callers fill directly.
Option Strict Off
Option Explicit On
Public Class z0xlsInfo
	
	Public fsList As New System.Collections.ArrayList
	Public outputList As New System.Collections.ArrayList
	Public srcMap As New System.Collections.Hashtable

	Private Sub Class_Initialize_Renamed()
	End Sub
	Public Sub New()
		Class_Initialize_Renamed()
	End Sub
	Private Sub Class_Terminate_Renamed()
	End Sub
End Class
