''' <summary>
''' Hands out the database objects that the script commands dbuse and dbselect work with.
''' </summary>
Friend Class z1daoFactory

	'機能：データベースオブジェクトを生成する
	Public Shared Function getDao() As z0database
		getDao = New z0database
	End Function

	'機能：検索結果オブジェクトを生成する
	Public Shared Function getDbResultset() As z0dbResultset
		getDbResultset = New z0dbResultset
	End Function

End Class
