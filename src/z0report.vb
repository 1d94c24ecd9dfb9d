Imports System.IO
Imports System.Text

Class z0report

    '==============================================================================
    ' 定数宣言
    '==============================================================================
    Private Const MC_CMDDELIMITER As String = Chr(8)

    ' コマンド名定義
    Private Const MC_CMD_NEWPAGE As String = "NEWPAGE"
    ''' <summary>
    ''' Each of these names is written as the first field by a putCmd writer and matched by
    ''' ldispatchCmd after UCase, so they must stay upper case and distinct; renaming one changes
    ''' the command file format that already-written files use.
    ''' </summary>
    Private Const MC_CMD_PAGENAME As String = "PAGENAME"
    Private Const MC_CMD_IMPORT As String = "IMPORT"
    Private Const MC_CMD_SETSRC As String = "SETSRC"
    Private Const MC_CMD_SETFIRSTPAGENUMBER As String = "SETFIRSTPAGENUMBER"
    Private Const MC_CMD_SETVALUE As String = "SETVALUE"
    Private Const MC_CMD_SETFORMULA As String = "SETFORMULA"
    Private Const MC_CMD_SETBORDER As String = "SETBORDER"
    Private Const MC_CMD_SETHEADER As String = "SETHEADER"
    Private Const MC_CMD_SETFOOTER As String = "SETFOOTER"
    Private Const MC_CMD_VPAGEBREAK As String = "VPAGEBREAK"
    Private Const MC_CMD_HPAGEBREAK As String = "HPAGEBREAK"
    Private Const MC_CMD_FORMATNORMAL As String = "FORMATNORMAL"
    Private Const MC_CMD_FORMATSPECIAL As String = "FORMATSPECIAL"
    Private Const MC_CMD_FORMATSPECIALROW As String = "FORMATSPECIALROW"
    Private Const MC_CMD_FORMATSPECIALCOL As String = "FORMATSPECIALCOL"
    Private Const MC_CMD_SETCELLSFIT As String = "SETCELLSFIT"
    Private Const MC_CMD_SETDSTPREFIX As String = "SETDSTPREFIX"
    Private Const MC_CMD_MERGECELLS As String = "MERGECELLS"
    Private Const MC_CMD_SETBGCOLOR As String = "SETBGCOLOR"
    Private Const MC_CMD_ADDIMAGE As String = "ADDIMAGE"
    Private Const MC_CMD_SHOWIMAGE As String = "SHOWIMAGE"
    Private Const MC_CMD_ADDOLE As String = "ADDOLE"
    Private Const MC_CMD_SUPERFONT As String = "SUPERFONT"
    Private Const MC_CMD_SETSHEETPREFIX As String = "SETSHEETPREFIX"

    '==============================================================================
    ' ローカル変数
    '==============================================================================

    ' オブジェクト作成
    Private MclsStr As New z0string
    ''' <summary>
    ''' Every workbook operation goes through this object, and each call passes rPudtRpt.udtApp so
    ''' the application state lives in the report record rather than here.
    ''' </summary>
    Private MclsApp As New z0xls
    ''' <summary>
    ''' Used both for the config section read by initReport and, with an explicit file name, for the
    ''' per-report definition file read by getDefString and getDefRange.
    ''' </summary>
    Private MclsIni As New z0property

    ''' <summary>
    ''' Set only by initReport, defaulting to "xls" when the config value is empty; lgetFilenameSrc
    ''' and lgetFilenameDst append it, so template and output share one extension.
    ''' </summary>
    Private MstrFileExt As String       ' ファイル拡張子
    ''' <summary>
    ''' Read from the rptsize config key and only passed on to sShow when a preview is displayed.
    ''' </summary>
    Private MstrFileSize As String       ' ファイルサイズ

    ''' <summary>
    ''' Holds only the most recent message from ErrAction; each new error overwrites it and success
    ''' never clears it, so getLastError can return a message from an earlier call.
    ''' </summary>
    Private MstrLastError As String  ' エラー発生時の内容


    ''' <summary>
    ''' 指定された拡張子に対して関連付けられている実行ファイルのパスを調べる
    ''' </summary>
    ''' <param name="lpFile">関連付け実行ファイルを調べたいファイルのパス</param>
    ''' <param name="lpDirectory">lpFileが相対パスの場合、このパスが起点となる</param>
    ''' <param name="lpResult">関連付けられた実行ファイルが格納される</param>
    ''' <returns>成功すれば、32より大きい値を返す</returns>
    <System.Runtime.InteropServices.DllImport("shell32.dll")> _
    Private Shared Function FindExecutable( _
        ByVal lpFile As String, _
        ByVal lpDirectory As String, _
        ByVal lpResult As StringBuilder _
    ) As Integer
    End Function

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
    End Sub

    ''''''''''''''''''''''''''''''''''''''
    'エラー処理
    Private Sub ErrAction(ByRef rPudtRpt As z0repInfo, vPstrFuncName As String)
        ' Shared error sink for the On Error handlers: each method jumps to its label e, calls
        ' this with its own name, then resumes at ex so the method returns its default False.
        Dim lstrMsg As String

        ' Err.Description is read here, before anything else runs, so it still describes the error
        ' that triggered the handler; for example an unknown command gives
        ' "ERROR,z0report.ldispatchCmd,未定義のコマンド[FOO]".
        lstrMsg = "ERROR,z0report." & vPstrFuncName & "," & Err.Description
        z0logger.debug(lstrMsg)

        MstrLastError = lstrMsg

    End Sub


    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：出力ファイルのパスを得る関数
    ' パラメータ：
    '       なし
    ' 戻り値：ファイルパス
    '============================================================================
    Private Function lgetFilenameDst(ByRef rPudtRpt As z0repInfo, vPlngDatNo As Integer) As String
        ' Output names are built from the zero-based data set index plus one, zero-padded to eight
        ' digits; with strPrefixDst "INV", strPID "R01", strSID "X" and index 0 the result is
        ' strPathDst & "INV_R01_X_00000001.xls". No separator is inserted after strPathDst, so
        ' that path must already end with one.
        If rPudtRpt.strPrefixDst <> "" Then
            lgetFilenameDst = rPudtRpt.strPathDst & rPudtRpt.strPrefixDst & "_" & _
                        rPudtRpt.strPID & "_" & rPudtRpt.strSID & "_" & _
                        Format(1 + vPlngDatNo, "00000000") & "." & MstrFileExt
        Else
            lgetFilenameDst = rPudtRpt.strPathDst & rPudtRpt.strPID & "_" & rPudtRpt.strSID & "_" & _
                        Format(1 + vPlngDatNo, "00000000") & "." & MstrFileExt
        End If
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：ソースファイルのパスを得る関数
    ' パラメータ：
    '       なし
    ' 戻り値：ファイルパス
    '============================================================================
    Private Function lgetFilenameSrc(ByRef rPudtRpt As z0repInfo) As String
        ' The template is looked up as strPID plus the configured extension in the source folder,
        ' so one template exists per report id and is shared by all data sets of a run.
        lgetFilenameSrc = rPudtRpt.strPathSrc & rPudtRpt.strPID & "." & MstrFileExt
    End Function

    '================================
    ' 定義ファイルのパスを得る
    '================================
    Private Function lgetFilenameDef(ByRef rPudtRpt As z0repInfo) As String
        ' The definition file sits next to the template with the same report id and a fixed .def
        ' extension, and is read as sections and keys through MclsIni.
        lgetFilenameDef = rPudtRpt.strPathSrc & rPudtRpt.strPID & ".def"
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：ダウンロードファイルのパスを得る関数
    ' パラメータ：
    '       なし
    ' 戻り値：ファイルパス
    '============================================================================
    Private Function lgetFilenameDat(ByRef rPudtRpt As z0repInfo, vPlngDatNo As Integer) As String
        ' Data files use the same numbering as the output names, so data set 0 of report "R01"
        ' with SID "X" is strPathDat & "R01_X_00000001.csv"; lcmdImport later reads it back
        ' through strFilenameDat.
        lgetFilenameDat = rPudtRpt.strPathDat & rPudtRpt.strPID & "_" & rPudtRpt.strSID & "_" & Format(1 + vPlngDatNo, "00000000") & ".csv"
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：コマンドファイルのパスを得る関数
    ' パラメータ：
    '       なし
    ' 戻り値：ファイルパス
    '============================================================================
    Private Function lgetFilenameCmd(ByRef rPudtRpt As z0repInfo, vPlngDatNo As Integer) As String
        ' Command files share the data file's stem with a .txt extension, so each data file has
        ' exactly one command file written alongside it by openDat.
        lgetFilenameCmd = rPudtRpt.strPathCmd & rPudtRpt.strPID & "_" & rPudtRpt.strSID & "_" & Format(1 + vPlngDatNo, "00000000") & ".txt"
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：EXCELを生成する関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdInitApp(ByRef rPudtRpt As z0repInfo) As Boolean
        ' The result starts False and becomes True only after every step succeeds; a step
        ' returning False jumps straight to ex, while a raised error goes to e, is logged, and
        ' also ends at ex.
        lcmdInitApp = False
        On Error GoTo e
        If Not MclsApp.sInit(rPudtRpt.udtApp) Then GoTo ex
        ' The reference style (A1 or R1C1, from the rptrefmode config key) is applied to the
        ' application here and again on each newly created destination workbook in lcmdNewPage.
        If Not MclsApp.sReferenceStyle(rPudtRpt.udtApp, rPudtRpt.intRefMode) Then GoTo ex
        ' 正常終了
        lcmdInitApp = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdInitApp")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：EXCELを表示する関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdShowApp(ByRef rPudtRpt As z0repInfo) As Boolean
        lcmdShowApp = False
        On Error GoTo e
        ' MstrFileSize and the output format are handed to sShow unchanged; this runs only from
        ' doPreview when the output is not PDF.
        If Not MclsApp.sShow(rPudtRpt.udtApp, MstrFileSize, rPudtRpt.strOutputFormat) Then GoTo ex

        ' 正常終了
        lcmdShowApp = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdShowApp")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：EXCELを廃棄する関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Sub lcmdTermApp(ByRef rPudtRpt As z0repInfo, Optional vPblnQuit As Boolean = True)
        On Error GoTo e
        ' vPblnQuit defaults to True for printing, while doPreview passes False; errors here are
        ' logged but the Sub has no result, so callers cannot detect a failed shutdown.
        MclsApp.sTerm(rPudtRpt.udtApp, vPblnQuit)

        ' 正常終了
ex:
        On Error GoTo 0
        Exit Sub
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdTermApp")
        Resume ex
    End Sub


    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：ソースファイルを開く関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdOpenSrc(ByRef rPudtRpt As z0repInfo) As Boolean
        Dim objTemp As Object = Nothing

        lcmdOpenSrc = False
        On Error GoTo e
        ' The source path is stored on the record before opening so it is available even if
        ' sOpenFile fails.
        rPudtRpt.strFilenameSrc = lgetFilenameSrc(rPudtRpt)
        If Not MclsApp.sOpenFile(rPudtRpt.udtApp, objTemp, rPudtRpt.strFilenameSrc) Then GoTo ex
        ' The workbook comes back through a local Object and is stored only after a successful
        ' open, so objSrc stays unchanged when the open fails.
        rPudtRpt.objSrc = objTemp
        ' 正常終了
        lcmdOpenSrc = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdOpenSrc")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：ソースファイルを閉じる関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Sub lcmdCloseSrc(ByRef rPudtRpt As z0repInfo)
        On Error GoTo e
        ' The source workbook stays open for the whole replay because FORMAT commands copy formats
        ' from it; it is closed once per run, after all data sets.
        MclsApp.sCloseFile(rPudtRpt.udtApp, rPudtRpt.objSrc)
        ' Clearing the reference lets a second close, as done by the failure cleanup in doPrint,
        ' hand Nothing to sCloseFile instead of a closed workbook.
        rPudtRpt.objSrc = Nothing
        ' 正常終了
ex:
        On Error GoTo 0
        Exit Sub
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdCloseSrc")
        Resume ex
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：出力ファイルを準備する関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdInitDst(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer) As Boolean
        lcmdInitDst = False
        On Error GoTo e
        ' No workbook is open yet, so the first NEWPAGE creates it from the template.
        rPudtRpt.objDst = Nothing
        rPudtRpt.blnOpenDst = False
        ' 正常終了
        lcmdInitDst = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdInitDst")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：出力ファイルを保存する関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdSaveDst(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer) As Boolean
        lcmdSaveDst = False
        On Error GoTo e
        ' Named after the replay, so a prefix set by a replayed SETDSTPREFIX is part of the name.
        rPudtRpt.strFilenameDst(vPlngPageNo) = lgetFilenameDst(rPudtRpt, vPlngPageNo)
        ' The save goes through MclsApp with the record's current destination workbook; a failure
        ' skips the PDF export and leaves the result False.
        If Not MclsApp.sSaveFile(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt(vPlngPageNo)) Then GoTo ex
        ' PDFの場合は、lcmdShowPdfが開く名前で出力する
        If "pdf".Equals(rPudtRpt.strOutputFormat) Then
            ' The PDF name is the output name with ".xlsx" replaced by ".pdf"; names with another
            ' extension are passed on unchanged, and lcmdShowPdf applies the same replacement so
            ' both refer to one file.
            If Not MclsApp.sExportPdf(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt(vPlngPageNo).Replace(".xlsx", ".pdf")) Then GoTo ex
        End If
        ' 正常終了
        lcmdSaveDst = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdSaveDst")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：出力ファイルをプリントする関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdPrintDst(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer) As Boolean
        lcmdPrintDst = False
        On Error GoTo e
        ' A printer id set through setPrinterId selects sPrintFileWithPrinterId; an empty id
        ' prints through sPrintFile instead.
        If rPudtRpt.strPrinterId <> "" Then
            If Not MclsApp.sPrintFileWithPrinterId(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPrinterId) Then GoTo ex
        Else
            If Not MclsApp.sPrintFile(rPudtRpt.udtApp, rPudtRpt.objDst) Then GoTo ex
        End If

        ' 正常終了
        lcmdPrintDst = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdPrintDst")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：出力ファイルを閉じる関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Sub lcmdCloseDst(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer)
        On Error GoTo e
        MclsApp.sCloseFile(rPudtRpt.udtApp, rPudtRpt.objDst)
        rPudtRpt.objDst = Nothing
        ' Clearing blnOpenDst means the next data set's NEWPAGE starts a new workbook instead of
        ' adding a sheet to the closed one.
        rPudtRpt.blnOpenDst = False
        ' 正常終了
ex:
        On Error GoTo 0
        Exit Sub
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdCloseDst")
        Resume ex
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：出力ファイルに頁を追加する関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdNewPage(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' 使用した変数を解放するため、Object(オブジェクト)型を使用する
        Dim objTemp As Object = Nothing
        Dim strPageDstBak As String

        lcmdNewPage = False
        On Error GoTo e
        ' The previous destination sheet name is kept so sCopyPage can be given both the old and
        ' the new sheet name.
        strPageDstBak = rPudtRpt.strPageDst
        ' The new sheet name is the data set index plus one, converted to text, so data set 0
        ' writes to sheet "1" and data set 2 to sheet "3"; every later command on this data set
        ' targets that name.
        rPudtRpt.strPageDst = 1 + vPlngPageNo
        ' The template sheet named by the command also becomes the format source for later FORMAT
        ' commands until SETSRC or another NEWPAGE changes it.
        rPudtRpt.strPageSrc = rPstrParam(1)
        ' ワークブックが開かれている場合
        If rPudtRpt.blnOpenDst Then
            ' ページをコピーする
            If Not MclsApp.sCopyPage(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, strPageDstBak, rPudtRpt.objSrc, rPudtRpt.strPageSrc) Then GoTo ex
        Else
            ' With no destination open yet, the template sheet is copied into a new workbook,
            ' which then becomes objDst and is marked open.
            If Not MclsApp.sCopyPageNewFile(rPudtRpt.udtApp, objTemp, rPudtRpt.strPageDst, rPudtRpt.objSrc, rPudtRpt.strPageSrc) Then GoTo ex
            rPudtRpt.objDst = objTemp
            rPudtRpt.blnOpenDst = True
            ' The new workbook gets the same reference style as the application, so later formulas
            ' and positions follow the configured mode.
            If Not MclsApp.sReferenceStyle(rPudtRpt.udtApp, rPudtRpt.intRefMode) Then GoTo ex
        End If

        ' 正常終了
        lcmdNewPage = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdNewPage")
        Resume ex
    End Function


    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：データ設定／取得関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdImport(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim lngPosRow As Integer
        Dim lngPosCol As Integer

        lcmdImport = False
        On Error GoTo e
        ' Val turns text such as "5" into 5 and non-numeric text into 0, so a malformed position
        ' reaches sImport as row or column 0 rather than raising here.
        lngPosRow = Val(rPstrParam(1))
        lngPosCol = Val(rPstrParam(2))

        ' The data file of the current data set, named by openDat, is loaded into the current
        ' destination sheet starting at the given row and column.
        If Not MclsApp.sImport(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPosRow, lngPosCol, rPudtRpt.strFilenameDat(vPlngPageNo)) Then GoTo ex
        lcmdImport = True
        ' 正常終了
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdImport")
        Resume ex
    End Function


    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：シート名設定
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdPageName(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim strPrefixSheet As String

        ' エラートラップ設定
        lcmdPageName = False
        On Error GoTo e
        ' The new sheet name is the command's prefix followed by the current sheet name; prefix
        ' "Sales" on sheet "2" gives "Sales2".
        strPrefixSheet = rPstrParam(1) & rPudtRpt.strPageDst
        Dim strPageDstBak = rPudtRpt.strPageDst
        ' strPageDst is updated before the rename, so later commands address the renamed sheet;
        ' the old name is handed to sPageName to find the sheet.
        rPudtRpt.strPageDst = strPrefixSheet
        If Not MclsApp.sPageName(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, strPageDstBak) Then GoTo ex
        ' 正常終了
        lcmdPageName = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdPageName")
        Resume ex
    End Function


    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：ソースページ設定
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdSetSrc(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' エラートラップ設定
        On Error GoTo e


        ' Only the record changes here; no workbook call is made, and the new source sheet takes
        ' effect in the next FORMAT command.
        rPudtRpt.strPageSrc = rPstrParam(1)
        ' 正常終了
        lcmdSetSrc = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdSetFirstPageNumber")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：開始ページ番号設定
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdSetFirstPageNumber(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim lngFirstPageNo As Integer

        ' エラートラップ設定
        lcmdSetFirstPageNumber = False
        On Error GoTo e

        ' FirstPageNumber取得
        lngFirstPageNo = CInt(Val(rPstrParam(1)))

        ' CInt(Val(...)) turns "3" into 3 and non-numeric text into 0 before the first page number
        ' is set on the current destination sheet.
        If Not MclsApp.sSetFirstPageNumber(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngFirstPageNo) Then GoTo ex

        ' 正常終了
        lcmdSetFirstPageNumber = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdSetFirstPageNumber")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：データ設定／取得関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdSetValue(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim lngPosRow As Integer
        Dim lngPosCol As Integer
        Dim strValue As String

        lcmdSetValue = False
        On Error GoTo e
        lngPosRow = Val(rPstrParam(1))
        lngPosCol = Val(rPstrParam(2))
        strValue = rPstrParam(3)

        ' The value is passed on as text exactly as it was written to the command file; any
        ' conversion to a number or date happens inside sSetValue.
        If Not MclsApp.sSetValue(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPosRow, lngPosCol, strValue) Then GoTo ex
        lcmdSetValue = True

        ' 正常終了
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdSetValue")
        Resume ex
    End Function

    ''' <summary>
    ''' 画像ファイルをエクセルシートに張付
    ''' </summary>
    ''' <param name="rPudtRpt"></param>
    ''' <param name="vPlngPageNo"></param>
    ''' <param name="rPstrParam"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function lcmdAddImage(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' エラートラップ設定
        lcmdAddImage = False
        On Error GoTo e

        ' パラメータの変数
        Dim lngPosRow As Integer = Val(rPstrParam(1))
        ' Fields 1 and 2 are the anchor cell, 3 and 4 the offsets, 5 and 6 the size, and 7 the
        ' image path, matching the order written by putCmdAddImage.
        Dim lngPosCol As Integer = Val(rPstrParam(2))
        Dim dbl_add_x As Double = Val(rPstrParam(3))
        Dim dbl_add_y As Double = Val(rPstrParam(4))
        Dim dbl_size_x As Double = Val(rPstrParam(5))
        Dim dbl_size_y As Double = Val(rPstrParam(6))
        Dim str_ImageFilename As String = rPstrParam(7)

        ' 画像追加
        If Not MclsApp.sAddImage(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPosRow, lngPosCol, dbl_add_x, dbl_add_y, dbl_size_x, dbl_size_y, str_ImageFilename) Then GoTo ex

        ' 正常終了
        lcmdAddImage = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdAddImage")
        Resume ex
    End Function

    ''' <summary>
    ''' 画像の表示／非表示を切り替える
    ''' </summary>
    ''' <param name="rPudtRpt"></param>
    ''' <param name="vPlngPageNo"></param>
    ''' <param name="rPstrParam"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function lcmdShowImage(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' エラートラップ設定
        lcmdShowImage = False
        On Error GoTo e

        ' パラメータの変数
        Dim image_id As String = rPstrParam(1)
        ' Only the exact text "1" shows the image; "0", "true", an empty field or any other value
        ' hides it.
        Dim flg_show As String = rPstrParam(2)

        ' 画像表示
        If Not MclsApp.sShowImage(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, image_id, "1".Equals(flg_show)) Then GoTo ex

        ' 正常終了
        lcmdShowImage = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdShowImage")
        Resume ex
    End Function


    ''' <summary>
    ''' OLEファイルをエクセルシートに張付
    ''' </summary>
    ''' <param name="rPudtRpt"></param>
    ''' <param name="vPlngPageNo"></param>
    ''' <param name="rPstrParam"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function lcmdAddOle(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' エラートラップ設定
        lcmdAddOle = False
        On Error GoTo e

        ' パラメータの変数
        Dim lngPosRow As Integer = Val(rPstrParam(1))
        Dim lngPosCol As Integer = Val(rPstrParam(2))
        Dim dbl_add_x As Double = Val(rPstrParam(3))
        Dim dbl_add_y As Double = Val(rPstrParam(4))
        Dim dbl_size_x As Double = Val(rPstrParam(5))
        Dim dbl_size_y As Double = Val(rPstrParam(6))
        Dim str_ImageFilename As String = rPstrParam(7)
        Dim strDst As String

        ' An empty path or a file that does not exist skips the OLE step entirely and the command
        ' still reports success.
        If Not String.IsNullOrEmpty(str_ImageFilename) AndAlso (IO.File.Exists(str_ImageFilename)) Then
            ' The copy is named with the report id and SID in front of the original file name, so
            ' "c:\in\a.xlsx" for "R01" and SID "X" becomes strPathDat & "R01_X_a.xlsx".
            strDst = rPudtRpt.strPathDat & rPudtRpt.strPID & "_" & rPudtRpt.strSID & "_" & Path.GetFileName(str_ImageFilename)
            ' Overwrite is True, so a second ADDOLE of the same file in one run replaces the
            ' earlier copy instead of raising.
            IO.File.Copy(str_ImageFilename, strDst, True)
            ' OLE追加
            If Not MclsApp.sAddOleObject(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPosRow, lngPosCol, dbl_add_x, dbl_add_y, dbl_size_x, dbl_size_y, strDst) Then GoTo ex
        End If

        ' 正常終了
        lcmdAddOle = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdAddOle")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：フォーミュラー設定
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdSetFormula(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim lngPosRow As Integer
        Dim lngPosCol As Integer
        Dim strValue As String

        lcmdSetFormula = False
        On Error GoTo e
        lngPosRow = Val(rPstrParam(1))
        lngPosCol = Val(rPstrParam(2))
        strValue = rPstrParam(3)

        ' The formula text is passed unchanged, so it must already be written in the reference
        ' style set on the workbook.
        If Not MclsApp.sSetFormula(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPosRow, lngPosCol, strValue) Then GoTo ex
        lcmdSetFormula = True

        ' 正常終了
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "lcmdSetFormula")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：SuperFont設定
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdSuperFont(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim lngPosRow As Integer
        Dim lngPosCol As Integer
        Dim strValue As String

        lcmdSuperFont = False
        On Error GoTo e
        lngPosRow = Val(rPstrParam(1))
        lngPosCol = Val(rPstrParam(2))
        strValue = rPstrParam(3)

        ' Row and column select one cell of the current destination sheet; the third field is
        ' handed to sSuperFont as text.
        If Not MclsApp.sSuperFont(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPosRow, lngPosCol, strValue) Then GoTo ex
        lcmdSuperFont = True

        ' 正常終了
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "lcmdSuperFont")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：セル幅自動調整
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdCellsFit(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean

        lcmdCellsFit = False
        On Error GoTo e

        ' Only the current destination sheet is passed; the command's parameters are not read,
        ' matching putCmdCellsFit, which writes no fields after the name.
        If Not MclsApp.sSetCellsFit(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst) Then GoTo ex
        lcmdCellsFit = True

        ' 正常終了
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "lcmdSetFormula")
        Resume ex
    End Function
    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：描画枠線設定関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdSetBorder(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim lngStartRow, lngStartCol, lngEndRow, lngEndCol As Integer
        Dim strLines As String
        Dim lngLineStyle, lngWeight, lngColorIndex As Integer

        lcmdSetBorder = False
        On Error GoTo e
        lngStartRow = Val(rPstrParam(1))
        lngStartCol = Val(rPstrParam(2))
        lngEndRow = Val(rPstrParam(3))
        lngEndCol = Val(rPstrParam(4))
        strLines = rPstrParam(5)
        lngLineStyle = Val(rPstrParam(6))
        lngWeight = Val(rPstrParam(7))
        lngColorIndex = Val(rPstrParam(8))

        ' The corners are read as numbers while the line selection in field 5 stays text; style,
        ' weight and color index are numeric and default to 0 when the field is not numeric.
        If Not MclsApp.sSetBorder(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngStartRow, lngStartCol, lngEndRow, lngEndCol, strLines, lngLineStyle, lngWeight, lngColorIndex) Then GoTo ex
        lcmdSetBorder = True

        ' 正常終了
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdSetBorder")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：Headerを設定する関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdSetHeader(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim lngPos As Integer
        Dim strValue As String

        lcmdSetHeader = False
        On Error GoTo e
        lngPos = Val(rPstrParam(1))
        strValue = rPstrParam(2)

        ' The position number chooses the header section and the text is passed unchanged; the
        ' footer handler below follows the same field layout.
        If Not MclsApp.sSetHeader(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPos, strValue) Then GoTo ex
        lcmdSetHeader = True

        ' 正常終了
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdSetHeader")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：Footerを設定する関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdSetFooter(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim lngPos As Integer
        Dim strValue As String

        lcmdSetFooter = False
        On Error GoTo e
        lngPos = Val(rPstrParam(1))
        strValue = rPstrParam(2)

        If Not MclsApp.sSetFooter(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPos, strValue) Then GoTo ex
        lcmdSetFooter = True

        ' 正常終了
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdSetFooter")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：垂直の改ページを設定する関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdVPageBreak(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim lngPosCol As Integer

        lcmdVPageBreak = False
        On Error GoTo e
        lngPosCol = Val(rPstrParam(1))

        ' The break is set before the given column of the current destination sheet; the
        ' horizontal version below takes a row in the same position.
        If Not MclsApp.sVPageBreak(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPosCol) Then GoTo ex
        lcmdVPageBreak = True

        ' 正常終了
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdVPageBreak")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：水平の改ページを設定する関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdHPageBreak(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim lngPosRow As Integer

        lcmdHPageBreak = False
        On Error GoTo e
        lngPosRow = Val(rPstrParam(1))

        If Not MclsApp.sHPageBreak(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPosRow) Then GoTo ex
        lcmdHPageBreak = True

        ' 正常終了
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdHPageBreak")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdFormatNormal(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim lngHedStartRow, lngHedEndRow, lngMeiStartRow, lngMeiEndRow, lngLineCount, lngHedSize, lngMeiSize, lngPageNum As Integer
        Dim lngSrcStartRow, lngSrcEndRow As Integer
        Dim i As Integer

        lcmdFormatNormal = False
        On Error GoTo e
        lngHedStartRow = Val(rPstrParam(1))
        lngHedEndRow = Val(rPstrParam(2))
        lngMeiStartRow = Val(rPstrParam(3))
        lngMeiEndRow = Val(rPstrParam(4))
        ' Header and detail sizes are inclusive row counts; header rows 1 to 3 and detail rows 4
        ' to 13 give sizes 3 and 10.
        lngHedSize = lngHedEndRow - lngHedStartRow + 1
        lngMeiSize = lngMeiEndRow - lngMeiStartRow + 1
        ' The number of lines already on the current destination sheet, normally filled by an
        ' earlier IMPORT, decides how many detail blocks are formatted.
        lngLineCount = MclsApp.sGetLineCount(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst)
        ' Rounds the rows below the header up to whole blocks; with 25 lines, header 3 and detail
        ' 10, Int((25 - 3 + 9) / 10) = Int(3.1) = 3 blocks. With 3 lines or fewer the result is 0
        ' and no breaks are added.
        lngPageNum = Int((lngLineCount - lngHedSize + (lngMeiSize - 1)) / lngMeiSize)
        ' Destination rows start right after the header counted from row 1, whatever
        ' lngHedStartRow is, so the first block starts at row 4 when the header size is 3.
        lngSrcStartRow = lngHedSize + 1
        ' With 3 blocks of 10 below a 3-row header the formatted range ends at 3 + 3 * 10 = 33, so
        ' the destination range is rows 4 to 33.
        lngSrcEndRow = lngHedSize + lngPageNum * lngMeiSize

        ' The template's detail rows are copied onto the whole destination range; sCopyFormatRow
        ' receives the full range, so any repetition of the 10 template rows over 30 destination
        ' rows happens inside it.
        If Not MclsApp.sCopyFormatRow(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngSrcStartRow, lngSrcEndRow, rPudtRpt.objSrc, rPudtRpt.strPageSrc, lngMeiStartRow, lngMeiEndRow) Then GoTo ex

        If lngPageNum > 1 Then
            For i = 1 To lngPageNum - 1
                ' A break is placed before the first row of each block after the first; for header
                ' 3 and detail 10 the breaks fall at rows 14 and 24, so each printed page holds
                ' one block.
                If Not MclsApp.sHPageBreak(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngHedSize + lngMeiSize * i + 1) Then GoTo ex
            Next
        End If

        lcmdFormatNormal = True

        ' 正常終了
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdFormatNormal")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdFormatSpecial(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim lngDstStartRow, lngDstEndRow, lngSrcStartRow, lngSrcEndRow As Integer
        Dim lngDstStartCol, lngDstEndCol, lngSrcStartCol, lngSrcEndCol As Integer

        lcmdFormatSpecial = False
        On Error GoTo e
        lngDstStartRow = Val(rPstrParam(1))
        lngDstStartCol = Val(rPstrParam(2))
        lngDstEndRow = Val(rPstrParam(3))
        lngDstEndCol = Val(rPstrParam(4))
        lngSrcStartRow = Val(rPstrParam(5))
        lngSrcStartCol = Val(rPstrParam(6))
        lngSrcEndRow = Val(rPstrParam(7))
        lngSrcEndCol = Val(rPstrParam(8))

        ' Copies formats from a rectangle of the current template sheet to a rectangle of the
        ' destination sheet; fields 1 to 4 are the destination corners and fields 5 to 8 the
        ' source corners.
        If Not MclsApp.sCopyFormat(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngDstStartRow, lngDstStartCol, lngDstEndRow, lngDstEndCol, rPudtRpt.objSrc, rPudtRpt.strPageSrc, lngSrcStartRow, lngSrcStartCol, lngSrcEndRow, lngSrcEndCol) Then GoTo ex

        lcmdFormatSpecial = True

        ' 正常終了
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdFormatSpecial")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdFormatSpecialRow(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim lngDstStartRow, lngDstEndRow, lngSrcStartRow, lngSrcEndRow As Integer

        lcmdFormatSpecialRow = False
        On Error GoTo e
        lngDstStartRow = Val(rPstrParam(1))
        lngDstEndRow = Val(rPstrParam(2))
        lngSrcStartRow = Val(rPstrParam(3))
        lngSrcEndRow = Val(rPstrParam(4))

        ' Same copy as FORMATNORMAL's core step but with explicit row ranges and no page breaks,
        ' so the caller decides every row.
        If Not MclsApp.sCopyFormatRow(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngDstStartRow, lngDstEndRow, rPudtRpt.objSrc, rPudtRpt.strPageSrc, lngSrcStartRow, lngSrcEndRow) Then GoTo ex

        lcmdFormatSpecialRow = True

        ' 正常終了
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdFormatSpecialRow")
        Resume ex
    End Function
    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdMergeCells(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim lngStartRow, lngMergeRowSize As Integer
        Dim lngStartCol, lngMergeColSize As Integer

        lcmdMergeCells = False
        On Error GoTo e
        lngStartRow = Val(rPstrParam(1))
        lngStartCol = Val(rPstrParam(2))
        lngMergeRowSize = Val(rPstrParam(3))
        lngMergeColSize = Val(rPstrParam(4))

        ' Fields 3 and 4 are sizes, not end positions: start 2,3 with sizes 2,4 describes a block
        ' two rows by four columns, as sMergeCells interprets them.
        If Not MclsApp.sMergeCells(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngStartRow, lngStartCol, lngMergeRowSize, lngMergeColSize) Then GoTo ex
        lcmdMergeCells = True

        ' 正常終了
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdMergeCells")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdFormatSpecialCol(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim lngDstStartCol, lngDstEndCol, lngSrcStartCol, lngSrcEndCol As Integer

        lcmdFormatSpecialCol = False
        On Error GoTo e
        lngDstStartCol = Val(rPstrParam(1))
        lngDstEndCol = Val(rPstrParam(2))
        lngSrcStartCol = Val(rPstrParam(3))
        lngSrcEndCol = Val(rPstrParam(4))

        ' Column counterpart of FORMATSPECIALROW, copying formats of whole template columns onto
        ' destination columns.
        If Not MclsApp.sCopyFormatCol(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngDstStartCol, lngDstEndCol, rPudtRpt.objSrc, rPudtRpt.strPageSrc, lngSrcStartCol, lngSrcEndCol) Then GoTo ex

        lcmdFormatSpecialCol = True

        ' 正常終了
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "CmdFormatSpecialCol")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：出力ファイル接頭辞設定
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdSetDstPrefix(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        ' エラートラップ設定
        On Error GoTo e
        ' The prefix is only stored; it takes effect when lcmdSaveDst names the output, and it
        ' stays on the record for later data sets of the same run until another SETDSTPREFIX
        ' changes it.
        rPudtRpt.strPrefixDst = rPstrParam(1)
        ' 正常終了
        lcmdSetDstPrefix = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "lcmdSetDstPrefix")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：一つのコマンドを発行する関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function ldispatchCmd(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim blnResult As Boolean

        ldispatchCmd = False
        On Error GoTo e

        ' UCase makes command names case-insensitive, so "newpage" and "NEWPAGE" reach the same
        ' handler; only field 0 is used for routing and every handler gets the whole array.
        Select Case UCase(rPstrParam(0))
            Case MC_CMD_NEWPAGE : blnResult = lcmdNewPage(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_PAGENAME : blnResult = lcmdPageName(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_IMPORT : blnResult = lcmdImport(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETSRC : blnResult = lcmdSetSrc(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETFIRSTPAGENUMBER : blnResult = lcmdSetFirstPageNumber(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETVALUE : blnResult = lcmdSetValue(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETFORMULA : blnResult = lcmdSetFormula(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETBORDER : blnResult = lcmdSetBorder(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETHEADER : blnResult = lcmdSetHeader(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETFOOTER : blnResult = lcmdSetFooter(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_VPAGEBREAK : blnResult = lcmdVPageBreak(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_HPAGEBREAK : blnResult = lcmdHPageBreak(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_FORMATNORMAL : blnResult = lcmdFormatNormal(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_FORMATSPECIAL : blnResult = lcmdFormatSpecial(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_FORMATSPECIALROW : blnResult = lcmdFormatSpecialRow(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_FORMATSPECIALCOL : blnResult = lcmdFormatSpecialCol(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETCELLSFIT : blnResult = lcmdCellsFit(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETDSTPREFIX : blnResult = lcmdSetDstPrefix(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_MERGECELLS : blnResult = lcmdMergeCells(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETBGCOLOR : blnResult = lcmdSetBgcolor(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_ADDIMAGE : blnResult = lcmdAddImage(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SHOWIMAGE : blnResult = lcmdShowImage(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_ADDOLE : blnResult = lcmdAddOle(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SUPERFONT : blnResult = lcmdSuperFont(rPudtRpt, vPlngPageNo, rPstrParam)
            Case MC_CMD_SETSHEETPREFIX : blnResult = lcmdSetSheetPrefix(rPudtRpt, vPlngPageNo, rPstrParam)
            ' An unknown command is raised as an error, which the handler at e logs with the
            ' command name, so the command loop stops at that line and returns False.
            Case Else : Err.Raise(65535, "z0report.ldispatchCmd", "未定義のコマンド[" & rPstrParam(0) & "]")
        End Select

        ' blnResult starts False, so a handler that fails also ends the replay of this command
        ' file.
        If Not blnResult Then GoTo ex

        ' 終了
        ldispatchCmd = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "ldispatchCmd")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：コマンドファイルを実行する関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcommandLoop(ByRef rPudtRpt As z0repInfo, rPlngPageNo As Integer) As Boolean
        ' コマンドファイルをオープン
        Dim swCmdReader As StreamReader
        Dim strLine As String
        Dim strParamArray() As String = Nothing

        lcommandLoop = False
        On Error GoTo e
        ' The command file is read as UTF-8, the encoding openDat writes it with; closeDat must
        ' already have closed the writer, or buffered lines would be missing from the file.
        swCmdReader = New StreamReader(rPudtRpt.strFilenameCmd(rPlngPageNo), System.Text.Encoding.UTF8)

        ' Peek returns -1 at end of file, so the loop reads every line until the end unless a
        ' blank line or a failed command stops it earlier.
        Do While swCmdReader.Peek >= 0
            strLine = swCmdReader.ReadLine()
            ' The first empty or whitespace-only line ends the replay, and any lines after it are
            ' ignored.
            If Trim(strLine) = "" Then Exit Do

            ' 1データ行を得る
            MclsStr.split_Renamed(strLine, MC_CMDDELIMITER, strParamArray)
            ' Fields are logged joined by commas so each replayed command can be traced in the
            ' debug log together with the report id.
            z0logger.debug(rPudtRpt.strPID & ",lcommandLoop:" & String.Join(",", strParamArray))

            ' The first failing command stops the loop and the whole replay reports False;
            ' commands already applied stay in the open workbook.
            If Not ldispatchCmd(rPudtRpt, rPlngPageNo, strParamArray) Then GoTo ex
        Loop

        ' Close
        swCmdReader.Close()
        swCmdReader = Nothing

        lcommandLoop = True
ex:
        On Error GoTo 0
        ' A failed command leaves the reader open until here.
        If Not swCmdReader Is Nothing Then swCmdReader.Close()
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "lcommandLoop")
        Resume ex
    End Function

    ''' <summary>
    ''' Must run before any other public call: it fills the record with the report id, a new SID,
    ''' folders, reference mode and file state, and sets the extension used by every file name.
    ''' </summary>
    Public Function initReport(ByRef rPudtRpt As z0repInfo, vPstrPid As String) As Boolean
        Dim strWork As String = String.Empty

        initReport = False
        On Error GoTo e


        rPudtRpt.strPID = vPstrPid
        ' The SID is the current time to the second, so all files of one run share it and a later
        ' run with the same report id gets new names.
        rPudtRpt.strSID = Format(Now, "yyyyMMddHHmmss")

        ' -----------------------------------------------------------------------------------
        ' キー文字列を取得
        ' -----------------------------------------------------------------------------------
        ' 出力パス
        If MclsIni.getString("config", "rptpath", strWork) = False Then GoTo ex
        ' Any missing required key stops initialisation with False and leaves the later fields
        ' unset.
        rPudtRpt.strPathDst = strWork

        ' ソースパス
        If MclsIni.getString("config", "rptsrcpath", strWork) = False Then GoTo ex
        rPudtRpt.strPathSrc = strWork

        ' データパス
        If MclsIni.getString("config", "rptworkpath", strWork) = False Then GoTo ex
        rPudtRpt.strPathDat = strWork

        ' コマンドパス
        If MclsIni.getString("config", "rptworkpath", strWork) = False Then GoTo ex
        ' Data and command files are both read from the rptworkpath key, so they always land in
        ' the same folder.
        rPudtRpt.strPathCmd = strWork

        ' 参照型(A1 or R1C1)
        If MclsIni.getString("config", "rptrefmode", strWork, "", False) = False Then GoTo ex
        ' Val turns the configured text into a number, so an empty or non-numeric rptrefmode gives
        ' 0.
        rPudtRpt.intRefMode = Val(strWork)

        ' ファイル拡張子の取得
        If MclsIni.getString("config", "rptfileext", strWork, "", False) = False Then GoTo ex
        ' An empty extension falls back to "xls", so template, output and PDF names are built with
        ' ".xls" unless the config says otherwise.
        If String.IsNullOrEmpty(strWork) Then
            strWork = "xls"
        End If
        MstrFileExt = strWork
        ' ファイルサイズの取得
        If MclsIni.getString("config", "rptsize", strWork, "", False) = False Then GoTo ex
        MstrFileSize = strWork

        ' ファイル状態の初期化
        rPudtRpt.swFileDat = Nothing
        ' Nothing marks "no writer open", which closeDat checks.
        rPudtRpt.swFileCmd = Nothing
        ' Resetting the count means data sets opened before a repeated initReport are no longer
        ' replayed.
        rPudtRpt.lngDatCount = 0

        ' 終了
        initReport = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "initReport")
        Resume ex
    End Function

    Public Sub termReport(ByRef rPudtRpt As z0repInfo)
        On Error GoTo e

ex:
        On Error GoTo 0
        Exit Sub
e:  ' エラー処理
        ErrAction(rPudtRpt, "termReport")
        Resume ex
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' ユーザーパス
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Public Function setDstPath(ByRef rPudtRpt As z0repInfo, vPstrPath As String) As Boolean
        ' エラートラップ設定
        On Error GoTo e
        ' Replaces the output folder read by initReport; like that value it must end with a path
        ' separator because lgetFilenameDst appends names directly.
        rPudtRpt.strPathDst = vPstrPath

        ' 正常終了
        setDstPath = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "setDstPath")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：プリンタid設定
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Public Function setPrinterId(ByRef rPudtRpt As z0repInfo, vPstrPrinterId As String) As Boolean
        ' エラートラップ設定
        On Error GoTo e
        ' Stored only; lcmdPrintDst reads it for every data set printed afterwards, and an empty
        ' id falls back to the default print call.
        rPudtRpt.strPrinterId = vPstrPrinterId

        ' 正常終了
        setPrinterId = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "setPrinterId")
        Resume ex
    End Function

    Public Function getDefString(ByRef rPudtRpt As z0repInfo, vPstrSec As String, vPstrKey As String, ByRef rPstrValue As String) As Boolean
        Dim strFilename As String

        ' 初期化
        getDefString = False
        On Error GoTo e
        ' The definition file name depends on strPathSrc and strPID, so initReport must have run
        ' first.
        strFilename = lgetFilenameDef(rPudtRpt)

        ' On a missing key the call returns False and rPstrValue keeps whatever getString left in
        ' it.
        If MclsIni.getString(vPstrSec, vPstrKey, rPstrValue, strFilename) = False Then GoTo ex
        getDefString = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "getDefString")
        Resume ex
    End Function

    Public Function getDefRange(ByRef rPudtRpt As z0repInfo, vPstrSec As String, vPstrKey As String, ByRef rPlngStartRow As Integer, ByRef rPlngStartCol As Integer, ByRef rPlngEndRow As Integer, ByRef rPlngEndCol As Integer) As Boolean
        Dim strFilename As String
        Dim strValue As String = String.Empty
        Dim strParamArray() As String = Nothing

        ' 初期化
        getDefRange = False
        On Error GoTo e
        strFilename = lgetFilenameDef(rPudtRpt)

        ' The value is expected as "startRow,startCol,endRow,endCol"; "3,1,10,5" yields rows 3 to
        ' 10 and columns 1 to 5.
        If MclsIni.getString(vPstrSec, vPstrKey, strValue, strFilename) = False Then GoTo ex
        MclsStr.split_Renamed(strValue, ",", strParamArray)

        ' Fewer than four fields make one of these index reads raise, so the call returns False
        ' with only the earlier outputs filled in.
        rPlngStartRow = Val(strParamArray(0))
        rPlngStartCol = Val(strParamArray(1))
        rPlngEndRow = Val(strParamArray(2))
        rPlngEndCol = Val(strParamArray(3))

        getDefRange = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "getDefRange")
        Resume ex
    End Function

    ''' <summary>
    ''' Starts the next data set: it takes lngDatCount as the zero-based index, records both file
    ''' names under that index, opens a writer on each, and only then increments the count, so the
    ''' replay loops cover exactly the sets that opened fully.
    ''' </summary>
    Public Function openDat(ByRef rPudtRpt As z0repInfo) As Boolean
        Dim lngFileNo As Integer

        openDat = False
        On Error GoTo e

        ' ************************
        ' ファイルのオープン
        ' ************************
        lngFileNo = rPudtRpt.lngDatCount

        ' ファイル名を決める
        rPudtRpt.strFilenameDat(lngFileNo) = lgetFilenameDat(rPudtRpt, lngFileNo)
        ' Both names are stored by index so the replay can find the command file and IMPORT can
        ' find the matching data file later, after these writers are gone.
        rPudtRpt.strFilenameCmd(lngFileNo) = lgetFilenameCmd(rPudtRpt, lngFileNo)

        ' データファイルのオープン
        ' An existing file is truncated. The data file is Shift-JIS (code page 932), which sImport
        ' reads, not UTF-8 like the command file.
        rPudtRpt.swFileDat = New StreamWriter(rPudtRpt.strFilenameDat(lngFileNo), False, System.Text.Encoding.GetEncoding(932))

        ' コマンドファイルのオープン
        rPudtRpt.swFileCmd = New StreamWriter(rPudtRpt.strFilenameCmd(lngFileNo), False, System.Text.Encoding.UTF8)

        ' オープンしたファイル数を記録
        rPudtRpt.lngDatCount = rPudtRpt.lngDatCount + 1

        ' 正常終了
        openDat = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "openDat")
        Resume ex
    End Function

    Public Sub closeDat(ByRef rPudtRpt As z0repInfo)
        On Error GoTo e
        ' Close file.
        If rPudtRpt.swFileDat IsNot Nothing Then
            ' Each writer is closed only if present and then cleared, so calling closeDat twice,
            ' or after a failed openDat, does not raise.
            rPudtRpt.swFileDat.Close()
            rPudtRpt.swFileDat = Nothing
        End If
        ' Close file.
        If rPudtRpt.swFileCmd IsNot Nothing Then
            rPudtRpt.swFileCmd.Close()
            rPudtRpt.swFileCmd = Nothing
        End If
