' Builds spreadsheet reports on ClosedXML workbooks through calls that name a sheet and give
' 1-based row and column numbers, while a z0xlsInfo object passed to every call carries the shared
' state. A run typically opens a template with sOpenFile, whose stream goes into fsList. It then
' copies or clones pages and writes values, styles, borders, merges, pictures, headers and page
' breaks. sSaveFile drops the helper sheets listed in srcMap, writes the file, and records the
' path both in the workbook's save_filename property and in outputList. sPrintFileWithPrinterId,
' sExportPdf and sShow read those records afterwards, and sTerm closes the collected streams. Most
' methods use On Error handlers that log through ErrAction and return False, but sSaveFile,
' sImport and the print path rethrow.
Imports Npgsql
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices

Imports ClosedXML.Excel
Imports ClosedXML.Excel.Drawings
Imports Microsoft.Office.Core

''' <summary>
''' Apart from lastFilename, this class keeps no state of its own: open streams, saved paths and
''' helper-sheet lists live in the z0xlsInfo each caller passes in.
''' </summary>
Public Class z0xls

    ''' <summary>
    ''' Set by sOpenFile and read by sCopyPageNewFile, which opens this path again as a fresh
    ''' workbook. If no successful sOpenFile has run yet it is Nothing, so the FileStream
    ''' constructor there fails into its error handler.
    ''' </summary>
    Private lastFilename As String

    ''' <summary>
    ''' Reads the VB Err object, so it only carries a useful description when called from an On
    ''' Error handler, as every caller here does. The logged line has the form ERROR,&lt;method
    ''' name&gt;,&lt;error description&gt;.
    ''' </summary>
    Private Sub ErrAction(ByVal vPstrFuncName As String)
        Dim strMessage As String

        strMessage = "ERROR," & vPstrFuncName & "," & Err.Description

        z0logger.debug( strMessage )
    End Sub

    ''' <summary>
    ''' Returns True for any argument without reading or changing rPclsApp.
    ''' </summary>
    Public Function sInit(ByRef rPclsApp As z0xlsInfo) As Boolean
        Dim strMessage As String

        On Error GoTo L1

        sInit = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sInit")
        Resume L0
    End Function

    ''' <summary>
    ''' Returns True for any mode; neither branch changes a workbook or rPclsApp.
    ''' </summary>
    Public Function sReferenceStyle(ByRef rPclsApp As z0xlsInfo, ByVal vPintMode As Short) As Boolean
        Dim i As Short
        Dim strMessage As String

        On Error GoTo L1

        If vPintMode = 1 Then
           
        Else
        End If

        sReferenceStyle = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sReferenceStyle")
        Resume L0
    End Function

    Public Sub sTerm(ByRef rPclsApp As z0xlsInfo, Optional ByVal vPblnQuit As Boolean = True)
        Dim i As Short
        Dim w_file As FileStream
        Dim strMessage As String

        On Error GoTo L1
       
        ' Closes every stream collected by sOpenFile and sCopyPageNewFile. If one Close fails, the
        ' handler logs it and leaves, so later streams stay open and the list is not cleared.
        For Each w_file In rPclsApp.fsList
            w_file.Close()
        Next
        rPclsApp.fsList.Clear()
L0:
        On Error GoTo 0
        Exit Sub

