' Holds a z0oleDbRecordSet behind the Object-typed objRs property, so z0database can hand open
' result sets to callers and take them back for reading and closing.
Imports System.Data.OleDb
' ファイルID        :  @(#)z0dbResultset
'
Public Class z0dbResultset

    Private MobjRs As z0oleDbRecordSet

    Public Property objRs() As Object
        Get
            Return MobjRs
        End Get
        Set(ByVal value As Object)
            'ローカル格納
            Me.MobjRs = value
        End Set
    End Property

    Private Sub Class_Initialize_Renamed()

        ' クラスの生成


    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
        Return


    End Sub

    Private Sub Class_Terminate_Renamed()

        ' クラス消滅

    End Sub
End Class