ex:
        On Error GoTo 0
        Exit Sub
e:  ' エラー処理
        ErrAction(rPudtRpt, "closeDat")
        Resume ex
    End Sub

    Public Function putDatLine(ByRef rPudtRpt As z0repInfo, vPstrLine As String) As Boolean
        putDatLine = False
        On Error GoTo e
        ' An empty or Nothing line is written as a single comma, so the data file never receives a
        ' blank line; the comma reads as a row of two empty fields.
        If String.IsNullOrEmpty(vPstrLine) Then
            vPstrLine = ","
        End If
        ' Requires an open data writer from openDat; if swFileDat is Nothing the call raises, is
        ' logged, and returns False.
        rPudtRpt.swFileDat.WriteLine(vPstrLine)
        putDatLine = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putDatLine")
        Resume ex
    End Function

    Public Function putDatLineArray(ByRef rPudtRpt As z0repInfo, ByRef vPstrLines() As String) As Boolean
        Dim i As Integer

        putDatLineArray = False
        On Error GoTo e
        ' Writes every element from LBound to UBound in order, one per line, without the
        ' empty-line replacement that putDatLine applies.
        For i = LBound(vPstrLines) To UBound(vPstrLines)
            rPudtRpt.swFileDat.WriteLine(vPstrLines(i))
        Next
        putDatLineArray = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putDatLineArray")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：コマンドファイルに1行書き込む関数
    ' パラメータ：
    '       sw：書込先, sValue：書き込む行
    ' 戻り値：なし
    '============================================================================
    Private Sub cmdPrintLine(sw As StreamWriter, sValue As String)
        ' Single point where command lines are written; with no open command writer the exception
        ' propagates to the calling putCmd method's handler, which logs it and returns False.
        sw.WriteLine(sValue)
    End Sub


    ''' <summary>
    ''' Appends a NEWPAGE line naming the template sheet; during replay it switches the destination
    ''' to a sheet named after the data set index and creates the workbook if none is open.
    ''' </summary>
    Public Function putCmdNewPage(ByRef rPudtRpt As z0repInfo, vPstrPage As String) As Boolean
        Dim strValue As String

        putCmdNewPage = False
        On Error GoTo e
        strValue = MC_CMD_NEWPAGE
        ' The template sheet name is appended as field 1, which lcmdNewPage reads as the new
        ' source sheet.
        strValue = strValue & MC_CMDDELIMITER & vPstrPage

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdNewPage = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdNewPage")
        Resume ex
    End Function

    Public Function putCmdPageName(ByRef rPudtRpt As z0repInfo, vPstrPage As String) As Boolean
        Dim strValue As String

        putCmdPageName = False
        On Error GoTo e
        strValue = MC_CMD_PAGENAME
        strValue = strValue & MC_CMDDELIMITER & vPstrPage

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdPageName = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdPageName")
        Resume ex
    End Function

    Public Function putCmdImport(ByRef rPudtRpt As z0repInfo, vPlngPosRow As Integer, vPlngPosCol As Integer) As Boolean
        Dim strValue As String

        putCmdImport = False
        On Error GoTo e
        strValue = MC_CMD_IMPORT
        ' Integers are appended as their default text, such as "12", which Val turns back into
        ' numbers in lcmdImport.
        strValue = strValue & MC_CMDDELIMITER & vPlngPosRow
        strValue = strValue & MC_CMDDELIMITER & vPlngPosCol

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdImport = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdImport")
        Resume ex
    End Function

    Public Function putCmdSetSrc(ByRef rPudtRpt As z0repInfo, vPstrPage As String) As Boolean
        Dim strValue As String

        putCmdSetSrc = False
        On Error GoTo e
        strValue = MC_CMD_SETSRC
        strValue = strValue & MC_CMDDELIMITER & vPstrPage

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdSetSrc = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdSetSrc")
        Resume ex
    End Function

    Public Function putCmdSetFirstPageNumber(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer) As Boolean
        Dim strValue As String

        putCmdSetFirstPageNumber = False
        On Error GoTo e
        strValue = MC_CMD_SETFIRSTPAGENUMBER
        strValue = strValue & MC_CMDDELIMITER & vPlngPageNo

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdSetFirstPageNumber = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdSetFirstPageNumber")
        Resume ex
    End Function

    Public Function putCmdSetValue(ByRef rPudtRpt As z0repInfo, vPlngPosRow As Integer, vPlngPosCol As Integer, vPstrValue As String) As Boolean
        Dim strValue As String

        putCmdSetValue = False
        On Error GoTo e
        strValue = MC_CMD_SETVALUE
        strValue = strValue & MC_CMDDELIMITER & vPlngPosRow
        strValue = strValue & MC_CMDDELIMITER & vPlngPosCol
        strValue = strValue & MC_CMDDELIMITER & vPstrValue

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdSetValue = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdSetValue")
        Resume ex
    End Function
    ''' <summary>
    ''' The command is SETBGCOLOR with row, column and color text in fields 1 to 3, the layout
    ''' lcmdSetBgcolor reads.
    ''' </summary>
    Public Function putCmdSetcellBgcolor(ByRef rPudtRpt As z0repInfo, vPlngPosRow As Integer, vPlngPosCol As Integer, vPstrValue As String) As Boolean
        Dim strValue As String

        putCmdSetcellBgcolor = False
        On Error GoTo e
        strValue = MC_CMD_SETBGCOLOR
        strValue = strValue & MC_CMDDELIMITER & vPlngPosRow
        strValue = strValue & MC_CMDDELIMITER & vPlngPosCol
        strValue = strValue & MC_CMDDELIMITER & vPstrValue

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdSetcellBgcolor = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdSetcellBgcolor")
        Resume ex
    End Function

    ''''''''''''''''''''''''''''''''''''
    ' 数式書込
    Public Function putCmdSetFormula(ByRef rPudtRpt As z0repInfo, vPlngPosRow As Integer, vPlngPosCol As Integer, vPstrValue As String) As Boolean
        Dim strValue As String

        putCmdSetFormula = False
        On Error GoTo e
        strValue = MC_CMD_SETFORMULA
        strValue = strValue & MC_CMDDELIMITER & vPlngPosRow
        strValue = strValue & MC_CMDDELIMITER & vPlngPosCol
        strValue = strValue & MC_CMDDELIMITER & vPstrValue

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdSetFormula = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdSetFormula")
        Resume ex
    End Function


    Public Function putCmdSuperFont(ByRef rPudtRpt As z0repInfo, vPlngPosRow As Integer, vPlngPosCol As Integer, vPstrValue As String) As Boolean
        Dim strValue As String

        putCmdSuperFont = False
        On Error GoTo e
        strValue = MC_CMD_SUPERFONT
        strValue = strValue & MC_CMDDELIMITER & vPlngPosRow
        strValue = strValue & MC_CMDDELIMITER & vPlngPosCol
        strValue = strValue & MC_CMDDELIMITER & vPstrValue

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdSuperFont = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdSuperFont")
        Resume ex
    End Function

    Public Function putCmdCellsFit(ByRef rPudtRpt As z0repInfo) As Boolean
        Dim strValue As String

        putCmdCellsFit = False
        On Error GoTo e
        strValue = MC_CMD_SETCELLSFIT
        ' A trailing delimiter is written even though no fields follow, so the line splits into
        ' the name and one empty field, which lcmdCellsFit never reads.
        strValue = strValue & MC_CMDDELIMITER

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdCellsFit = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdCellsFit")
        Resume ex
    End Function

    ''' <summary>
    ''' Writes the eight border fields in the order lcmdSetBorder reads them: the four corners, the
    ''' line selection, line style, weight and color index.
    ''' </summary>
    Public Function putCmdSetBorder(ByRef rPudtRpt As z0repInfo, vPlngStartRow As Integer, vPlngStartCol As Integer, vPlngEndRow As Integer, vPlngEndCol As Integer, vPstrLines As String, vPlngLineStyle As Integer, vPlngWeight As Integer, vPlngColorIndex As Integer) As Boolean
        Dim strValue As String

        putCmdSetBorder = False
        On Error GoTo e
        strValue = MC_CMD_SETBORDER
        strValue = strValue & MC_CMDDELIMITER & vPlngStartRow
        strValue = strValue & MC_CMDDELIMITER & vPlngStartCol
        strValue = strValue & MC_CMDDELIMITER & vPlngEndRow
        strValue = strValue & MC_CMDDELIMITER & vPlngEndCol
        strValue = strValue & MC_CMDDELIMITER & vPstrLines
        strValue = strValue & MC_CMDDELIMITER & vPlngLineStyle
        strValue = strValue & MC_CMDDELIMITER & vPlngWeight
        strValue = strValue & MC_CMDDELIMITER & vPlngColorIndex

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdSetBorder = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdSetBorder")
        Resume ex
    End Function

    Public Function putCmdSetHeader(ByRef rPudtRpt As z0repInfo, vPlngPos As Integer, vPstrValue As String) As Boolean
        Dim strValue As String

        putCmdSetHeader = False
        On Error GoTo e
        strValue = MC_CMD_SETHEADER
        strValue = strValue & MC_CMDDELIMITER & vPlngPos
        strValue = strValue & MC_CMDDELIMITER & vPstrValue

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdSetHeader = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdSetHeader")
        Resume ex
    End Function

    Public Function putCmdSetFooter(ByRef rPudtRpt As z0repInfo, vPlngPos As Integer, vPstrValue As String) As Boolean
        Dim strValue As String

        putCmdSetFooter = False
        On Error GoTo e
        strValue = MC_CMD_SETFOOTER
        strValue = strValue & MC_CMDDELIMITER & vPlngPos
        strValue = strValue & MC_CMDDELIMITER & vPstrValue

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdSetFooter = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdSetFooter")
        Resume ex
    End Function

    Public Function putCmdVPageBreak(ByRef rPudtRpt As z0repInfo, vPlngPosCol As Integer) As Boolean
        Dim strValue As String

        putCmdVPageBreak = False
        On Error GoTo e
        strValue = MC_CMD_VPAGEBREAK
        strValue = strValue & MC_CMDDELIMITER & vPlngPosCol

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdVPageBreak = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdVPageBreak")
        Resume ex
    End Function

    Public Function putCmdHPageBreak(ByRef rPudtRpt As z0repInfo, vPlngPosRow As Integer) As Boolean
        Dim strValue As String

        putCmdHPageBreak = False
        On Error GoTo e
        strValue = MC_CMD_HPAGEBREAK
        strValue = strValue & MC_CMDDELIMITER & vPlngPosRow

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdHPageBreak = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdHPageBreak")
        Resume ex
    End Function

    ''' <summary>
    ''' Writes the header and detail row ranges of the template that FORMATNORMAL uses to size and
    ''' repeat the detail blocks on replay.
    ''' </summary>
    Public Function putCmdFormatNormal(ByRef rPudtRpt As z0repInfo, vPlngHedStartRow As Integer, vPlngHedEndRow As Integer, vPlngMeiStartRow As Integer, vPlngMeiEndRow As Integer) As Boolean
        Dim strValue As String

        putCmdFormatNormal = False
        On Error GoTo e
        strValue = MC_CMD_FORMATNORMAL
        strValue = strValue & MC_CMDDELIMITER & vPlngHedStartRow
        strValue = strValue & MC_CMDDELIMITER & vPlngHedEndRow
        strValue = strValue & MC_CMDDELIMITER & vPlngMeiStartRow
        strValue = strValue & MC_CMDDELIMITER & vPlngMeiEndRow

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdFormatNormal = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdFormatNormal")
        Resume ex
    End Function

    ''' <summary>
    ''' Destination corners come first and source corners last, matching the reads in
    ''' lcmdFormatSpecial.
    ''' </summary>
    Public Function putCmdFormatSpecial(ByRef rPudtRpt As z0repInfo, vPlngDstStartRow As Integer, vPlngDstStartCol As Integer, vPlngDstEndRow As Integer, vPlngDstEndCol As Integer, vPlngSrcStartRow As Integer, vPlngSrcStartCol As Integer, vPlngSrcEndRow As Integer, vPlngSrcEndCol As Integer) As Boolean
        Dim strValue As String

        putCmdFormatSpecial = False
        On Error GoTo e
        strValue = MC_CMD_FORMATSPECIAL
        strValue = strValue & MC_CMDDELIMITER & vPlngDstStartRow
        strValue = strValue & MC_CMDDELIMITER & vPlngDstStartCol
        strValue = strValue & MC_CMDDELIMITER & vPlngDstEndRow
        strValue = strValue & MC_CMDDELIMITER & vPlngDstEndCol
        strValue = strValue & MC_CMDDELIMITER & vPlngSrcStartRow
        strValue = strValue & MC_CMDDELIMITER & vPlngSrcStartCol
        strValue = strValue & MC_CMDDELIMITER & vPlngSrcEndRow
        strValue = strValue & MC_CMDDELIMITER & vPlngSrcEndCol

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdFormatSpecial = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdFormatSpecial")
        Resume ex
    End Function

    Public Function putCmdFormatSpecialRow(ByRef rPudtRpt As z0repInfo, vPlngDstStartRow As Integer, vPlngDstEndRow As Integer, vPlngSrcStartRow As Integer, vPlngSrcEndRow As Integer) As Boolean
        Dim strValue As String

        putCmdFormatSpecialRow = False
        On Error GoTo e
        strValue = MC_CMD_FORMATSPECIALROW
        strValue = strValue & MC_CMDDELIMITER & vPlngDstStartRow
        strValue = strValue & MC_CMDDELIMITER & vPlngDstEndRow
        strValue = strValue & MC_CMDDELIMITER & vPlngSrcStartRow
        strValue = strValue & MC_CMDDELIMITER & vPlngSrcEndRow

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdFormatSpecialRow = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdFormatSpecialRow")
        Resume ex
    End Function

    Public Function putCmdMergeCells(ByRef rPudtRpt As z0repInfo, vPlngStartRow As Integer, vPlngStartCol As Integer, vPlngMergeRowSize As Integer, vPlngMergeColSize As Integer) As Boolean
        Dim strValue As String

        putCmdMergeCells = False
        On Error GoTo e
        strValue = MC_CMD_MERGECELLS
        strValue = strValue & MC_CMDDELIMITER & vPlngStartRow
        strValue = strValue & MC_CMDDELIMITER & vPlngStartCol
        strValue = strValue & MC_CMDDELIMITER & vPlngMergeRowSize
        strValue = strValue & MC_CMDDELIMITER & vPlngMergeColSize

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdMergeCells = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdMergeCells")
        Resume ex
    End Function

    Public Function putCmdFormatSpecialCol(ByRef rPudtRpt As z0repInfo, vPlngDstStartCol As Integer, vPlngDstEndCol As Integer, vPlngSrcStartCol As Integer, vPlngSrcEndCol As Integer) As Boolean
        Dim strValue As String

        putCmdFormatSpecialCol = False
        On Error GoTo e
        strValue = MC_CMD_FORMATSPECIALCOL
        strValue = strValue & MC_CMDDELIMITER & vPlngDstStartCol
        strValue = strValue & MC_CMDDELIMITER & vPlngDstEndCol
        strValue = strValue & MC_CMDDELIMITER & vPlngSrcStartCol
        strValue = strValue & MC_CMDDELIMITER & vPlngSrcEndCol

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdFormatSpecialCol = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdFormatSpecialCol")
        Resume ex
    End Function


    ' ******************************************************************************
    ' ***  印刷
    ' ******************************************************************************

    Public Function doPrint(ByRef rPudtRpt As z0repInfo, Optional blnOutput As Boolean = True) As Boolean
        ' Each data set becomes its own output: for every index a fresh destination is set up, its
        ' command file replayed, the workbook saved under that index's name, optionally printed,
        ' and closed; the application and template are shared across all sets.
        Dim lngPageNo As Integer

        doPrint = False
        On Error GoTo e
        ' Application and template are opened once, before the loop, because every data set copies
        ' its pages and formats from the same template workbook.
        If Not lcmdInitApp(rPudtRpt) Then GoTo ex
        If Not lcmdOpenSrc(rPudtRpt) Then GoTo ex
        ' With lngDatCount 0 the loop body never runs and the template is simply closed again.
        For lngPageNo = 0 To rPudtRpt.lngDatCount - 1
            If Not lcmdInitDst(rPudtRpt, lngPageNo) Then GoTo ex
            If Not lcommandLoop(rPudtRpt, lngPageNo) Then GoTo ex
            ' Saving comes before printing, and the save also writes the PDF when the output
            ' format is "pdf".
            If Not lcmdSaveDst(rPudtRpt, lngPageNo) Then GoTo ex
            If blnOutput Then
                ' With blnOutput False the workbooks are only saved, which lets a caller produce
                ' files without printing.
                If Not lcmdPrintDst(rPudtRpt, lngPageNo) Then GoTo ex
            End If
            ' Closing after each data set clears blnOpenDst, so the next command file starts a new
            ' workbook.
            Call lcmdCloseDst(rPudtRpt, lngPageNo)
        Next
        Call lcmdCloseSrc(rPudtRpt)
        Call lcmdTermApp(rPudtRpt)

        ' 正常終了
        doPrint = True
