''' <summary>
''' Appends lines to Shift_JIS text files, each prefixed with a timestamp and a comma, first
''' creating any missing directory and ignoring a failure there. debug reads the debuglogfile entry
''' of the config section through z0property and writes only when that entry is non-empty.
''' </summary>
Public Class z0logger

	Public Shared Sub output(ByVal strFilename As String, ByVal strLine As String)
		Try
			Dim dirname As String = System.IO.Path.GetDirectoryName(strFilename)
			If Not System.IO.Directory.Exists(dirname) Then
				System.IO.Directory.CreateDirectory(dirname)
			End If
		Catch ex As Exception
			'プロセス起動済の場合がある
		End Try

		Dim sjisEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("shift_jis")
		System.IO.File.AppendAllText(strFilename, Format(Now(), "yyyy/MM/dd HH:mm:ss") & "," & strLine & ControlChars.CrLf, sjisEnc)
	End Sub

	Public Shared Sub debug(ByVal strLine As String)
		Dim cls_prop As z0property
		Dim lstr_work As String = String.Empty

		cls_prop = New z0property

		'デバッグログファイル名をプロパティファイルから参照する
		With cls_prop
			Call .getString("config", "debuglogfile", lstr_work, "", True)
		End With
		If String.Empty.Equals(lstr_work) = False Then
			Call output(lstr_work, strLine)
		End If
	End Sub

End Class
