' Holds the settings and working objects for one report run. These are identifiers, the source,
' destination, data and command paths, writers for data and command output, lists of destination,
' data and command file names, and source and destination objects with their page names. It only
' stores values through properties, and the only logic is the growth of the three file-name lists.
' On finalization it erases those lists and drops its object references.
Imports System.IO

Friend Class z0repInfo
	'  PID   refF..
	'  SID
	'  ファイル名
	'  転送先パス
	'  転送元パス
	'  dat出力先
	'  LibreOffice ini パス
	'
	'    オブジェクト
	'    サブレポート定義ファイル始端
	'    定義ファイル終端
	'
	'    オブジェクト
	'    クエリ定義（sel/ins/upd）始端
	'    クエリ定義終端

	Private	MstrPID						As String
	Private	MstrSID						As String
	Private	MstrFilename				As String

	Private	MstrPathDst					As String
	Private	MstrPathSrc					As String
	Private	MstrPathDat					As String
	Private	MstrPathCmd					As String

	''' <summary>
	''' This class holds the writers but neither creates nor closes them, so whoever assigns them
	''' must close them.
	''' </summary>
	Private	MswFileDat					As StreamWriter
	Private	MswFileCmd					As StreamWriter
	Private	MlngDatCount				As Integer

	''' <summary>
	''' Each count records how many slots of its list have been added, and the indexed getters
	''' compare against it.
	''' </summary>
	Private	MintFilenameDstCnt			As Short
	Private	MstrFilenameDst()			As String
	Private	MstrFilenameSrc				As String
	Private	MintFilenameDatCnt			As Short
	Private	MstrFilenameDat()			As String
	Private	MintFilenameCmdCnt			As Short
	Private	MstrFilenameCmd()			As String

	''' <summary>
	''' Every instance is created with a z0xlsInfo, which can be replaced through udtApp.
	''' </summary>
	Private	MudtApp 					As New z0xlsInfo
	Private	MobjDst						As Object
	Private	MstrPageDst					As String
	Private	MobjSrc						As Object
	Private	MstrPageSrc					As String

	Private	MblnOpenDst				    As Boolean
	Private	MintRefMode				    As Short
	Private	MstrPrefixDst			    As String

	Private	MstrPrinterId				As String
	Private	MstrOutputFormat			As String   ' add 2018/06/14

	Private Sub Class_Initialize_Renamed()
	End Sub
	Public Sub New()
		MyBase.New ()
		Class_Initialize_Renamed()
	End Sub
	Private Sub Class_Terminate_Renamed()
		' This runs from Finalize, so the arrays and references are released only when the garbage
		' collector finalizes the object, not at a predictable point.
		Erase MstrFilenameDst
		Erase MstrFilenameDat
		Erase MstrFilenameCmd

		MudtApp					= Nothing
		MobjDst					= Nothing
		MobjSrc					= Nothing
	End Sub

	Protected Overrides Sub Finalize()
		Class_Terminate_Renamed()
		MyBase.Finalize()
	End Sub

	Public	Property strPID() As String
		Get
			strPID 				= MstrPID
		End Get
		Set
			 MstrPID			= value
		End Set
	End Property
	Public	Property strSID() As String
		Get
			strSID				= MstrSID
		End Get
		Set
			MstrSID				= value
		End Set
	End Property
	Public	Property strFilename() As String
		Get
			strFilename			= MstrFilename
		End Get
		Set
			MstrFilename		= value
		End Set
	End Property

	Public	Property strPathDst() As String
		Get
			strPathDst			= MstrPathDst
		End Get
		Set
			MstrPathDst			= value
		End Set
	End Property
	Public	Property strPathSrc() As String
		Get
			strPathSrc 			= MstrPathSrc
		End Get
		Set
			MstrPathSrc 		= value
		End Set
	End Property
	Public	Property strPathDat() As String
		Get
			strPathDat 			= MstrPathDat
		End Get
		Set
			MstrPathDat 		= value
		End Set
	End Property
	Public	Property strPathCmd() As String
		Get
			strPathCmd			= MstrPathCmd
		End Get
		Set
			MstrPathCmd			= value
		End Set
	End Property

	Public	Property swFileDat() As StreamWriter
		Get
			swFileDat			= MswFileDat
		End Get
		Set
			MswFileDat			= value
		End Set
	End Property
	Public	Property swFileCmd() As StreamWriter
		Get
			swFileCmd			= MswFileCmd
		End Get
		Set
			MswFileCmd			= value
		End Set
	End Property
	Public	Property lngDatCount() As Integer
		Get
			lngDatCount			= MlngDatCount
		End Get
		Set
			MlngDatCount		= value
		End Set
	End Property

	''' <summary>
	''' As the default property, obj(i) reads or writes destination file name i.
	''' </summary>
	Default Public	Property strFilenameDst(ByVal vpint_no As Short) As String
		Get
			' An index not yet assigned returns the empty string instead of raising, e.g. index 0
			' on a new object.
			if vpint_no < MintFilenameDstCnt Then
				strFilenameDst	= MstrFilenameDst(vpint_no)
			Else
				strFilenameDst	= string.Empty
			End if
		End Get
		Set
			' Writing a new index grows the array to index + 1 slots, keeps the old names and adds
			' one to the count. Setting indices 0, 1 and 2 in order leaves the count at 3. Writing
			' an index below the count only replaces that name.
			if vpint_no >= MintFilenameDstCnt Then
				ReDim Preserve MstrFilenameDst(vpint_no)
				MintFilenameDstCnt			= MintFilenameDstCnt + 1
			End if
			MstrFilenameDst(vpint_no) = value
		End Set
	End Property
	Public	Property strFilenameSrc() As String
		Get
			strFilenameSrc		= MstrFilenameSrc
		End Get
		Set
			MstrFilenameSrc		= value
		End Set
	End Property
	Public	Property strFilenameDat(ByVal vpint_no As Short) As String
		Get
		' The data and command file-name lists follow the same lookup and growth rules as
		' strFilenameDst.
		If vpint_no < MintFilenameDatCnt Then
			strFilenameDat		= MstrFilenameDat(vpint_no)
		Else
			strFilenameDat		= string.Empty
		End if
		End Get
		Set
		if vpint_no >= MintFilenameDatCnt Then
			ReDim Preserve MstrFilenameDat(vpint_no)
			MintFilenameDatCnt			= MintFilenameDatCnt + 1
		End if
		MstrFilenameDat(vpint_no) = Value
		End Set
	End Property
	Public	Property strFilenameCmd(ByVal vpint_no As Short) As String
		Get
		If vpint_no < MintFilenameCmdCnt Then
			strFilenameCmd		= MstrFilenameCmd(vpint_no)
		Else
			strFilenameCmd		= string.Empty
		End if
		End Get
		Set
		if vpint_no >= MintFilenameCmdCnt Then
			ReDim Preserve MstrFilenameCmd(vpint_no)
			MintFilenameCmdCnt			= MintFilenameCmdCnt + 1
		End if
		MstrFilenameCmd(vpint_no) = Value
		End Set
	End Property

	Public 	Property udtApp() As z0xlsInfo
		Get
			udtApp				= MudtApp
		End Get
		Set
			MudtApp				= value
		End Set
	End Property

	Public Property objDst() As Object
		Get
		objDst			= MobjDst
		End Get
		Set
		MobjDst			= value
		End Set
	End Property
	Public	Property strPageDst() As String
		Get
			strPageDst			= MstrPageDst
		End Get
		Set
			MstrPageDst			= value
		End Set
	End Property
	Public Property objSrc() As Object
		Get
			objSrc				= MobjSrc
		End Get
		Set
			MobjSrc				= value
		End Set
	End Property
	Public	Property strPageSrc() As String
		Get
			strPageSrc			= MstrPageSrc
		End Get
		Set
			MstrPageSrc			= value
		End Set
	End Property

	Public	Property blnOpenDst() As Boolean
		Get
			blnOpenDst			= MblnOpenDst
		End Get
		Set
			MblnOpenDst			= value
		End Set
	End Property

	Public	Property	intRefMode() As Short
		Get
			intRefMode			= MintRefMode
		End Get
		Set
			MintRefMode			= value
		End Set
	End Property

	Public	Property strPrefixDst() As String
		Get
			strPrefixDst		= MstrPrefixDst
		End Get
		Set
			MstrPrefixDst		= value
		End Set
	End Property

	Public	Property strPrinterId() As String
		Get
			strPrinterId			= MstrPrinterId
		End Get
		Set
			MstrPrinterId			= value
		End Set
	End Property

	Public	Property strOutputFormat() As String   ' add 2018/06/14
		Get
			strOutputFormat			= MstrOutputFormat
		End Get
		Set
			MstrOutputFormat			= value
		End Set
	End Property
End Class