ex:
        On Error GoTo 0
        ' A failed step still closes the workbooks and the template streams.
        If Not doPrint Then
            ' On failure the cleanup uses the index reached in the loop; closing an already closed
            ' destination hands Nothing to sCloseFile, and any error there is only logged.
            Call lcmdCloseDst(rPudtRpt, lngPageNo)
            Call lcmdCloseSrc(rPudtRpt)
            Call lcmdTermApp(rPudtRpt)
        End If
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "doPrint")
        Resume ex
    End Function

    ''' <summary>
    ''' All data sets go into one workbook: the destination is reset once, every command file is
    ''' replayed into it in order, and the combined workbook is saved and printed under the index-0
    ''' name.
    ''' </summary>
    Public Function doPrintSet(ByRef rPudtRpt As z0repInfo) As Boolean
        Dim lngPageNo As Integer

        doPrintSet = False
        On Error GoTo e
        If Not lcmdInitApp(rPudtRpt) Then GoTo ex
        If Not lcmdOpenSrc(rPudtRpt) Then GoTo ex
        ' 初期化
        If Not lcmdInitDst(rPudtRpt, 0) Then GoTo ex
        ' データ設定
        For lngPageNo = 0 To rPudtRpt.lngDatCount - 1
            ' blnOpenDst stays True after the first NEWPAGE, so later command files add sheets to
            ' the same workbook; each NEWPAGE names its sheet after the index being replayed.
            If Not lcommandLoop(rPudtRpt, lngPageNo) Then GoTo ex
        Next
        ' 保存しないとコマンドが反映されない
        If Not lcmdSaveDst(rPudtRpt, 0) Then GoTo ex
        ' Printing always follows here; there is no option to only save, unlike doPrint.
        If Not lcmdPrintDst(rPudtRpt, 0) Then GoTo ex
        Call lcmdCloseDst(rPudtRpt, 0)
        Call lcmdCloseSrc(rPudtRpt)
        Call lcmdTermApp(rPudtRpt)
        ' 正常終了
        doPrintSet = True
ex:
        On Error GoTo 0
        ' A failed step still closes the workbooks and the template streams.
        If Not doPrintSet Then
            Call lcmdCloseDst(rPudtRpt, 0)
            Call lcmdCloseSrc(rPudtRpt)
            Call lcmdTermApp(rPudtRpt)
        End If
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "doPrintSet")
        Resume ex
    End Function

    ''' <summary>
    ''' Builds one combined workbook like doPrintSet, saves it, then either shows it or, when the
    ''' format is "pdf", opens the exported PDF in its associated program; blnOutput False only
    ''' saves and closes.
    ''' </summary>
    Public Function doPreview(ByRef rPudtRpt As z0repInfo, Optional blnOutput As Boolean = True) As Boolean
        Dim lngPageNo As Integer

        doPreview = False
        On Error GoTo e
        z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcmdInitApp()")
        ' Each step is logged before it runs, so the debug log shows which step a preview stopped
        ' at.
        If Not lcmdInitApp(rPudtRpt) Then GoTo ex
        ' データ設定
        z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcmdOpenSrc()")
        If Not lcmdOpenSrc(rPudtRpt) Then GoTo ex
        ' 初期化
        z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcmdInitDst(" & 0.ToString & ")")
        If Not lcmdInitDst(rPudtRpt, 0) Then GoTo ex
        ' データ設定
        For lngPageNo = 0 To rPudtRpt.lngDatCount - 1
            z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcommandLoop(" & lngPageNo.ToString & ")")
            If Not lcommandLoop(rPudtRpt, lngPageNo) Then GoTo ex
        Next
        ' 保存しないとコマンドが反映されない
        z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcmdSaveDst(" & 0.ToString & ")")
        If Not lcmdSaveDst(rPudtRpt, 0) Then GoTo ex
        ' The destination is closed only when nothing is to be shown; when output is wanted it
        ' stays open so sShow can display it.
        If blnOutput = False Then
            z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcmdCloseDst(" & 0.ToString & ")")
            ' The template is closed in both cases because nothing after the save needs the format
            ' source.
            Call lcmdCloseDst(rPudtRpt, 0)
        End If
        z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcmdCloseSrc()")
        Call lcmdCloseSrc(rPudtRpt)

        '************************************************************
        ' PDFの場合
        '************************************************************
        If blnOutput Then
            z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcmdShowApp()")
            ' The format check uses exact lower-case "pdf", the same test lcmdSaveDst uses when
            ' exporting, so the PDF being opened is the one just written.
            If "pdf".Equals(rPudtRpt.strOutputFormat) Then
                If Not lcmdShowPdf(rPudtRpt, 0) Then GoTo ex
            Else
                If Not lcmdShowApp(rPudtRpt) Then GoTo ex
            End If

        End If
        z0logger.debug(rPudtRpt.strPID & ",doPreview()#lcmdTermApp()")
        ' False is passed as vPblnQuit to sTerm, unlike the print paths, which use the default
        ' True.
        Call lcmdTermApp(rPudtRpt, False)

        ' 正常終了
        doPreview = True