L1:
        ErrAction("sTerm")
        Resume L0
    End Sub


    ''' <summary>
    ''' Runs once per path that sSaveFile added to outputList, in the order saved. A failing
    ''' conversion is swallowed, and the file is still opened afterwards.
    ''' </summary>
    Public Function sShow(ByRef rPclsApp As z0xlsInfo, _
            Optional ByRef rptSize As String = "",
            Optional ByRef rptExt As String = "") As Boolean

        For Each filename As String In rPclsApp.outputList
            ' formatが指定されている場合は変換する
            Try
                If Not String.IsNullOrEmpty(rptExt) Then
                    Dim exts As String() = rptExt.Split(":")
                    Dim exeFolder = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
                    Dim converterInfo As New ProcessStartInfo()
                    converterInfo.FileName = exeFolder & System.IO.Path.DirectorySeparatorChar & exts(0) & ".exe"
                    converterInfo.Arguments = exts(1) & " " & """" & filename & """"
                    Dim converter = System.Diagnostics.Process.Start(converterInfo)
                    ' Waiting matters here: the file is only launched after the converter has
                    ' exited, so it is not opened while the converter still works on it.
                    converter.WaitForExit()
                End If
            Catch ex As Exception

            End Try

            Dim startInfo As New ProcessStartInfo()
            ' The saved file itself is given as the program to start, so what opens it depends on
            ' how the system handles that file type.
            startInfo.FileName = filename
            ' Only "max" and "min" change the window, and the match is case-sensitive. Any other
            ' non-empty value, like an empty one, keeps the default window style.
            If _
                Not _
                String.IsNullOrEmpty(
                    rptSize) Then
                If rptSize.Equals("max") Then
                    startInfo.WindowStyle = ProcessWindowStyle.Maximized
                ElseIf rptSize.Equals("min") Then
                    startInfo.WindowStyle = ProcessWindowStyle.Minimized
                End If
            End If
            Dim myProcess = System.Diagnostics.Process.Start(startInfo)
        Next

        Return True
    End Function


    ''' <summary>
    ''' The new workbook is built in memory with no stream behind it, so nothing is added to fsList.
    ''' </summary>
    Public Function sCreateFile(ByRef rPclsApp As z0xlsInfo, ByRef rPobjFile As XLWorkbook) As Boolean
        On Error GoTo L1

        rPobjFile = New XLWorkbook()

        sCreateFile = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sCreateFile")
        Resume L0
    End Function

    Public Function sOpenFile( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrFileName As String _
            ) As Boolean

        On Error GoTo L1
 
        ' The file is opened read-only, but FileShare.ReadWrite lets other processes keep writing
        ' to it while this stream is open.
        Dim fs = New FileStream(vPstrFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        
        ' The stream is recorded before the workbook is built, so sTerm closes it even if the
        ' XLWorkbook constructor fails.
        rPclsApp.fsList.Add(fs)
        rPobjFile = New XLWorkbook(fs)
        ' Remembered only after a successful load, so sCopyPageNewFile reopens the last template
        ' that actually opened.
        lastFilename = vPstrFileName
        sOpenFile = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sOpenFile")
        Resume L0
    End Function

    Public Function sSaveFile( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrFileName As String _
        ) As Boolean

        Try

            ' srcMap is filled by sCopyPageNewFile. It lists every sheet of the cloned workbook
            ' except the new page, so deleting them leaves only that page in the saved file.
            If rPclsApp.srcMap.ContainsKey(rPobjFile) Then
                Dim l = CType(rPclsApp.srcMap(rPobjFile),System.Collections.ArrayList)
                For Each sheetname As String In l
                    rPobjFile.Worksheet(sheetname).Delete()
                Next

            End If

            ' The helper sheets are deleted before this call, so the file written here holds only
            ' the sheets that remain.
            rPobjFile.SaveAs(vPstrFileName)
            ' The property is added after SaveAs, so the file on disk does not carry it. It serves
            ' later lookups on this in-memory workbook by sPrintFileWithPrinterId and sExportPdf.
            rPobjFile.CustomProperties.Add("save_filename", vPstrFileName)
            ' sShow later opens every path collected here.
            rPclsApp.outputList.Add(vPstrFileName)
        Catch ex As Exception

            z0logger.debug(ex.Message)
            Throw ex
        End Try
     
        sSaveFile = True
    End Function


    Public Function sPrintFile( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook _
            ) As Boolean

        ' Nothing selects the branch in sPrintFileWithPrinterId that does not name a printer.
        Return sPrintFileWithPrinterId(rPclsApp, rPobjFile, Nothing)

    End Function

    Public Function sPrintFileWithPrinterId( _
        ByRef rPclsApp As z0xlsInfo, _
        ByRef rPobjFile As XLWorkbook, _
        ByVal sPrinterName As String) As Boolean

        ' This works only after sSaveFile has run on this same workbook object, since that call
        ' sets save_filename. Printing uses the saved file, not the in-memory workbook.
        Dim filepath As String = rPobjFile.CustomProperty("save_filename").Value
        Dim xlsApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim xlsBooks As Microsoft.Office.Interop.Excel.Workbooks = Nothing
        Dim xlsBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim xlsSheets As Microsoft.Office.Interop.Excel.Sheets = Nothing

        Try
            Dim xlsType As Type = System.Type.GetTypeFromCLSID(New Guid("00024500-0000-0000-C000-000000000046"))
            ' Creates a COM server from the given class id and casts it to the Excel interop
            ' Application. Because it is created late-bound, the project needs no compile-time
            ' registration of that server.
            xlsApp = CType(Activator.CreateInstance(xlsType), Microsoft.Office.Interop.Excel.Application)

            ' With alerts and screen updating off, the invisible instance prints without stopping
            ' on dialogs.
            xlsApp.AlertBeforeOverwriting = False
            xlsApp.DisplayAlerts = False
            xlsApp.ScreenUpdating = False
      
            xlsBooks = xlsApp.Workbooks
            ' The third argument opens the workbook read-only, so printing never writes back to
            ' the saved report.
            xlsBook = xlsBooks.Open(filepath, Reflection.Missing.Value, True, _
                Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, _
                Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, _
                Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, _
                Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value)

            xlsSheets = xlsBook.Worksheets
            ' Interop collections are 1-based, so the loop runs from 1 through Count and prints
            ' every worksheet in order.
            For SheetCount As Integer = 1 To xlsSheets.Count
                Dim sheetWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
                Try
                    sheetWorksheet = CType(xlsSheets(SheetCount), Microsoft.Office.Interop.Excel.Worksheet)


                    ' In the PrintOut arguments, 1 is the number of copies, the fifth argument
                    ' names the printer, and True asks for collated copies. Without a printer
                    ' name, the Excel instance's current printer is used.
                    If Not sPrinterName Is Nothing Then
                        sheetWorksheet.PrintOut(
                            Reflection.Missing.Value,
                            Reflection.Missing.Value,
                            1,
                            Reflection.Missing.Value,
                            sPrinterName,
                            Reflection.Missing.Value,
                            True,
                            Reflection.Missing.Value
                            )
                    Else
                        sheetWorksheet.PrintOut(
                            Reflection.Missing.Value,
                            Reflection.Missing.Value,
                            1,
                            Reflection.Missing.Value,
                            Reflection.Missing.Value,
                            Reflection.Missing.Value,
                            True,
                            Reflection.Missing.Value
                            )
                    End If

                Catch ex As Exception
                    Throw ex
                Finally
                    ' Each sheet's wrapper is released inside the loop rather than at the end, so
                    ' no sheet reference is still held when the workbook and application are
                    ' closed below.
                    If Not sheetWorksheet Is Nothing Then
                        Try
                            ' ランタイムコーラブル ラッパーの参照数を減算する
                        Catch ex As Exception
                        Finally
                            Marshal.ReleaseComObject(sheetWorksheet)
                        End Try
                    End If
                End Try
            Next SheetCount
        Catch ex As Exception
            Throw ex
        Finally
            ' Objects are released in the reverse order of their acquisition: sheets, book, books,
            ' then the application. Each Close or Quit sits in its own Try, so one failure does
            ' not skip the later releases.
            If Not xlsSheets Is Nothing Then
                Try
                    ' ランタイムコーラブル ラッパーの参照数を減算する
                Catch ex As Exception
                Finally
                    Marshal.ReleaseComObject(xlsSheets)
                End Try
            End If

            If Not xlsBook Is Nothing Then
                Try
                    ' With all arguments missing and alerts off, the read-only workbook closes
                    ' without a prompt.
                    xlsBook.Close(Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value)
                Catch ex As Exception
                Finally
                    Marshal.ReleaseComObject(xlsBook)
                End Try
            End If

            If Not xlsBooks Is Nothing Then
                Try
                    xlsBooks.Close()
                Catch ex As Exception
                Finally
                    Marshal.ReleaseComObject(xlsBooks)
                End Try
            End If


            If Not xlsApp Is Nothing Then
                Try
                    ' Quit comes before the final release so that the Excel instance created above
                    ' is asked to end, not merely dereferenced.
                    xlsApp.Quit()
                Catch ex As Exception
                Finally
                    Marshal.ReleaseComObject(xlsApp)
                End Try
            End If
        End Try

        Return True
    End Function


    Public Sub sCloseFile( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook _
            )

        On Error GoTo L1

        ' Only the caller's reference is cleared, because the parameter is ByRef. The stream
        ' behind a workbook from sOpenFile stays in fsList until sTerm closes it.
        If Not rPobjFile Is Nothing Then
            rPobjFile = Nothing
        End If
L0:
        On Error GoTo 0
        Exit Sub

L1:
        ErrAction("sCloseFile")
        Resume L0
    End Sub

    Public Function sCopyPage( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFileDst As XLWorkbook, _
            ByVal vPstrPageDst As String, _
            ByVal vPstrPrepageDst As String, _
            ByRef rPobjFileSrc As XLWorkbook, _
            ByVal vPstrPageSrc As String _
            ) As Boolean

        On Error GoTo L1

        ' Both the copied sheet and its anchor are looked up in rPobjFileDst. The copy goes right
        ' after vPstrPrepageDst: if that sheet is at position 2, the new sheet takes position 3.
        rPobjFileDst.Worksheet(vPstrPageSrc).CopyTo(rPobjFileDst, vPstrPageDst, _
                    rPobjFileDst.Worksheet(vPstrPrepageDst).Position + 1)

        Dim ps As IXLPageSetup
        ps = rPobjFileDst.Worksheet(vPstrPageDst).PageSetup

        ' A page scaled below 100 is switched to fit one page wide, with the page count down left
        ' at 0 so the height is not fixed.
        If ps.Scale < 100 Then
            ps.FitToPages(1, 0)
        End If

        sCopyPage = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("CmdNewPage")
        Resume L0
    End Function

    Public Function sCopyPageNewFile( _
          ByRef rPclsApp As z0xlsInfo, _
          ByRef rPobjFileDst As XLWorkbook, _
          ByVal vPstrPageDst As String, _
          ByRef rPobjFileSrc As XLWorkbook, _
          ByVal vPstrPageSrc As String _
          ) As Boolean

        On Error GoTo L1
        ' The workbook is built from a new stream on the last opened template rather than from
        ' rPobjFileSrc, so each clone starts from the file as it is on disk. The stream joins
        ' fsList for sTerm.
        Dim fs = New FileStream(lastFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

        rPclsApp.fsList.Add(fs)


        rPobjFileDst = New XLWorkbook(fs)


        Dim ws_src As IXLWorksheet = rPobjFileDst.Worksheet(vPstrPageSrc)

        ' The copy is appended to the end of the fresh workbook under the name vPstrPageDst.
        ws_src.CopyTo(rPobjFileDst, vPstrPageDst)

        Dim ws_new As IXLWorksheet = rPobjFileDst.Worksheet(vPstrPageDst)

        ' Print-title rows are set again on the copy only when both the first and the last repeat
        ' row are set on the source.
        If ws_src.PageSetup.FirstRowToRepeatAtTop > 0 And ws_src.PageSetup.LastRowToRepeatAtTop > 0 Then
            ws_new.PageSetup.SetRowsToRepeatAtTop(ws_src.PageSetup.FirstRowToRepeatAtTop,
                                                  ws_src.PageSetup.LastRowToRepeatAtTop)
        End If

        Dim ps As IXLPageSetup
        ps = rPobjFileDst.Worksheet(vPstrPageDst).PageSetup

        If ps.Scale < 100 Then
            ps.FitToPages(1, 0)
        End If

        Dim pre_work_sheets As New ArrayList()

        Dim wsheet As IXLWorksheet

        ' Every sheet except the new page, the original vPstrPageSrc included, is recorded.
        ' sSaveFile then deletes them, so each file saved from this workbook holds just the cloned
        ' page.
        For Each wsheet In rPobjFileDst.Worksheets
            If Not vPstrPageDst.Equals(wsheet.Name) Then
                pre_work_sheets.Add(wsheet.Name)
            End If
        Next wsheet

        ' The workbook object itself is the key, so sSaveFile finds this list only when it is
        ' given the same instance returned through rPobjFileDst.
        rPclsApp.srcMap.Add(rPobjFileDst, pre_work_sheets)

        sCopyPageNewFile = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("CmdNewPage")
        Resume L0
    End Function


    Public Function sPageName( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrNewPage As String, _
            ByVal vPstrOldPage As String _
          ) As Boolean

        On Error GoTo L1

        Dim ws As IXLWorksheet = rPobjFile.Worksheet(vPstrOldPage)
        ws.Name = vPstrNewPage
        sPageName = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sPageName")
        Resume L0
    End Function

    Public Function sImport( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrPage As String, _
            ByVal vPlngStartRow As Integer, _
            ByVal vPlngStartCol As Integer, _
            ByVal vPstrFileName As String _
            ) As Boolean


        Dim ws As IXLWorksheet = rPobjFile.Worksheet(vPstrPage)


        ' The CSV is read with code page 932. Fields may be quoted, and the parser trims
        ' surrounding white space.
        Dim par As New Microsoft.VisualBasic.FileIO.TextFieldParser(vPstrFileName, System.Text.Encoding.GetEncoding(932))
        par.TextFieldType = FileIO.FieldType.Delimited

        par.Delimiters = New String() {","}
        par.HasFieldsEnclosedInQuotes = True
        par.TrimWhiteSpace = True

        Try
            ' Row and column counters start one before the given start and are incremented before
            ' use. With a start row of 5 and a start column of 2, the first record fills row 5
            ' from column 2 onward, and each further record goes one row lower.
            Dim b_line = vPlngStartRow - 1

            While Not par.EndOfData

                b_line = b_line + 1
                Dim field As String() = par.ReadFields()

                Dim b_colunm As Integer = vPlngStartCol - 1

                For Each obj_cell As String In field
                    Try
                        b_colunm = b_colunm + 1
                        Dim decval As Decimal = 0
                        ' Decimal.TryParse follows the current culture. Numbers become numeric
                        ' cells, a field starting with "=" a formula, as in sSetValue; other
                        ' non-empty text gets a leading apostrophe, as sSetValue does for
                        ' text-formatted cells.
                        If Decimal.TryParse(obj_cell, decval) Then
                            ws.Cell(b_line, b_colunm).Value = decval
                        ElseIf obj_cell.StartsWith("=") Then
                            ' A text field written by getCsvString is a formula such as ="a"&CHAR(44)&"b",
                            ' which the sheet computes back to its text.
                            ws.Cell(b_line, b_colunm).FormulaA1 = obj_cell
                        ElseIf Not String.IsNullOrEmpty(obj_cell) Then
                            ws.Cell(b_line, b_colunm).Value = "'" & obj_cell
                        Else
                            ws.Cell(b_line, b_colunm).Value = obj_cell
                        End If

                    Catch ex As Exception
                        z0logger.debug(ex.Message)
                        Throw ex
                    End Try
                Next
            End While
            ' The parser is closed on both the normal and the error path. The error path logs and
            ' then rethrows, so the caller sees the failure.
            par.Close()
        Catch ex As Exception
            z0logger.debug(ex.Message)
            par.Close()
            Throw ex
        End Try

        Return True
    End Function


    Public Function sCopyFormat( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFileDst As XLWorkbook, _
            ByVal vPstrPageDst As String, _
            ByVal vPlngDstStartRow As Integer, _
            ByVal vPlngDstStartCol As Integer, _
            ByVal vPlngDstEndRow As Integer, _
            ByVal vPlngDstEndCol As Integer, _
            ByRef rPobjFileSrc As XLWorkbook, _
            ByVal vPstrPageSrc As String, _
            ByVal vPlngSrcStartRow As Integer, _
            ByVal vPlngSrcStartCol As Integer, _
            ByVal vPlngSrcEndRow As Integer, _
            ByVal vPlngSrcEndCol As Integer _
            ) As Boolean

        On Error GoTo L1


        sCopyFormat = True

L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sCopyFormat")
        Resume L0
    End Function
      Public Function sCopyFormatRow( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFileDst As XLWorkbook, _
            ByVal vPstrPageDst As String, _
            ByVal vPlngDstStartRow As Integer, _
            ByVal vPlngDstEndRow As Integer, _
            ByRef rPobjFileSrc As XLWorkbook, _
            ByVal vPstrPageSrc As String, _
            ByVal vPlngSrcStartRow As Integer, _
            ByVal vPlngSrcEndRow As Integer _
            ) As Boolean

        On Error GoTo L1
        Dim ws_src As IXLWorksheet = rPobjFileSrc.Worksheet(vPstrPageSrc)
        Dim ws_dts As IXLWorksheet = rPobjFileDst.Worksheet(vPstrPageDst)
        Dim s_count As  Integer = 0

        ' The column count is the last used column of the whole source sheet, not just of the row
        ' being copied. A sheet with nothing used gives 0, and then only the row style and height
        ' are copied.
        Dim used_range = ws_src.RangeUsed
        If  used_range IsNot Nothing Then
            s_count = used_range.RangeAddress.LastAddress.ColumnNumber
        End If

        ' Source rows advance with destination rows and start again after the source end:
        ' destination 10 to 12 from source rows 3 to 4 copies rows 3, 4 and 3.
        Dim s_row_i As Integer = vPlngSrcStartRow
        For d_row_i As Integer = vPlngDstStartRow To vPlngDstEndRow
            Dim s_merge_ranges As New ArrayList
            ' Only source merges that begin on the current source row are collected. A merge that
            ' starts higher up and runs through this row is not carried over.
            For Each m As IXLRange In ws_src.MergedRanges
                If not m.RangeAddress.FirstAddress.RowNumber = s_row_i Then Continue For
                s_merge_ranges.Add(m)
            Next m

            ' The row style and height are applied first, and then each cell up to s_count gets
            ' its own style, because cell styles can differ from the row style.
            ws_dts.Row(d_row_i).Style = ws_src.Row(s_row_i).Style
            ws_dts.Row(d_row_i).Height = ws_src.Row(s_row_i).Height
            if s_count > 0 Then
                For d_col_i As Integer = 1 To s_count
                    ws_dts.Row(d_row_i).Cell(d_col_i).Style = ws_src.Row(s_row_i).Cell(d_col_i).Style
                Next d_col_i
            End If

            Dim d_merge_ranges As New ArrayList
            ' Merges already starting on the destination row are gathered so that a second merge
            ' is not made over one that exists.
            For Each m As IXLRange In ws_dts.MergedRanges
                If not m.RangeAddress.FirstAddress.RowNumber = d_row_i Then Continue For
                d_merge_ranges.Add(m)
            Next m

            For Each s_range As IXLRange In s_merge_ranges

                Dim s_flag as Boolean = False
                For Each d_range As IXLRange In d_merge_ranges
                    If  s_range.RangeAddress.FirstAddress.ColumnNumber = d_range.RangeAddress.FirstAddress.ColumnNumber Then
                        s_flag = True
                       Exit For 
                    End If
                Next d_range
                ' A source merge that already has a destination merge starting in the same column
                ' is skipped; the row's other merges are still made.
                If s_flag Then
                    Continue For
                Else
                    ' The merge is rebuilt on the single destination row with the source's first
                    ' and last columns. A source merge spanning rows 3 to 4 in columns 2 to 5 thus
                    ' becomes a one-row merge of columns 2 to 5.
                    ws_dts.Range(d_row_i,
                                    s_range.RangeAddress.FirstAddress.ColumnNumber,
                                    d_row_i,
                                    s_range.RangeAddress.LastAddress.ColumnNumber).Merge(False)
                End If

            Next s_range

            s_row_i = s_row_i + 1
            If s_row_i > vPlngSrcEndRow Then s_row_i = vPlngSrcStartRow
        Next d_row_i


        sCopyFormatRow = True

L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sCopyFormatRow")
        Resume L0
    End Function

    Public Function sCopyFormatCol( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFileDst As XLWorkbook, _
            ByVal vPstrPageDst As String, _
            ByVal vPlngDstStartCol As Integer, _
            ByVal vPlngDstEndCol As Integer, _
            ByRef rPobjFileSrc As XLWorkbook, _
            ByVal vPstrPageSrc As String, _
            ByVal vPlngSrcStartCol As Integer, _
            ByVal vPlngSrcEndCol As Integer _
            ) As Boolean

        On Error GoTo L1
        Dim ws_src As IXLWorksheet = rPobjFileSrc.Worksheet(vPstrPageSrc)
        Dim ws_dts As IXLWorksheet = rPobjFileDst.Worksheet(vPstrPageDst)
        Dim s_count As Integer = 0

        ' The row count comes from the last used row of the whole source sheet, as sCopyFormatRow
        ' takes its column count.
        Dim used_range = ws_src.RangeUsed
        If used_range IsNot Nothing Then
            s_count = used_range.RangeAddress.LastAddress.RowNumber
        End If

        ' Source columns advance with destination columns and start again after the source end.
        Dim s_col_i As Integer = vPlngSrcStartCol
        For d_col_i As Integer = vPlngDstStartCol To vPlngDstEndCol
            ws_dts.Column(d_col_i).Style = ws_src.Column(s_col_i).Style
            ' Example: destination columns 5 to 7 taken from source columns 2 to 3 receive the
            ' styles and widths of source columns 2, 3 and 2.
            ws_dts.Column(d_col_i).Width = ws_src.Column(s_col_i).Width
            ' Cells are styled one by one down to the last used source row, because cell styles
            ' can differ from the column style.
            For d_row_i As Integer = 1 To s_count
                ws_dts.Cell(d_row_i, d_col_i).Style = ws_src.Cell(d_row_i, s_col_i).Style
            Next d_row_i
            s_col_i = s_col_i + 1
            If s_col_i > vPlngSrcEndCol Then s_col_i = vPlngSrcStartCol
        Next d_col_i

        sCopyFormatCol = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sCopyFormatCol")
        Resume L0
    End Function

    Private Function isStringFormat(ByVal oCell As IXLCell) As Boolean
        Dim result As Boolean = False
        Dim oStyle As IXLStyle
        oStyle = oCell.Style
        If Not oStyle Is Nothing Then
            If Not oStyle.NumberFormat Is Nothing Then
                ' Built-in number format 49 is the text format "@". Only a cell carrying that id
                ' counts as text here.
                If oStyle.NumberFormat.NumberFormatId = 49 Then
                    result = True
                End If
            End If
        End If
        Return result
    End Function
    Public Function sSetValue(ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrPage As String, _
            ByVal vPlngPosRow As Integer, _
            ByVal vPlngPosCol As Integer, _
            ByVal vPstrValue As String _
            ) As Boolean

        Dim oRange As IXLCell = rPobjFile.Worksheet(vPstrPage).Cell(vPlngPosRow, vPlngPosCol)
        Dim dec As Decimal = 0

        On Error GoTo L1
        ' A null or empty value is written unchanged, which clears the cell. The later
        ' Substring(0, 1) is reached only for non-empty strings.
        If String.IsNullOrEmpty(vPstrValue) Then

            oRange.Value = vPstrValue
        Else

            ' The text-format check comes before the number check, so "001" in a text cell stays
            ' '001 and keeps its leading zero. In a general cell the same value becomes the number
            ' 1.
            If isStringFormat(oRange) Then
                oRange.Value = "'" & vPstrValue
            ElseIf Decimal.TryParse(vPstrValue, dec) Then
                oRange.Value = dec
            ElseIf (vPstrValue.Substring(0, 1)).Equals("=") Then

                ' A value starting with "=" is stored as an R1C1 formula. For example, =R[-1]C
                ' refers to the cell directly above.
                oRange.FormulaR1C1 = vPstrValue
            Else
                oRange.Value = vPstrValue
            End If
        End If

        sSetValue = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sSetValue")
        Resume L0
    End Function

    Public Function sSetBgcolor( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrPage As String, _
            ByVal vPlngPosRow As Integer, _
            ByVal vPlngPosCol As Integer, _
            ByVal vPstrValue As String _
            ) As Boolean

        On Error GoTo L1
        If vPstrValue <> "" Then
            ' The value is "r,g,b" with decimal components, e.g. "255,200,0". An empty value
            ' leaves the fill unchanged. Fewer than three parts, or a non-number, fails into the
            ' handler, which logs and returns False.
            Dim strColor() As String = vPstrValue.Split(",")
            ' "r,g,b"
            rPobjFile.Worksheet(vPstrPage).Cell(vPlngPosRow, vPlngPosCol).Style.Fill.BackgroundColor = _
                XLColor.FromArgb(CInt(strColor(0)), CInt(strColor(1)), CInt(strColor(2)))
        End If

        sSetBgcolor = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sSetBgcolor")
        Resume L0
    End Function


    Public Function sSetFormula( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrPage As String, _
            ByVal vPlngPosRow As Integer, _
            ByVal vPlngPosCol As Integer, _
            ByVal vPstrValue As String _
            ) As Boolean

        On Error GoTo L1

        rPobjFile.Worksheet(vPstrPage).Cell(vPlngPosRow, vPlngPosCol).FormulaR1C1 = vPstrValue

        sSetFormula = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sSetFormula")
        Resume L0
    End Function

    Public Function sSetBorder( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrPage As String, _
            ByVal vPlngStartRow As Integer, _
            ByVal vPlngStartCol As Integer, _
            ByVal vPlngEndRow As Integer, _
            ByVal vPlngEndCol As Integer, _
            ByVal vPstrLines As String, _
            ByVal vPlngLineStyle As Integer, _
            ByVal vPlngWeight As Integer, _
            ByVal vPlngColorIndex As Integer _
            ) As Boolean

        Dim i As Integer
        Dim col As Integer = 13
        Dim objRange As Object = Nothing
        On Error GoTo L1

        Dim ws As IXLWorksheet = rPobjFile.Worksheet(vPstrPage)

        ' vPstrLines is read as six flags, where "1" turns a side on. Positions 1 to 4 are top,
        ' left, bottom and right, and positions 5 and 6 both set the inside borders. "101100" sets
        ' top, bottom and right.
        For i = 1 To 6

            objRange = ws.Range(ws.Cell(vPlngStartRow, vPlngStartCol), ws.Cell(vPlngEndRow, vPlngEndCol))

            ' Mid past the end of a shorter string gives "", so any flag missing from the end is
            ' treated as off.
            If Mid(vPstrLines, i, 1) = "1" Then

                Select Case i
                    Case 1
                        objRange.Style.Border.SetTopBorder(col)
                    Case 2
                        objRange.Style.Border.SetLeftBorder(col)
                    Case 3
                        objRange.Style.Border.SetBottomBorder(col)
                    Case 4
                        objRange.Style.Border.SetRightBorder(col)
                    Case 5
                        objRange.Style.Border.SetInsideBorder(col)
                    Case 6
                        objRange.Style.Border.SetInsideBorder(col)
                End Select

            End If
            objRange = Nothing
        Next

        ws = Nothing
        
        sSetBorder = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sSetBorder")
        Resume L0
    End Function

    Public Function sSetHeader( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrPage As String, _
            ByVal vPlngPos As Integer, _
            ByVal vPstrValue As String _
            ) As Boolean

        On Error GoTo L1

        ' The position is passed through lsetHFText, which replaces the text in that part only.
        lsetHFText(rPobjFile.Worksheet(vPstrPage).PageSetup.Header, vPlngPos, vPstrValue)

        sSetHeader = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sSetHeader")
        Resume L0
    End Function

    Public Function sSetFooter( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrPage As String, _
            ByVal vPlngPos As Integer, _
            ByVal vPstrValue As String _
            ) As Boolean

        On Error GoTo L1

        lsetHFText(rPobjFile.Worksheet(vPstrPage).PageSetup.Footer, vPlngPos, vPstrValue)

        sSetFooter = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sSetFooter")
        Resume L0
    End Function

    ' Position 1, 2, 3 is the left, centre, right part; other positions change nothing.
    Private Sub lsetHFText(ByVal hf As IXLHeaderFooter, ByVal vPlngPos As Integer, ByVal vPstrValue As String)
        Dim item As IXLHFItem = Nothing
        Select Case vPlngPos
            Case 1 : item = hf.Left
            Case 2 : item = hf.Center
            Case 3 : item = hf.Right
        End Select
        ' Clearing before adding makes repeated calls replace the section's text instead of
        ' appending to it.
        If Not item Is Nothing Then
            item.Clear()
            item.AddText(vPstrValue)
        End If
    End Sub

    Public Function sVPageBreak( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrPage As String, _
            ByVal vPlngPosCol As Integer _
            ) As Boolean

        On Error GoTo L1
        ' As sHPageBreak: the given column starts a new page, and 1 or lower adds nothing.
        If vPlngPosCol > 1 Then
            rPobjFile.Worksheet(vPstrPage).PageSetup.ColumnBreaks.Add(vPlngPosCol - 1)
        End If

        sVPageBreak = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sVPageBreak")
        Resume L0
    End Function


    Public Function sHPageBreak( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrPage As String, _
            ByVal vPlngPosRow As Integer _
            ) As Boolean

        On Error GoTo L1
        If vPlngPosRow > 1 Then
            ' The break is added after the row above the given one. vPlngPosRow 20 puts the break
            ' after row 19, so row 20 begins a new page.
            rPobjFile.Worksheet(vPstrPage).PageSetup.RowBreaks.Add(vPlngPosRow - 1)
        End If

        sHPageBreak = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sHPageBreak")
        Resume L0
    End Function

    Public Function sSetFirstPageNumber( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrPage As String, _
            ByVal vPlngPageNo As Integer _
            ) As Boolean

        On Error GoTo L1

        ' Returns True without changing the sheet's page numbering.
        sSetFirstPageNumber = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sSetFirstPageNumber")
        Resume L0
    End Function


    Public Function sGetLineCount( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrPage As String _
            ) As Integer

        ' There is no error handler here, so a missing sheet, or a failing LastRowUsed on a sheet
        ' with no used rows, reaches the caller as an exception.
        sGetLineCount = rPobjFile.Worksheet(vPstrPage).LastRowUsed.RowNumber()
    End Function

    Public Function sSetCellsFit( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFileSrc As Object, _
            ByRef vPstrPage As String _
            ) As Boolean

        On Error GoTo L1


        ' Returns True without changing the sheet.
        sSetCellsFit = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sSetCellsFit")
        Resume L0
    End Function

    Public Function sGetValue( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrPage As String, _
            ByVal vPlngPosRow As Integer, _
            ByVal vPlngPosCol As Integer _
            ) As String

        On Error GoTo L1

        ' The cell value is converted implicitly to String. If that conversion or the sheet lookup
        ' fails, the handler logs and resumes at L0, so the function returns Nothing.
        Dim s As String = rPobjFile.Worksheet(vPstrPage).Cell(vPlngPosRow, vPlngPosCol).Value

L0:
        On Error GoTo 0

        sGetValue = s
        Exit Function

L1:
        ErrAction("sGetValue")
        Resume L0
    End Function

    Public Function sMergeCells( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFileDst As Object, _
            ByVal vPstrPageDst As String, _
            ByVal vPlngStartRow As Integer, _
            ByVal vPlngStartCol As Integer, _
            ByVal vPlngMergeRowSize As Integer, _
            ByVal vPlngMergeColSize As Integer _
            ) As Boolean

        On Error GoTo L1
        ' The sizes count rows and columns from the start cell.
        rPobjFileDst.Worksheet(vPstrPageDst).Range(vPlngStartRow, vPlngStartCol, _
            vPlngStartRow + vPlngMergeRowSize - 1, vPlngStartCol + vPlngMergeColSize - 1).Merge()

        sMergeCells = True
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sMergeCells")
        Resume L0
    End Function

    Public Function sAddImage( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrPage As String, _
            ByVal vPlngPosRow As Integer, _
            ByVal vPlngPosCol As Integer, _
            ByVal dbl_add_x As Double, _
            ByVal dbl_add_y As Double, _
            ByVal dbl_size_x As Double, _
            ByVal dbl_size_y As Double, _
            ByVal str_imageFilename As String _
            ) As Boolean

        Try

            Dim ws As IXLWorksheet = rPobjFile.Worksheet(vPstrPage)
            Dim pic as IXLPicture = ws.AddPicture(str_imageFilename)
            ' A free-floating picture keeps its size and place when the rows and columns under it
            ' change size.
            pic.Placement = XLPicturePlacement.FreeFloating
            Dim oCell As IXLCell = rPobjFile.Worksheet(vPstrPage).Cell(vPlngPosRow, vPlngPosCol)
            ' The picture's top-left corner is moved to the target cell. Any failure, such as a
            ' missing image file, is swallowed, and True is returned regardless.
            pic.MoveTo(oCell)

        Catch ex As Exception
            ' pass
        End Try

        sAddImage = True
    End Function

    Public Function sAddOleObject( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrPage As String, _
            ByVal vPlngPosRow As Integer, _
            ByVal vPlngPosCol As Integer, _
            ByVal dbl_add_x As Double, _
            ByVal dbl_add_y As Double, _
            ByVal dbl_size_x As Double, _
            ByVal dbl_size_y As Double, _
            ByVal str_imageFilename As String _
            ) As Boolean

        ' ClosedXML has no OLE objects: the copied file is placed as a picture, as sAddImage does.
        sAddOleObject = sAddImage(rPclsApp, rPobjFile, vPstrPage, vPlngPosRow, vPlngPosCol, dbl_add_x, dbl_add_y, dbl_size_x, dbl_size_y, str_imageFilename)
    End Function


    Public Function sShowImage( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrPage As String, _
            ByVal vPstrImgId As String, _
            ByVal blnVisible As Boolean _
            ) As Boolean

        Try
            ' Pictures copied from the template keep their names; a hidden one is taken off the
            ' sheet, a shown one stays.
            Dim ws As IXLWorksheet = rPobjFile.Worksheet(vPstrPage)
            If Not blnVisible AndAlso ws.Pictures.Contains(vPstrImgId) Then
                ws.Pictures.Delete(vPstrImgId)
            End If
        Catch ex As Exception
            ' pass
        End Try

        ' Returns True even when the sheet lookup or the delete fails, because the Catch swallows
        ' the error.
        sShowImage = True
    End Function

    Public Function sSuperFont( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As XLWorkbook, _
            ByVal vPstrPage As String, _
            ByVal vPlngPosRow As Integer, _
            ByVal vPlngPosCol As Integer, _
            ByVal vPstrIndexes As String _
            ) As Boolean

        Try
            If String.IsNullOrEmpty(vPstrIndexes) Then
                Return True
            End If
            ' The list holds 1-based character positions, e.g. "2,3". A formula cell is left as it is.
            Dim oCell As IXLCell = rPobjFile.Worksheet(vPstrPage).Cell(vPlngPosRow, vPlngPosCol)
            ' A formula cell is skipped because its displayed text is computed, so there is no
            ' stored rich text to format.
            If oCell.HasFormula Then Return True
            Dim oText As IXLRichText = oCell.RichText
            For Each strIndex As String In vPstrIndexes.Split(",")
                ' Rich-text positions are 0-based, hence the -1. For "x2y" with the list "2", only
                ' the character "2" is raised. A position past the text fails into the Catch, and
                ' characters already raised stay raised.
                oText.Substring(CInt(strIndex) - 1, 1).SetVerticalAlignment(XLFontVerticalTextAlignmentValues.Superscript)
            Next
        Catch ex As Exception
            ' pass
        End Try

        sSuperFont = True
    End Function


    Public Function sExportPdf( _
            ByRef rPclsApp As z0xlsInfo, _
            ByRef rPobjFile As Object, _
            ByVal vPstrFileName As String _
            ) As Boolean

        On Error GoTo L1
        ' The saved workbook is converted by LibreOffice into the folder of vPstrFileName; the PDF
        ' takes the workbook's base name.
        Dim filepath As String = rPobjFile.CustomProperty("save_filename").Value
        Dim converterInfo As New ProcessStartInfo("soffice", "--headless --convert-to pdf --outdir """ & _
            Path.GetDirectoryName(Path.GetFullPath(vPstrFileName)) & """ """ & filepath & """")
        ' With shell execution off, soffice must be found as a program on the search path, not
        ' through a file association.
        converterInfo.UseShellExecute = False
        Dim converter = Process.Start(converterInfo)
        converter.WaitForExit()

        ' Success requires exit code 0 and that vPstrFileName exists afterwards. The PDF takes the
        ' base name of the saved workbook, so for a.xlsx, vPstrFileName must name a.pdf for the
        ' result to be True.
        sExportPdf = (converter.ExitCode = 0 And File.Exists(vPstrFileName))
L0:
        On Error GoTo 0
        Exit Function

L1:
        ErrAction("sExportPdf")
        Resume L0
    End Function

End Class