ex:
        z0logger.debug(rPudtRpt.strPID & ",doPreview() = " & doPreview.ToString())
        On Error GoTo 0
        ' A failed step still closes the workbooks and the template streams.
        If Not doPreview Then
            ' The failure cleanup also passes False to lcmdTermApp, matching the successful path
            ' of the preview.
            Call lcmdCloseDst(rPudtRpt, 0)
            Call lcmdCloseSrc(rPudtRpt)
            Call lcmdTermApp(rPudtRpt, False)
        End If
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "doPreview")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：出力ファイル接頭辞設定のコマンド発行
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Public Function putCmdSetDstPrefix(ByRef rPudtRpt As z0repInfo, vPstrPrefixDst As String) As Boolean
        Dim strValue As String

        putCmdSetDstPrefix = False
        On Error GoTo e
        ' The prefix is written as field 1; because the replay applies it before saving, the
        ' output name of that data set carries the prefix.
        strValue = MC_CMD_SETDSTPREFIX
        strValue = strValue & MC_CMDDELIMITER & vPstrPrefixDst

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdSetDstPrefix = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdSetDstPrefix")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdSetBgcolor(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean
        Dim lngPosRow As Integer
        Dim lngPosCol As Integer
        Dim strValue As String

        lcmdSetBgcolor = False
        On Error GoTo e
        lngPosRow = Val(rPstrParam(1))
        lngPosCol = Val(rPstrParam(2))
        strValue = rPstrParam(3)

        ' Row and column select a single cell and the color is passed as the text written by
        ' putCmdSetcellBgcolor.
        If Not MclsApp.sSetBgcolor(rPudtRpt.udtApp, rPudtRpt.objDst, rPudtRpt.strPageDst, lngPosRow, lngPosCol, strValue) Then GoTo ex
        lcmdSetBgcolor = True

        ' 正常終了
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "lcmdSetBgcolor")
        Resume ex
    End Function

    Public Function setFilename(rPudtRpt As z0repInfo, vPstrFileName As String) As Boolean
        ' エラートラップ設定
        On Error GoTo e
        rPudtRpt.strFilename = vPstrFileName

        ' 正常終了
        setFilename = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "setFilename")
        Resume ex
    End Function

    Public Function putCmdAddImage(ByRef rPudtRpt As z0repInfo, vPlngPosRow As Integer, vPlngPosCol As Integer, dbl_add_x As Double, dbl_add_y As Double, dbl_size_x As Double, dbl_size_y As Double, str_imageFilename As String) As Boolean
        Dim strValue As String

        putCmdAddImage = False
        On Error GoTo e
        strValue = MC_CMD_ADDIMAGE
        strValue = strValue & MC_CMDDELIMITER & vPlngPosRow
        strValue = strValue & MC_CMDDELIMITER & vPlngPosCol
        ' The double values are appended with their default text form and read back with Val in
        ' lcmdAddImage.
        strValue = strValue & MC_CMDDELIMITER & dbl_add_x
        strValue = strValue & MC_CMDDELIMITER & dbl_add_y
        strValue = strValue & MC_CMDDELIMITER & dbl_size_x
        strValue = strValue & MC_CMDDELIMITER & dbl_size_y
        strValue = strValue & MC_CMDDELIMITER & str_imageFilename

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdAddImage = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdAddImage")
        Resume ex
    End Function

    Public Function putCmdShowImage(ByRef rPudtRpt As z0repInfo, vPstrId As String, vPstrFlg As String) As Boolean
        Dim strValue As String

        putCmdShowImage = False
        On Error GoTo e
        strValue = MC_CMD_SHOWIMAGE
        strValue = strValue & MC_CMDDELIMITER & vPstrId
        ' The flag is written as given; only "1" shows the image when replayed by lcmdShowImage.
        strValue = strValue & MC_CMDDELIMITER & vPstrFlg

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdShowImage = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdAddImage")
        Resume ex
    End Function

    Public Function putCmdAddOle(ByRef rPudtRpt As z0repInfo, vPlngPosRow As Integer, vPlngPosCol As Integer, dbl_add_x As Double, dbl_add_y As Double, dbl_size_x As Double, dbl_size_y As Double, str_imageFilename As String) As Boolean
        Dim strValue As String

        putCmdAddOle = False
        On Error GoTo e
        strValue = MC_CMD_ADDOLE
        strValue = strValue & MC_CMDDELIMITER & vPlngPosRow
        strValue = strValue & MC_CMDDELIMITER & vPlngPosCol
        strValue = strValue & MC_CMDDELIMITER & dbl_add_x
        strValue = strValue & MC_CMDDELIMITER & dbl_add_y
        strValue = strValue & MC_CMDDELIMITER & dbl_size_x
        strValue = strValue & MC_CMDDELIMITER & dbl_size_y
        ' The path written here is the original file; lcmdAddOle copies it into the data folder at
        ' replay time and embeds the copy.
        strValue = strValue & MC_CMDDELIMITER & str_imageFilename

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdAddOle = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdAddOle")
        Resume ex
    End Function


    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：シート名設定のコマンド発行
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Public Function putCmdSetSheetPrefix(ByRef rPudtRpt As z0repInfo, vPstrPrefixSheet As String) As Boolean
        Dim strValue As String

        putCmdSetSheetPrefix = False
        On Error GoTo e
        ' Written as field 1 of a SETSHEETPREFIX line, which replays exactly like PAGENAME and
        ' prepends the text to the current sheet name.
        strValue = MC_CMD_SETSHEETPREFIX
        strValue = strValue & MC_CMDDELIMITER & vPstrPrefixSheet

        cmdPrintLine(rPudtRpt.swFileCmd, strValue)

        putCmdSetSheetPrefix = True
ex:
        On Error GoTo 0
        Exit Function
e:  ' エラー処理
        ErrAction(rPudtRpt, "putCmdSetSheetPrefix")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：シート名設定
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdSetSheetPrefix(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer, ByRef rPstrParam() As String) As Boolean

        ' Prefix設定処理は、シート名設定処理を呼ぶ
        lcmdSetSheetPrefix = False
        On Error GoTo e
        ' Delegates to lcmdPageName with the same parameters, so a SETSHEETPREFIX "Q" on sheet "1"
        ' renames it to "Q1".
        If Not lcmdPageName(rPudtRpt, vPlngPageNo, rPstrParam) Then GoTo ex

        ' 正常終了
        lcmdSetSheetPrefix = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ' エラー処理
        ErrAction(rPudtRpt, "lcmdSetSheetPrefix")
        Resume ex
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''
    ' サブルーチン：PDFを表示する関数
    ' パラメータ：
    '       なし
    ' 戻り値：なし
    '============================================================================
    Private Function lcmdShowPdf(ByRef rPudtRpt As z0repInfo, vPlngPageNo As Integer) As Boolean
        On Error GoTo e
        ' The PDF name is derived the same way as in lcmdSaveDst, so it points at the file
        ' exported there for index 0.
        Dim fileName As String = rPudtRpt(vPlngPageNo).Replace(".xlsx", ".pdf")

        ' PDFファイル自体の関連付けアプリケーションを起動
        ' 今回の場合、「Acrobat」が起動する
        Dim p As Process = Nothing
        ' FindExecutable fills sb with the path of the program associated with the PDF file; the
        ' buffer holds up to 1024 characters.
        Dim ext As String = System.IO.Path.GetExtension(fileName)
        ' PDFファイルのパスを渡し、関連付けアプリ
        ' のフルパスを格納するためのStringBuilderを作成
        Dim sb As New StringBuilder(1024)

        ' 関連付けされた実行ファイルのパスを取得
        FindExecutable(fileName, Nothing, sb)

        ' The file path is wrapped in double quotes so paths containing spaces reach the started
        ' program as one argument.
        p = Process.Start(sb.ToString, """" + fileName + """") ' Startup App With File Open
        ' 正常終了
        lcmdShowPdf = True
ex:
        On Error GoTo 0
        Exit Function
e:
        ErrAction(rPudtRpt, "CmdShowPdf")
        Resume ex
    End Function


    Public Function getLastError() As String
        ' Returns the message stored by the last ErrAction call, including the method name and
        ' error description.
        getLastError = MstrLastError
    End Function
End Class
