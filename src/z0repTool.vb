' Runs a small report script: each named section of a per-process properties file holds lines such
' as cmd(a,b), and each line is sent to a handler that opens database result sets, computes named
' values or issues report commands through z0report. doPrint prepares the value and result-set
' collections and the report, then runs the startup section via ldoActionProc, which parses and
' caches a section and hands its lines to leditItem for dispatch. Handlers resolve arguments
' through getArgString, where "$name" reads a stored value and "@rs.field" reads a result-set
' column. Loop, iterate, subroutine and key-break handlers call ldoActionProc again, so sections
' nest and share all instance state. A False return stops the whole chain, leaving the reason in
' the error message, and doPrint releases everything whether or not the run succeeded.
Imports System.IO

Friend Class z0repTool
    Const LC_CLASS_NAME = "z0repTool"
    ''' <summary>
    ''' Holds the last failure text, always prefixed with the class name by lsetError; a later
    ''' successful run does not clear it.
    ''' </summary>
    Dim lvstr_errormessage As String
    Dim lvstr_pid As String
    Dim lvstr_filename As String
    ''' <summary>
    ''' Host object passed to doPrint and used late-bound: its getPid supplies the process id that
    ''' names the script file, and its dispatch receives "action" commands together with this
    ''' instance.
    ''' </summary>
    Dim lvcls_this As Object
    Dim lvstr_params As String
    ''' <summary>
    ''' Named script values, stored under lower-cased keys so "$Total" and "$total" address the same
    ''' entry; items keep their stored type (String or Double).
    ''' </summary>
    Dim lvcol_vals As Collection
    Dim lvcol_rss As Collection
    Dim lvbln_dbuse As Boolean
    Dim lvstr_defkeyorgpage As String
    Dim lvstr_defkeyheadarea As String
    Dim lvstr_defkeybodyarea As String
    Dim lvstr_deforgpage As String
    ''' <summary>
    ''' Head and body range corners are filled by defheadarea and defbodyarea; the body start row is
    ''' where pageopen restarts the output row, so the body area must be defined before pages are
    ''' opened.
    ''' </summary>
    Dim lvlng_defheadstartrow As Integer
    Dim lvlng_defheadstartcol As Integer
    Dim lvlng_defheadendrow As Integer
    Dim lvlng_defheadendcol As Integer
    Dim lvlng_defbodystartrow As Integer
    Dim lvlng_defbodystartcol As Integer
    Dim lvlng_defbodyendrow As Integer
    Dim lvlng_defbodyendcol As Integer
    ''' <summary>
    ''' Depth of the loop stack; slot 0 of lvcls_loops is never used because the first push goes to
    ''' index 1.
    ''' </summary>
    Dim lvlng_loopcount As Integer
    Dim lvcls_loops() As z0repToolLoopInfo
    ''' <summary>
    ''' Break record being configured while a "KeyInfo_" section runs; keyvalue and keybreakproc
    ''' write into it and need it set.
    ''' </summary>
    Dim lvcls_activekeybreak As z0repToolKeyInfo
    ''' <summary>
    ''' Count of pages opened; printreport does nothing while it is zero and getSheetCount reports
    ''' it.
    ''' </summary>
    Dim lvlng_pagecount As Integer
    ''' <summary>
    ''' Current output row: reset to the body start row by pageopen, advanced by putline and
    ''' published as the value "_row".
    ''' </summary>
    Dim lvlng_pagepos As Integer
    Dim lvcls_rep As z0report
    Dim lvcls_repinf As z0repInfo
    Dim lvcls_db As z0database
    Dim lvcls_str As New z0string
    Dim lvcls_prop As New z0property
    ''' <summary>
    ''' Cache of parsed sections, keyed by exact section name, each entry an Object array of {line
    ''' count, parsed lines}, so a section run many times in a loop is read from the file only once.
    ''' </summary>
    Dim lvobj_eventMap As New Hashtable
    ''' <summary>
    ''' Maps an image id given to tempimage to the PNG file written for it; putimage looks ids up
    ''' here.
    ''' </summary>
    Dim lvobj_imageMap As New Hashtable
    ''' <summary>
    ''' Grows with each image written so file names within one instance do not collide.
    ''' </summary>
    Dim lvint_imageCnt As Integer = 0
    Shared bDebugMode As Boolean = False
    ''' <summary>
    ''' Runs once, before the class is first used, and turns on per-command debug logging in
    ''' leditItem when the config entry debuglogfile is non-empty.
    ''' </summary>
    Shared Sub New()
        Dim strSetup As String = String.Empty
        Dim cls_prop As New z0property
        cls_prop.getString("config", "debuglogfile", strSetup)
        If Not String.Empty.Equals(strSetup) Then
            bDebugMode = True
        End If
    End Sub
    '' privates
    Private Sub Class_Terminate_Renamed()
        lunloadAllObjects()
    End Sub
    ''' <summary>
    ''' Overwrites any earlier message, so only the most recent failure is kept.
    ''' </summary>
    Private Sub lsetError(ByVal vpstr_value As String)
        lvstr_errormessage = "(z0repTool)->" & vpstr_value
    End Sub
    Private Sub lsetErrorException()
        lsetError("[Exception]" & Err.Description)
    End Sub
    ''' <summary>
    ''' A fresh collection per run discards every value from a previous doPrint.
    ''' </summary>
    Private Sub linitVals()
        lvcol_vals = New Collection
    End Sub
    Private Sub linitRss()
        lvcol_rss = New Collection
    End Sub
    ''' <summary>
    ''' Registers the key with an empty string, replacing any existing value.
    ''' </summary>
    Private Sub lregVal(ByVal vpstr_key As String)
        setValString(vpstr_key, "")
    End Sub
    ''' <summary>
    ''' Stores a result set under a lower-cased key, first closing one already stored there; errors
    ''' are suppressed so a missing key on Item or Remove is harmless. With an empty key nothing is
    ''' stored and the passed result set stays unclosed.
    ''' </summary>
    Private Sub lsetRs(ByVal vpstr_key As String, ByRef rpcls_rs As Object)
        Dim ls_rs As Object
        If vpstr_key <> "" Then
            On Error Resume Next
            ls_rs = lvcol_rss.Item(LCase(vpstr_key))
            If Not ls_rs Is Nothing Then
                lvcls_db.closeResultset(CType(ls_rs, z0dbResultset))
                ls_rs = Nothing
            End If
            lvcol_rss.Remove(LCase(vpstr_key))
            lvcol_rss.Add(rpcls_rs, LCase(vpstr_key))
            On Error GoTo 0
        End If
        ls_rs = Nothing
    End Sub
    ''' <summary>
    ''' Leaves cls_rs untouched when the key is empty or absent, so callers should pass it in as
    ''' Nothing.
    ''' </summary>
    Private Sub lgetRs(ByRef cls_rs As Object, ByVal vpstr_key As String)
        On Error Resume Next
        If Not vpstr_key = "" Then
            cls_rs = lvcol_rss.Item(LCase(vpstr_key))
        End If
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Grows the stack by one slot with ReDim Preserve and puts the loop at the new top; the first
    ''' push lands at index 1.
    ''' </summary>
    Private Function lloopPush(ByRef rpcls_loop As z0repToolLoopInfo) As Boolean
        lvlng_loopcount = lvlng_loopcount + 1
        ReDim Preserve lvcls_loops(lvlng_loopcount)
        lvcls_loops(lvlng_loopcount) = rpcls_loop
        lloopPush = True
    End Function
    ''' <summary>
    ''' Clears the top slot and lowers the depth; the array is not shrunk, so the next push reuses
    ''' the slot.
    ''' </summary>
    Private Function lloopPop() As Boolean
        lvcls_loops(lvlng_loopcount) = Nothing
        lvlng_loopcount = lvlng_loopcount - 1
        lloopPop = True
    End Function
    ''' <summary>
    ''' Sets the active break, runs the section "KeyInfo_&lt;id&gt;" whose keyvalue and keybreakproc
    ''' lines fill it in, then clears it; returns False when that section fails.
    ''' </summary>
    Private Function lloopKeyInfo(ByRef rpcls_break As z0repToolKeyInfo) As Boolean
        lvcls_activekeybreak = rpcls_break
        Dim str_defname = "KeyInfo_" & rpcls_break.strId
        If ldoActionProc(str_defname) Then
            lloopKeyInfo = True
        End If
        lvcls_activekeybreak = Nothing
    End Function
    Private Function lloopKeyNewValue(ByVal vplng_no As Integer) As Boolean
        With CType(lvcls_loops(lvlng_loopcount).clsBreaks(vplng_no), z0repToolKeyInfo)
            Dim str_newkey As String = ""
            Dim lng_cnt As Integer
            For lng_cnt = 0 To .lngKeyCount - 1
                str_newkey = str_newkey & ":" & getArgString(.strKeys(lng_cnt))
            Next
            .strNewKey = str_newkey
        End With
    End Function
    ''' <summary>
    ''' lloopKeyBreakProcs
    ''' </summary>
    ''' <param name="rpcls_loop">(ByRef) rpcls_loop as z0repToolLoopInfo</param>
    ''' <param name="vpbln_break">Optional. Default Nothing. (ByVal) vpbln_break as Boolean</param>
    Private Function lloopKeyBreakProcs(ByRef rpcls_loop As z0repToolLoopInfo, Optional ByVal vpbln_break As Boolean = Nothing) As Boolean
        ' Three passes keep sections properly nested: compute every new key, then close changed
        ' breaks from innermost (last) to outermost, then open changed breaks from outermost to
        ' innermost. vpbln_break True is the end-of-data flush, where every new key is blanked.
        Dim i_cnt As Integer
        ' On the flush each new key becomes "", so every break counts as changed and no begin
        ' section can run.
        For i_cnt = 0 To rpcls_loop.lngBreakCount - 1
            With CType(rpcls_loop.clsBreaks(i_cnt), z0repToolKeyInfo)
                If vpbln_break Then
                    .strNewKey = ""
                Else
                    lloopKeyNewValue(i_cnt)
                End If
            End With
        Next
        ' An end section runs only when a previous key exists, so no end runs before the first
        ' row; a failing section stops without touching the remaining breaks.
        For i_cnt = rpcls_loop.lngBreakCount - 1 To 0 Step -1
            With CType(rpcls_loop.clsBreaks(i_cnt), z0repToolKeyInfo)
                If vpbln_break Or .strNowKey <> .strNewKey Then
                    If .strNowKey <> "" Then
                        If Not ldoActionProc(.strSecend) Then Exit Function
                    End If
                End If
            End With
        Next
        ' On the first row every break moves from "" to its key, so every begin section runs once,
        ' outermost first.
        For i_cnt = 0 To rpcls_loop.lngBreakCount - 1
            With CType(rpcls_loop.clsBreaks(i_cnt), z0repToolKeyInfo)
                If vpbln_break Or .strNowKey <> .strNewKey Then
                    If .strNewKey <> "" Then
                        If Not ldoActionProc(.strSecbegin) Then Exit Function
                    End If
                    ' Stored even when the new key is blank, so after the flush each break is back
                    ' at "" and a rerun of the loop starts clean.
                    .strNowKey = .strNewKey
                End If
            End With
        Next
        lloopKeyBreakProcs = True
    End Function
    ''' <summary>
    ''' Removes items from the end so the remaining indexes stay valid while the loop runs.
    ''' </summary>
    Private Sub lunloadVals()
        Dim lng_cnt As Integer
        Dim lng_max As Integer
        If Not lvcol_vals Is Nothing Then
            lng_max = lvcol_vals.Count
            If lng_max > 0 Then
                For lng_cnt = lng_max To 1 Step -1
                    lvcol_vals.Remove(lng_cnt)
                Next
            End If
            lvcol_vals = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Closes each result set through the database object before removing it, so lvcls_db has to
    ''' still exist; lunloadAllObjects calls this before disconnecting.
    ''' </summary>
    Private Sub lunloadRss()
        Dim lng_cnt As Integer
        If Not lvcol_rss Is Nothing Then
            Dim lng_max As Integer = lvcol_rss.Count
            If lng_max > 0 Then
                For lng_cnt = lng_max To 1 Step -1
                    lvcls_db.closeResultset(CType(lvcol_rss.Item(lng_cnt), z0dbResultset))
                    lvcol_rss.Remove(lng_cnt)
                Next
            End If
            lvcol_rss = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Order matters: result sets are closed while the connection is still open, and values are
    ''' dropped last.
    ''' </summary>
    Private Sub lunloadAllObjects()
        lunloadRss()
        If Not lvcls_db Is Nothing Then
            lvcls_db.disconnect()
            lvcls_db = Nothing
        End If
        lunloadVals()
    End Sub
    ''' <summary>
    ''' Recognises "$name" and returns "name"; any other text returns False and leaves str_key
    ''' unchanged, which callers then pass on as an empty key.
    ''' </summary>
    Private Function lgetValKey(ByRef str_key As String, ByVal vpstr_value As String) As Boolean
        If Left(vpstr_value, 1) = "$" Then
            lgetValKey = True
            str_key = Mid(vpstr_value, 2)
        End If
    End Function
    Private Function lgetRsKey(ByRef str_key As String, ByRef str_field As String, ByVal vpstr_value As String) As Boolean
        If Left(vpstr_value, 1) = "@" Then
            lgetRsKey = True
            str_key = Mid(vpstr_value, 2)
            Dim int_pos As Short = InStr(1, str_key, ".")
            If int_pos < 1 Then
                str_field = ""
            Else
                str_field = Mid(str_key, int_pos + 1)
                str_key = Left(str_key, int_pos - 1)
            End If
        End If
    End Function
    ''' <summary>
    ''' Creates a new report and its info record each run; the pid identifies the report to
    ''' initReport.
    ''' </summary>
    Private Function lrepInit() As Boolean
        lvcls_rep = New z0report
        lvcls_repinf = New z0repInfo
        If Not lvcls_rep.initReport(lvcls_repinf, lvstr_pid) Then Exit Function
        lrepInit = True
    End Function
    ''' <summary>
    ''' Only acts if a report was created, so it can run after an early failure in doPrint.
    ''' </summary>
    Private Sub lrepTerm()
        If Not lvcls_rep Is Nothing Then
            lvcls_rep.termReport(lvcls_repinf)
            lvcls_repinf = Nothing
            lvcls_rep = Nothing
        End If
    End Sub
    ''' <summary>
    ''' The first argument is converted from text to Boolean; when False no connection is made and
    ''' lvcls_db stays Nothing, so database commands need a prior dbuse with True.
    ''' </summary>
    Private Function leditDbuse(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        lvbln_dbuse = vpstr_params(0)
        If lvbln_dbuse Then
            lvcls_db = z1daoFactory.getDao()
            If Not lvcls_db.connect() Then
                lsetError(lvcls_db.getLastError)
                Exit Function
            End If
        End If
        leditDbuse = True
    End Function
    Private Function leditDbselect(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim ls_str_key As String = String.Empty
        Dim str_field As String = String.Empty
        Dim str_param_key As String = String.Empty
        Dim ls_rs As Object = z1daoFactory.getDbResultset()
        Dim str_filename As String = vpstr_params(0)
        lgetRsKey(ls_str_key, str_field, vpstr_params(1))
        If vplng_paramcount > 2 Then
            lgetValKey(str_param_key, vpstr_params(2))
        End If
        If Not lvcls_db.openResultsetFile(ls_rs, lvstr_pid, str_filename, getValString(str_param_key)) Then
            lsetError(lvcls_db.getLastError)
            Exit Function
        End If
        Call lsetRs(ls_str_key, ls_rs)
        leditDbselect = True
    End Function
    ''' <summary>
    ''' Arguments are a procedure name, input names and input values each joined by Chr(8), and
    ''' output names joined the same way, all resolved through getArgString; every name is prefixed
    ''' with "@" before the call.
    ''' </summary>
    Private Function leditDbprocedure(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim i_cnt As Integer
        Dim str_param_keys As String
        Dim str_param_key() As String = Nothing
        Dim str_param_vals As String
        Dim str_param_val() As String = Nothing
        Dim str_samp_keys As String
        Dim str_samp_key() As String = Nothing
        Dim lng_paramcount As Integer
        Dim str_procname As String
        Dim lng_samp_count As Integer
        Dim str_param_name() As Object
        Dim str_param_value() As Object
        Dim str_samp_name() As Object
        Dim str_samp_value() As Object = Nothing
        str_procname = getArgString(vpstr_params(0))
        str_param_keys = getArgString(vpstr_params(1))
        str_param_vals = getArgString(vpstr_params(2))
        ' Trailing delimiters are cut so the split does not produce an empty last element; "a"
        ' Chr(8) "b" Chr(8) yields two names, not three.
        If Right(str_param_keys, 1) = Chr(8) Then
            str_param_keys = Left(str_param_keys, Len(str_param_keys) - 1)
        End If
        Call lvcls_str.split_Renamed(str_param_keys, Chr(8), str_param_key)
        If Right(str_param_vals, 1) = Chr(8) Then
            str_param_vals = Left(str_param_vals, Len(str_param_vals) - 1)
        End If
        Call lvcls_str.split_Renamed(str_param_vals, Chr(8), str_param_val)
        lng_paramcount = lvcls_str.getArraySize(str_param_key, 1)
        ' Input values are paired with input names by position, so the value list needs at least
        ' as many entries as the name list.
        If lng_paramcount > 0 Then
            ReDim str_param_name(lng_paramcount - 1)
            ReDim str_param_value(lng_paramcount - 1)
            For i_cnt = 0 To lng_paramcount - 1
                str_param_name(i_cnt) = "@" & str_param_key(i_cnt)
                str_param_value(i_cnt) = str_param_val(i_cnt)
            Next
        Else
            str_param_name = Nothing
            str_param_value = Nothing
        End If
        str_samp_keys = getArgString(vpstr_params(3))
        If Right(str_samp_keys, 1) = Chr(8) Then
            str_samp_keys = Left(str_samp_keys, Len(str_samp_keys) - 1)
        End If
        Call lvcls_str.split_Renamed(str_samp_keys, Chr(8), str_samp_key)
        lng_samp_count = lvcls_str.getArraySize(str_samp_key, 1)
        If lng_samp_count > 0 Then
            ReDim str_samp_name(lng_samp_count - 1)
            ReDim str_samp_value(lng_samp_count - 1)
            For i_cnt = 0 To lng_samp_count - 1
                str_samp_name(i_cnt) = "@" & str_samp_key(i_cnt)
            Next
        Else
            str_samp_name = Nothing
            str_samp_value = Nothing
        End If
        ' The output array is sized from the output names and filled by doProcedure.
        If Not lvcls_db.doProcedure(str_procname, lng_paramcount, str_param_name, str_param_value, lng_samp_count, str_samp_name, str_samp_value) Then
            lsetError(lvcls_db.getLastError())
            Exit Function
        End If
        ' The first output is read as a status: anything other than 0 stops the run with an error
        ' that carries the second output.
        If str_samp_value(0) <> 0 Then
            lsetError("PRNURIDEN_PROC[" & str_samp_value(1) & "]")
            Exit Function
        End If
        leditDbprocedure = True
    End Function
    ''' <summary>
    ''' Binds the run's parameter string, split by z0repUtils, to the names in this command by
    ''' position; names are used as keys exactly as written, without a "$". With names a,b,c and two
    ''' parameters, c becomes "".
    ''' </summary>
    Private Function leditInitparam(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim cls_util As New z0repUtils
        Dim i_cnt As Integer
        Dim lng_max As Int32
        Dim str_param() As String = Nothing
        cls_util.getParams(lvstr_params, str_param)
        ' UBound fails when no parameters were split; the error is suppressed and lng_max stays 0,
        ' so every name gets "".
        On Error Resume Next
        lng_max = UBound(str_param) + 1
        On Error GoTo 0
        For i_cnt = 0 To vplng_paramcount - 1
            Call lregVal(vpstr_params(i_cnt))
            If i_cnt < lng_max Then
                setValString(vpstr_params(i_cnt), str_param(i_cnt))
            Else
                setValString(vpstr_params(i_cnt), "")
            End If
        Next
        leditInitparam = True
    End Function
    Private Function leditFilename(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        If Not lvcls_rep.setFilename(lvcls_repinf, getArgString(vpstr_params(0))) Then Exit Function
        leditFilename = True
    End Function
    ''' <summary>
    ''' Resolves the page key and looks up its template text in the "define" entries; that text is
    ''' what pageopen and resetorg send.
    ''' </summary>
    Private Function leditDeforgpage(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        lvstr_defkeyorgpage = getArgString(vpstr_params(0))
        If Not lvcls_rep.getDefString(lvcls_repinf, "define", lvstr_defkeyorgpage, lvstr_deforgpage) Then Exit Function
        leditDeforgpage = True
    End Function
    ''' <summary>
    ''' Uses the fourth argument as page key when the second and third resolve to equal text,
    ''' otherwise the first; "a","x","x","b" picks "b".
    ''' </summary>
    Private Function leditChgorgpage(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim str_cond1 As String
        Dim str_cond2 As String
        lvstr_defkeyorgpage = getArgString(vpstr_params(0))
        str_cond1 = getArgString(vpstr_params(1))
        str_cond2 = getArgString(vpstr_params(2))
        If str_cond1 = str_cond2 Then
            lvstr_defkeyorgpage = getArgString(vpstr_params(3))
        End If
        If Not lvcls_rep.getDefString(lvcls_repinf, "define", lvstr_defkeyorgpage, lvstr_deforgpage) Then Exit Function
        leditChgorgpage = True
    End Function
    ''' <summary>
    ''' Reads the corner rows and columns of the named range into the head fields.
    ''' </summary>
    Private Function leditDefheadarea(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        lvstr_defkeyheadarea = getArgString(vpstr_params(0))
        If Not lvcls_rep.getDefRange(lvcls_repinf, "name", lvstr_defkeyheadarea, lvlng_defheadstartrow, lvlng_defheadstartcol, lvlng_defheadendrow, lvlng_defheadendcol) Then Exit Function
        ' Published as values so script lines can read them as "$_headstartrow" and the like.
        Call setValNumber("_headstartrow", lvlng_defheadstartrow)
        Call setValNumber("_headstartcol", lvlng_defheadstartcol)
        Call setValNumber("_headendrow", lvlng_defheadendrow)
        Call setValNumber("_headendcol", lvlng_defheadendcol)
        leditDefheadarea = True
    End Function
    Private Function leditDefbodyarea(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        lvstr_defkeybodyarea = getArgString(vpstr_params(0))
        If Not lvcls_rep.getDefRange(lvcls_repinf, "name", lvstr_defkeybodyarea, lvlng_defbodystartrow, lvlng_defbodystartcol, lvlng_defbodyendrow, lvlng_defbodyendcol) Then Exit Function
        Call setValNumber("_bodystartrow", lvlng_defbodystartrow)
        Call setValNumber("_bodystartcol", lvlng_defbodystartcol)
        Call setValNumber("_bodyendrow", lvlng_defbodyendrow)
        Call setValNumber("_bodyendcol", lvlng_defbodyendcol)
        leditDefbodyarea = True
    End Function
    Private Function leditDstpath(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        If Not lvcls_rep.setDstPath(lvcls_repinf, getArgString(vpstr_params(0))) Then Exit Function
        leditDstpath = True
    End Function
    ''' <summary>
    ''' Maps a logical printer id to the config entry "printer." plus the upper-cased id; a missing
    ''' or blank entry leaves the printer unchanged and still succeeds.
    ''' </summary>
    Private Function leditPrinterid(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim str_value As String = String.Empty
        lvcls_prop.getString("config", "printer." & UCase(getArgString(vpstr_params(0))), str_value)
        If Trim(str_value) <> "" Then
            If Not lvcls_rep.setPrinterId(lvcls_repinf, str_value) Then Exit Function
        End If
        leditPrinterid = True
    End Function
    Private Function leditDstprefix(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        If Not lvcls_rep.putCmdSetDstPrefix(lvcls_repinf, getArgString(vpstr_params(0))) Then Exit Function
        leditDstprefix = True
    End Function
    ''' <summary>
    ''' Resets a "$name" to an empty string; an argument without "$" is ignored.
    ''' </summary>
    Private Function leditNew(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim str_key As String = String.Empty
        If lgetValKey(str_key, vpstr_params(0)) Then
            lregVal(str_key)
        End If
        leditNew = True
    End Function
    ''' <summary>
    ''' Appends a value to the parameter list held in "$name" through z0string.addParam.
    ''' </summary>
    Private Function leditAddparam(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim str_key As String = String.Empty
        If lgetValKey(str_key, vpstr_params(0)) Then
            Dim val As String = getArgString(vpstr_params(1))
            ' With exactly two arguments the value is passed through getSqlString, which needs an
            ' open database; a third argument of any content keeps it as given.
            If vpstr_params.Length > 2 Then
            Else
                val = lvcls_db.getSqlString(val)
            End If
            setValString(str_key, lvcls_str.addParam(getValString(str_key), val))
        End If
        leditAddparam = True
    End Function
    ''' <summary>
    ''' Val reads the leading number, so "12abc" stores 12 and non-numeric text stores 0; a target
    ''' without "$" gives an empty key, which setValNumber ignores.
    ''' </summary>
    Private Function leditSetdouble(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim str_key As String = String.Empty
        lgetValKey(str_key, vpstr_params(0))
        setValNumber(str_key, Val(getArgString(vpstr_params(1))))
        leditSetdouble = True
    End Function
    ''' <summary>
    ''' An absent target reads as 0, so the first sum just stores the operand.
    ''' </summary>
    Private Function leditSum(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim str_key As String = String.Empty
        lgetValKey(str_key, vpstr_params(0))
        setValNumber(str_key, getValNumber(str_key) + Val(getArgString(vpstr_params(1))))
        leditSum = True
    End Function
    ''' <summary>
    ''' Divides and truncates or rounds to a number of decimals, by default 2. For 10 and 3 with 100
    ''' as multiplier: mode 0 gives Int(333.33)/100 = 3.33, mode 1 gives Int(333.33+0.99999)/100 =
    ''' 3.34, mode 2 gives Int(333.83)/100 = 3.33.
    ''' </summary>
    Private Function leditRealDiv(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim dbl_val As Double
        Dim str_key As String = String.Empty
        Dim i_digit As Short = 0
        Dim lng_mul As Integer = 1
        Dim idx As Short
        lgetValKey(str_key, vpstr_params(0))
        ' The fifth argument, taken literally rather than resolved, sets the decimals; its absence
        ' means 2.
        If vplng_paramcount <= 4 Then
            i_digit = 2
        Else
            i_digit = Val(vpstr_params(4))
        End If
        For idx = 1 To i_digit
            lng_mul = lng_mul * 10
        Next
        Dim dbl_left As Double
        Dim dbl_right As Double
        dbl_left = Val(getArgString(vpstr_params(1)))
        dbl_right = Val(getArgString(vpstr_params(2)))
        ' A zero divisor stores 0 instead of dividing.
        If dbl_right = 0 Then
            setValNumber(str_key, 0)
            leditRealDiv = True
            Exit Function
        End If
        ' The mode is the fourth argument as written; a mode other than 0, 1 or 2 stores 0.
        If vpstr_params(3) = 0 Then
            dbl_val = Int(dbl_left * lng_mul / dbl_right) / lng_mul
        ElseIf vpstr_params(3) = 1 Then
            dbl_val = Int(dbl_left * lng_mul / dbl_right + 0.99999) / lng_mul
        ElseIf vpstr_params(3) = 2 Then
            dbl_val = Int(dbl_left * lng_mul / dbl_right + 0.5) / lng_mul
        End If
        setValNumber(str_key, dbl_val)
        leditRealDiv = True
    End Function
    ''' <summary>
    ''' Stores 1, -1 or 0 as the first number is larger, smaller or equal; both sides are parsed
    ''' with Val, so "abc" compares as 0.
    ''' </summary>
    Private Function leditCompare(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim str_key As String = String.Empty
        lgetValKey(str_key, vpstr_params(0))
        Dim dbl_left As Double = Val(getArgString(vpstr_params(1)))
        Dim dbl_right As Double = Val(getArgString(vpstr_params(2)))
        If dbl_left > dbl_right Then
            setValNumber(str_key, 1)
        ElseIf dbl_left < dbl_right Then
            setValNumber(str_key, -1)
        Else
            setValNumber(str_key, 0)
        End If
        leditCompare = True
    End Function
    ''' <summary>
    ''' Multiplies and truncates or rounds to a number of decimals, by default 0. For 2.5 times 3 =
    ''' 7.5: mode 0 gives 7, mode 1 gives Int(8.49999) = 8, mode 2 gives Int(8.0) = 8.
    ''' </summary>
    Private Function leditMulti(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim dbl_val As Double
        Dim str_key As String = String.Empty
        Dim i_digit As Short = 0
        Dim lng_mul As Integer = 1
        Dim idx As Short
        lgetValKey(str_key, vpstr_params(0))
        Dim dbl_left As Double
        Dim dbl_right As Double
        dbl_left = Val(getArgString(vpstr_params(1)))
        dbl_right = Val(getArgString(vpstr_params(2)))
        ' Here the decimal count defaults to 0 and the mode argument is resolved through
        ' getArgString, unlike realdiv.
        If vplng_paramcount <= 4 Then
            i_digit = 0
        Else
            i_digit = Val(vpstr_params(4))
        End If
        For idx = 1 To i_digit
            lng_mul = lng_mul * 10
        Next
        Dim lng_kbn As Integer
        lng_kbn = Val(getArgString(vpstr_params(3)))
        If lng_kbn = 0 Then
            dbl_val = Int(Val(dbl_left) * Val(dbl_right) * lng_mul) / lng_mul
        ElseIf lng_kbn = 1 Then
            dbl_val = Int(Val(dbl_left) * Val(dbl_right) * lng_mul + 0.99999) / lng_mul
        ElseIf lng_kbn = 2 Then
            dbl_val = Int(Val(dbl_left) * Val(dbl_right) * lng_mul + 0.5) / lng_mul
        End If
        setValNumber(str_key, dbl_val)
        leditMulti = True
    End Function
    ''' <summary>
    ''' An absent target reads as 0, so subtracting 5 from a new key stores -5.
    ''' </summary>
    Private Function leditDiff(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim str_key As String = String.Empty
        lgetValKey(str_key, vpstr_params(0))
        setValNumber(str_key, getValNumber(str_key) - Val(getArgString(vpstr_params(1))))
        leditDiff = True
    End Function
    ''' <summary>
    ''' Stores the quotient and remainder of the first two numbers into the "$" keys given third and
    ''' fourth.
    ''' </summary>
    Private Function leditDiv(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim str_key1, str_key2 As String
        str_key1 = String.Empty
        str_key2 = String.Empty
        lgetValKey(str_key1, vpstr_params(2))
        lgetValKey(str_key2, vpstr_params(3))
        Dim dbl_left, dbl_right As Double
        dbl_left = Val(getArgString(vpstr_params(0)))
        dbl_right = Val(getArgString(vpstr_params(1)))
        ' Int rounds toward minus infinity: 17 and 5 give 3 and 2, while -17 and 5 give -4 and -2
        ' because Mod takes the sign of the dividend.
        If dbl_right <> 0 Then
            setValNumber(str_key1, Int(dbl_left / dbl_right))
            setValNumber(str_key2, dbl_left Mod dbl_right)
        Else
            setValNumber(str_key1, 0)
            setValNumber(str_key2, 0)
        End If
        leditDiv = True
    End Function
    ''' <summary>
    ''' Stores -1, 1 or 0 as compare does, with the same Val parsing.
    ''' </summary>
    Private Function leditCmp(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim str_key As String = String.Empty
        lgetValKey(str_key, vpstr_params(0))
        Dim dbl_left, dbl_right As Double
        dbl_left = Val(getArgString(vpstr_params(1)))
        dbl_right = Val(getArgString(vpstr_params(2)))
        Dim dbl_val As Double
        If dbl_left < dbl_right Then
            dbl_val = -1
        ElseIf dbl_left > dbl_right Then
            dbl_val = 1
        Else
            dbl_val = 0
        End If
        setValNumber(str_key, dbl_val)
        leditCmp = True
    End Function
    ''' <summary>
    ''' Joins the resolved arguments after the target in order, so "$a","x","$b" stores "x" followed
    ''' by the value of b.
    ''' </summary>
    Private Function leditConcatenate(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim i_cnt As Integer
        Dim str_target As String = String.Empty
        lgetValKey(str_target, vpstr_params(0))
        Dim ws As String = ""
        For i_cnt = 1 To vplng_paramcount - 1
            ws = ws & getArgString(vpstr_params(i_cnt))
        Next
        setValString(str_target, ws)
        leditConcatenate = True
    End Function
    ''' <summary>
    ''' Position and length are parsed with Val and handed to z0string.midValue.
    ''' </summary>
    Private Function leditSubstring(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim len_cnt As Integer
        Dim pos_cnt As Integer
        Dim str_key As String = String.Empty
        lgetValKey(str_key, vpstr_params(0))
        Dim ws As String = getArgString(vpstr_params(1))
        pos_cnt = Val(getArgString(vpstr_params(2)))
        len_cnt = Val(getArgString(vpstr_params(3)))
        ws = lvcls_str.midValue(ws, pos_cnt, len_cnt)
        setValString(str_key, ws)
        leditSubstring = True
    End Function
    ''' <summary>
    ''' The format pattern is taken literally; empty input is stored as empty without formatting.
    ''' </summary>
    Private Function leditFormatstring(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim str_key As String = String.Empty
        lgetValKey(str_key, vpstr_params(0))
        Dim ws As String = getArgString(vpstr_params(1))
        If ws <> "" Then
            ws = Format(ws, vpstr_params(2))
        End If
        setValString(str_key, ws)
        leditFormatstring = True
    End Function
    ''' <summary>
    ''' Arguments after the tested value are match/result pairs, with an optional default last. For
    ''' value "C" with pairs A/1, B/2 and default x, the count is 7; no pair matches, so x is
    ''' stored.
    ''' </summary>
    Private Function leditCase(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim i_cnt As Integer
        Dim str_key As String = String.Empty
        lgetValKey(str_key, vpstr_params(0))
        Dim ws_val As String = getArgString(vpstr_params(1))
        Dim ws_tmp As String = ""
        ' With an even count there is no default and an unmatched value stores "".
        For i_cnt = 2 To vplng_paramcount - 1 Step 2
            If i_cnt < vplng_paramcount - 1 Then
                If ws_val = getArgString(vpstr_params(i_cnt)) Then
                    ws_tmp = getArgString(vpstr_params(i_cnt + 1))
                    Exit For
                End If
            Else
                ws_tmp = getArgString(vpstr_params(i_cnt))
            End If
        Next
        setValString(str_key, ws_tmp)
        leditCase = True
    End Function
    ''' <summary>
    ''' Splits the text into lines of the given length through z0string.getMultiline and stores the
    ''' zero-based line requested.
    ''' </summary>
    Private Function leditMultiline(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim lng_len As Integer
        Dim lng_max As Integer
        Dim lng_line As Integer
        Dim str_key As String = String.Empty
        Dim ws_val() As String = Nothing
        Dim ws1, ws2 As String
        ws2 = String.Empty
        lgetValKey(str_key, vpstr_params(0))
        ws1 = getArgString(vpstr_params(1))
        lng_len = Val(getArgString(vpstr_params(2)))
        lng_line = Val(getArgString(vpstr_params(3)))
        lvcls_str.getMultiline(ws1, lng_len, lng_max, ws_val)
        ' A line index at or past the number of lines stores "", so a template can ask for a fixed
        ' number of lines whatever the text length.
        If lng_line < lng_max Then
            ws2 = ws_val(lng_line)
        End If
        setValString(str_key, ws2)
        leditMultiline = True
    End Function
    ''' <summary>
    ''' Column comes before row in the arguments and in the report call.
    ''' </summary>
    Private Function leditPutcell(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim int_col As Integer
        Dim int_row As Integer
        Dim str_value As String
        int_col = Val(getArgString(vpstr_params(0)))
        int_row = Val(getArgString(vpstr_params(1)))
        str_value = getArgString(vpstr_params(2))
        ' Text holding CRLF is passed through getCsvString before being sent.
        If InStr(str_value, vbCrLf) > 0 Then
            str_value = lvcls_str.getCsvString(str_value)
        End If
        If Not lvcls_rep.putCmdSetValue(lvcls_repinf, int_col, int_row, str_value) Then Exit Function
        leditPutcell = True
    End Function
    ''' <summary>
    ''' Places an image written earlier by tempimage, looked up by id; position and size are parsed
    ''' with Val.
    ''' </summary>
    Private Function leditPutImage(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim lng_left, lng_top As Double
        Dim lng_width, lng_height As Double
        Dim lng_row, lng_cell As Integer
        Dim str_filename As String
        lng_cell = Val(getArgString(vpstr_params(0)))
        lng_row = Val(getArgString(vpstr_params(1)))
        lng_left = Val(getArgString(vpstr_params(2)))
        lng_top = Val(getArgString(vpstr_params(3)))
        lng_width = Val(getArgString(vpstr_params(4)))
        lng_height = Val(getArgString(vpstr_params(5)))
        Dim strImageId As String = getArgString(vpstr_params(6))
        ' An unknown id, for example one whose database field was empty, places nothing and still
        ' succeeds.
        If lvobj_imageMap.ContainsKey(strImageId) Then
            str_filename = lvobj_imageMap.Item(strImageId)
            If Not lvcls_rep.putCmdAddImage(lvcls_repinf, lng_cell, lng_row, lng_left, lng_top, lng_width, lng_height, str_filename) Then Exit Function
        End If
        leditPutImage = True
    End Function
    Private Function leditShowImage(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim str_path As String
        Dim str_name As String
        str_path = getArgString(vpstr_params(0))
        str_name = getArgString(vpstr_params(1))
        If Not lvcls_rep.putCmdShowImage(lvcls_repinf, str_path, str_name) Then Exit Function
        leditShowImage = True
    End Function
    Private Function leditPutOle(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim lng_left, lng_top As Double
        Dim lng_width, lng_height As Double
        Dim lng_row, lng_cell As Integer
        Dim str_filename As String
        lng_cell = Val(getArgString(vpstr_params(0)))
        lng_row = Val(getArgString(vpstr_params(1)))
        lng_left = Val(getArgString(vpstr_params(2)))
        lng_top = Val(getArgString(vpstr_params(3)))
        lng_width = Val(getArgString(vpstr_params(4)))
        lng_height = Val(getArgString(vpstr_params(5)))
        str_filename = getArgString(vpstr_params(6))
        If Not lvcls_rep.putCmdAddOle(lvcls_repinf, lng_cell, lng_row, lng_left, lng_top, lng_width, lng_height, str_filename) Then Exit Function
        leditPutOle = True
    End Function
    Private Function leditTempImage(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim str_value As String = String.Empty
        Dim str_field As String = String.Empty
        Dim ls_rs As Object = Nothing
        Dim str_param_key As String
        Dim str_filename As String
        str_param_key = vpstr_params(0)
        Call lgetRsKey(str_value, str_field, vpstr_params(1))
        Call lgetRs(ls_rs, str_value)
        Dim b_bytea() As Byte
        ' The field bytes are hex text that decodeDbBytea turns into the binary image.
        b_bytea = lvcls_db.getByteaValue(ls_rs, str_field)
        If Not b_bytea Is Nothing Then
            lvint_imageCnt += 1
            ' The name joins the data path, the report SID and the counter, such as
            ' SID_image_3.png for the third image.
            str_filename = lvcls_repinf.strPathDat & lvcls_repinf.strSID & "_image_" & lvint_imageCnt & ".png"
            Dim b_decode() As Byte = decodeDbBytea(b_bytea)
            File.WriteAllBytes(str_filename, b_decode)
            If lvobj_imageMap.ContainsKey(str_param_key) Then
                lvobj_imageMap.Remove(str_param_key)
            End If
            lvobj_imageMap.Add(str_param_key, str_filename)
        Else
            ' An empty field drops any earlier mapping for the id, so a later putimage for it
            ' places nothing rather than a previous row's image.
            Try
                If lvobj_imageMap.ContainsKey(str_param_key) Then
                    lvobj_imageMap.Remove(str_param_key)
                End If
            Catch ex As Exception
            End Try
        End If
        leditTempImage = True
    End Function
    ''' <summary>
    ''' An empty colour skips the command and still succeeds.
    ''' </summary>
    Private Function leditSetcellBgcolor(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim int_col As Integer
        Dim int_row As Integer
        Dim str_color As String
        int_col = Val(getArgString(vpstr_params(0)))
        int_row = Val(getArgString(vpstr_params(1)))
        str_color = getArgString(vpstr_params(2))
        If str_color <> "" Then
            If Not lvcls_rep.putCmdSetcellBgcolor(lvcls_repinf, int_col, int_row, str_color) Then Exit Function
        End If
        leditSetcellBgcolor = True
    End Function
    ''' <summary>
    ''' Expands each "\x" escape followed by two hex digits into one character before sending;
    ''' "\x41" becomes "A". The leading "=" is added here, so script text leaves it out.
    ''' </summary>
    Private Function leditPutformula(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim int_col As Integer
        Dim int_row As Integer
        Dim str_value As String
        int_col = Val(getArgString(vpstr_params(0)))
        int_row = Val(getArgString(vpstr_params(1)))
        str_value = getArgString(vpstr_params(2))
        Do While True
            Dim i_question As Integer = str_value.IndexOf("\x")
            Dim i_val As Integer
            Dim current_str As String
            Dim target_str As String
            If i_question < 0 Then
                Exit Do
            Else
                current_str = str_value.Substring(i_question + 2, 2)
                i_val = Val("&H" & current_str)
                target_str = str_value.Substring(i_question, 4)
                ' Replace changes every copy of the same escape in one step, and the loop repeats
                ' until no "\x" remains.
                str_value = str_value.Replace(target_str, New String(Chr(i_val), 1))
            End If
        Loop
        If Not lvcls_rep.putCmdSetFormula(lvcls_repinf, int_col, int_row, "=" & str_value) Then Exit Function
        leditPutformula = True
    End Function
    Private Function leditSuperFont(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim int_col As Integer
        Dim int_row As Integer
        Dim str_value As String
        int_col = Val(getArgString(vpstr_params(0)))
        int_row = Val(getArgString(vpstr_params(1)))
        str_value = getArgString(vpstr_params(2))
        If Not lvcls_rep.putCmdSuperFont(lvcls_repinf, int_col, int_row, str_value) Then Exit Function
        leditSuperFont = True
    End Function
    ''' <summary>
    ''' Builds one CSV line from all arguments and writes it as a data line.
    ''' </summary>
    Private Function leditPutline(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim i_cnt As Integer
        Dim ws_buffer As String = ""
        For i_cnt = 0 To vplng_paramcount - 1
            ' An argument ending in "#" is resolved without the "#" and written in numeric CSV
            ' form; other arguments are written as CSV strings.
            Dim ws As String = getCsvValue(vpstr_params(i_cnt))
            If i_cnt = 0 Then
                ws_buffer = ws
            Else
                lvcls_str.addCsv(ws_buffer, ws)
            End If
        Next
        If Not lvcls_rep.putDatLine(lvcls_repinf, ws_buffer) Then Exit Function
        ' Advances the output row after every written line and publishes it as "_row".
        lvlng_pagepos = lvlng_pagepos + 1
        Call setValNumber("_row", lvlng_pagepos)
        leditPutline = True
    End Function
    ''' <summary>
    ''' Maps left, center and right, in any letter case, to positions 1, 2 and 3; any other word
    ''' leaves position 0.
    ''' </summary>
    Private Function leditPutheader(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim lng_pos As Integer
        Dim str_location As String
        str_location = getArgString(vpstr_params(0))
        Select Case LCase(str_location)
            Case "left"
                lng_pos = 1
            Case "center"
                lng_pos = 2
            Case "right"
                lng_pos = 3
            Case Else
        End Select
        Dim str_value As String
        str_value = getArgString(vpstr_params(1))
        If Not lvcls_rep.putCmdSetHeader(lvcls_repinf, lng_pos, str_value) Then Exit Function
        leditPutheader = True
    End Function
    ''' <summary>
    ''' Same position mapping as putheader, for the footer.
    ''' </summary>
    Private Function leditPutfooter(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim lng_pos As Integer
        Dim str_location As String
        str_location = getArgString(vpstr_params(0))
        Select Case LCase(str_location)
            Case "left"
                lng_pos = 1
            Case "center"
                lng_pos = 2
            Case "right"
                lng_pos = 3
            Case Else
        End Select
        Dim str_value As String
        str_value = getArgString(vpstr_params(1))
        If Not lvcls_rep.putCmdSetFooter(lvcls_repinf, lng_pos, str_value) Then Exit Function
        leditPutfooter = True
    End Function
    ''' <summary>
    ''' Parses ten arguments and sends sums of them to putCmdSetBorder. With from-column 2, from-row
    ''' 3, to-column 4, to-row 5, width 3 and height 2 the four numbers sent are 5, 9, 7 and 10.
    ''' </summary>
    Private Function leditSetborder(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim lng_fromRow, lng_toRow As Integer
        Dim lng_fromCol, lng_toCol As Integer
        Dim lng_width, lng_height As Integer
        Dim str_lineType As String
        Dim lng_lineStyle As Integer
        Dim lng_weight As Integer
        Dim lng_color As Integer
        lng_fromCol = Val(getArgString(vpstr_params(0)))
        lng_fromRow = Val(getArgString(vpstr_params(1)))
        lng_toCol = Val(getArgString(vpstr_params(2)))
        lng_toRow = Val(getArgString(vpstr_params(3)))
        lng_width = Val(getArgString(vpstr_params(4)))
        lng_height = Val(getArgString(vpstr_params(5)))
        str_lineType = getArgString(vpstr_params(6))
        lng_lineStyle = Val(getArgString(vpstr_params(7)))
        lng_weight = Val(getArgString(vpstr_params(8)))
        lng_color = Val(getArgString(vpstr_params(9)))
        If Not _
           lvcls_rep.putCmdSetBorder(lvcls_repinf, lng_fromCol + lng_fromRow, lng_toCol + lng_toRow, _
                lng_fromCol + lng_fromRow + lng_width - 1, lng_toCol + lng_toRow + lng_height - 1, _
                str_lineType, lng_lineStyle, lng_weight, lng_color) _
           Then Exit Function
        leditSetborder = True
    End Function
    ''' <summary>
    ''' Sends sums of the parsed numbers: arguments 1, 2, 3 and 4 give 3, 6, 3 and 6.
    ''' </summary>
    Private Function leditFormatspecialrow(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim lng_fromRow As Integer
        Dim lng_fromCol As Integer
        Dim lng_toRow As Integer
        Dim lng_toCol As Integer
        lng_fromCol = Val(getArgString(vpstr_params(0)))
        lng_fromRow = Val(getArgString(vpstr_params(1)))
        lng_toCol = Val(getArgString(vpstr_params(2)))
        lng_toRow = Val(getArgString(vpstr_params(3)))
        If Not lvcls_rep.putCmdFormatSpecialRow(lvcls_repinf, lng_fromCol + lng_fromRow, lng_fromCol + lng_fromRow + lng_toRow - 1, lng_toCol, lng_toCol + lng_toRow - 1) Then Exit Function
        leditFormatspecialrow = True
    End Function
    ''' <summary>
    ''' Sends the first number, the first plus second minus 1, the third, and the third plus fourth
    ''' minus 1: arguments 5, 3, 2 and 4 give 5, 7, 2 and 5.
    ''' </summary>
    Private Function leditFormatspecialrowrange(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim lng_fromRow As Integer
        Dim lng_fromCol As Integer
        Dim lng_toRow As Integer
        Dim lng_toCol As Integer
        lng_fromCol = Val(getArgString(vpstr_params(0)))
        lng_fromRow = Val(getArgString(vpstr_params(1)))
        lng_toCol = Val(getArgString(vpstr_params(2)))
        lng_toRow = Val(getArgString(vpstr_params(3)))
        lng_toRow = Val(getArgString(vpstr_params(3)))
        If Not lvcls_rep.putCmdFormatSpecialRow(lvcls_repinf, lng_fromCol, lng_fromCol + lng_fromRow - 1, lng_toCol, lng_toCol + lng_toRow - 1) Then Exit Function
        leditFormatspecialrowrange = True
    End Function
    ''' <summary>
    ''' Computes the same four numbers as formatspecialrow but sends them to putCmdFormatSpecialCol.
    ''' </summary>
    Private Function leditFormatspecialcol(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim lng_fromRow As Integer
        Dim lng_fromCol As Integer
        Dim lng_toRow As Integer
        Dim lng_toCol As Integer
        lng_fromCol = Val(getArgString(vpstr_params(0)))
        lng_fromRow = Val(getArgString(vpstr_params(1)))
        lng_toCol = Val(getArgString(vpstr_params(2)))
        lng_toRow = Val(getArgString(vpstr_params(3)))
        If Not lvcls_rep.putCmdFormatSpecialCol(lvcls_repinf, lng_fromRow + lng_fromCol, lng_fromRow + lng_fromCol + lng_toRow - 1, lng_toCol, lng_toCol + lng_toRow - 1) Then Exit Function
        leditFormatspecialcol = True
    End Function
    Private Function leditMergecells(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim lng_fromCol As Integer
        Dim lng_fromRow As Integer
        Dim lng_toCol As Integer
        Dim lng_toRow As Integer
        lng_fromCol = Val(getArgString(vpstr_params(0)))
        lng_fromRow = Val(getArgString(vpstr_params(1)))
        lng_toCol = Val(getArgString(vpstr_params(2)))
        lng_toRow = Val(getArgString(vpstr_params(3)))
        If Not lvcls_rep.putCmdMergeCells(lvcls_repinf, lng_fromCol, lng_fromRow, lng_toCol, lng_toRow) Then Exit Function
        leditMergecells = True
    End Function
    Private Function leditVpagebreak(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim lng_col As Integer
        lng_col = Val(getArgString(vpstr_params(0)))
        If Not lvcls_rep.putCmdVPageBreak(lvcls_repinf, lng_col) Then Exit Function
        leditVpagebreak = True
    End Function
    Private Function leditHpagebreak(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim lng_row As Integer
        lng_row = Val(getArgString(vpstr_params(0)))
        If Not lvcls_rep.putCmdHPageBreak(lvcls_repinf, lng_row) Then Exit Function
        leditHpagebreak = True
    End Function
    ''' <summary>
    ''' Starts a new page: opens the data output, counts the page, restarts the output row at the
    ''' body start, then sends the page template and the optional import and formatting.
    ''' </summary>
    Private Function leditPageopen(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim bln_import As Boolean
        Dim bln_format As Boolean
        ' Both flags are converted from text; missing arguments leave them False.
        If vplng_paramcount > 0 Then
            bln_import = vpstr_params(0)
        End If
        If vplng_paramcount > 1 Then
            bln_format = vpstr_params(1)
        End If
        If Not lvcls_rep.openDat(lvcls_repinf) Then Exit Function
        lvlng_pagecount = lvlng_pagecount + 1
        ' Depends on defbodyarea having run; otherwise the row starts at 0.
        lvlng_pagepos = lvlng_defbodystartrow
        Call setValNumber("_row", lvlng_pagepos)
        ' Sends the template chosen by deforgpage or chgorgpage.
        If Not lvcls_rep.putCmdNewPage(lvcls_repinf, lvstr_deforgpage) Then Exit Function
        If bln_import Then
            If Not lvcls_rep.putCmdImport(lvcls_repinf, lvlng_defbodystartrow, lvlng_defbodystartcol) Then Exit Function
        End If
        If bln_format Then
            If Not lvcls_rep.putCmdFormatNormal(lvcls_repinf, lvlng_defheadstartrow, lvlng_defheadendrow, lvlng_defbodystartrow, lvlng_defbodyendrow) Then Exit Function
        End If
        leditPageopen = True
    End Function
    ''' <summary>
    ''' Applies normal formatting when asked, then closes the data output; the result of closeDat
    ''' does not affect success.
    ''' </summary>
    Private Function leditPageclose(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim bln_format As Boolean
        If vplng_paramcount > 0 Then
            bln_format = vpstr_params(0)
        End If
        If bln_format Then
            If Not lvcls_rep.putCmdFormatNormal(lvcls_repinf, lvlng_defheadstartrow, lvlng_defheadendrow, lvlng_defbodystartrow, lvlng_defbodyendrow) Then Exit Function
        End If
        lvcls_rep.closeDat(lvcls_repinf)
        leditPageclose = True
    End Function
    Private Function leditResetorg(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        If Not lvcls_rep.putCmdSetSrc(lvcls_repinf, lvstr_deforgpage) Then Exit Function
        leditResetorg = True
    End Function
    ''' <summary>
    ''' Outputs the report when at least one page was opened: mode "1" previews, mode "0" prints,
    ''' any other mode does nothing, and all cases return True.
    ''' </summary>
    Private Function leditPrintreport(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim str_mode As String
        Dim bln_close As Boolean
        Dim bln_ask As Boolean
        bln_ask = True
        If lvlng_pagecount > 0 Then
            str_mode = getArgString(vpstr_params(0))
            ' The third argument, when present and non-empty, can turn off the print dialog;
            ' otherwise the dialog stays on.
            If vplng_paramcount > 2 Then
                If Not String.IsNullOrEmpty(vpstr_params(2)) Then
                    bln_ask = vpstr_params(2)
                End If
            End If
            lvcls_repinf.strOutputFormat = ""
            If vplng_paramcount > 3 Then
                lvcls_repinf.strOutputFormat = vpstr_params(3)
            End If
            ' The output format is reset each call, so only a fourth argument sets it.
            Select Case LCase(str_mode)
                Case "1"
                    bln_close = True
                    If vplng_paramcount > 1 Then bln_close = vpstr_params(1)
                    If Not lvcls_rep.doPreview(lvcls_repinf, bln_close) Then
                        lsetError(lvcls_rep.getLastError)
                        Exit Function
                    End If
                Case "0"
                    bln_close = True
                    If vplng_paramcount > 1 Then
                        bln_close = vpstr_params(1)
                    End If
                    ' With the dialog on, doPrintSet is used and the close flag is not passed.
                    If bln_ask Then
                        If Not lvcls_rep.doPrintSet(lvcls_repinf) Then
                            lsetError(lvcls_rep.getLastError)
                            Exit Function
                        End If
                    Else
                        If Not lvcls_rep.doPrint(lvcls_repinf, bln_close) Then
                            lsetError(lvcls_rep.getLastError)
                            Exit Function
                        End If
                    End If
                Case Else
            End Select
        End If
        leditPrintreport = True
    End Function
    ''' <summary>
    ''' Runs the named section the given number of times; a count of 0 or less runs nothing, and the
    ''' first failure stops.
    ''' </summary>
    Private Function leditIterate(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim i_cnt As Integer
        Dim lng_cnt As Integer
        Dim str_defname As String
        str_defname = vpstr_params(0)
        lng_cnt = Val(getArgString(vpstr_params(1)))
        For i_cnt = 0 To lng_cnt - 1
            If Not ldoActionProc(str_defname) Then Exit Function
        Next
        leditIterate = True
    End Function
    Private Function leditLoop(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim i_cnt As Integer
        Dim cls_checkbreak() As z0repToolKeyInfo
        Dim cls_param As New z0repToolLoopInfo
        Dim ls_str_key As String = String.Empty
        Dim str_field As String = String.Empty
        Dim ls_rs As Object = Nothing
        Dim str_defname As String
        str_defname = vpstr_params(0)
        '' rskey
        lgetRsKey(ls_str_key, str_field, vpstr_params(1))
        cls_param.strRskey = ls_str_key
        Call lgetRs(ls_rs, ls_str_key)
        ' An empty result set runs nothing, pushes nothing and still succeeds.
        If Not lvcls_db.isEOF(ls_rs) Then
            ' Each break id gets its keys and begin/end sections from its own "KeyInfo_" section
            ' before any row is processed.
            cls_param.lngBreakCount = (vplng_paramcount - 2)
            If cls_param.lngBreakCount > 0 Then
                ReDim cls_checkbreak(cls_param.lngBreakCount - 1)
                For i_cnt = 0 To cls_param.lngBreakCount - 1
                    cls_checkbreak(i_cnt) = New z0repToolKeyInfo
                    cls_checkbreak(i_cnt).strId = vpstr_params(2 + i_cnt)
                    If Not lloopKeyInfo(cls_checkbreak(i_cnt)) Then Exit Function
                Next
                cls_param.clsBreaks = cls_checkbreak
            End If
            ' The loop is pushed before the first break check because lloopKeyNewValue reads
            ' breaks from the top of the stack.
            Call lloopPush(cls_param)
            Do While True
                ' Break checks run before the row's section, so begin sections see the first row
                ' of their group.
                If Not lloopKeyBreakProcs(cls_param) Then Exit Function
                If Not ldoActionProc(str_defname) Then Exit Function
                lvcls_db.moveNext(ls_rs)
                ' After the last row the flush runs every end section, innermost first, and pops
                ' the loop.
                If lvcls_db.isEOF(ls_rs) Then
                    If Not lloopKeyBreakProcs(cls_param, True) Then Exit Function
                    If Not lloopPop() Then Exit Function
                    Exit Do
                End If
            Loop
        End If
        leditLoop = True
    End Function
    ''' <summary>
    ''' Only valid while lloopKeyInfo runs a "KeyInfo_" section. Keys are stored unresolved, so each
    ''' row resolves them again.
    ''' </summary>
    Private Function leditKeyvalue(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim i_cnt As Integer
        lvcls_activekeybreak.lngKeyCount = vplng_paramcount
        ' Zero arguments give an empty key array, so the break's key is always "".
        Dim strKeys(lvcls_activekeybreak.lngKeyCount - 1) As String
        For i_cnt = 0 To lvcls_activekeybreak.lngKeyCount - 1
            strKeys(i_cnt) = vpstr_params(i_cnt)
        Next
        lvcls_activekeybreak.strKeys = strKeys
        leditKeyvalue = True
    End Function
    ''' <summary>
    ''' Only valid inside a "KeyInfo_" section; stores the names of the sections run when a group
    ''' begins and ends.
    ''' </summary>
    Private Function leditKeybreakproc(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        lvcls_activekeybreak.strSecbegin = vpstr_params(0)
        lvcls_activekeybreak.strSecend = vpstr_params(1)
        leditKeybreakproc = True
    End Function
    ''' <summary>
    ''' Runs the named section once; the name is used literally.
    ''' </summary>
    Private Function leditSubroutine(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim str_defname As String
        str_defname = vpstr_params(0)
        If Not ldoActionProc(str_defname) Then Exit Function
        leditSubroutine = True
    End Function
    ''' <summary>
    ''' Hands the remaining arguments to the host object's dispatch along with this instance, so the
    ''' host can read and set values through the public methods.
    ''' </summary>
    Private Function leditAction(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim i_cnt As Integer
        Dim str_method As String
        Dim param() As String = Nothing
        str_method = vpstr_params(0)
        Dim ubnd As Integer = UBound(vpstr_params)
        If ubnd > 0 Then
            ReDim param(ubnd - 1)
            For i_cnt = 0 To ubnd - 1
                param(i_cnt) = vpstr_params(1 + i_cnt)
            Next
        End If
        ' The return of dispatch is not checked, so this command never stops the run.
        lvcls_this.dispatch(Me, str_method, param)
        leditAction = True
    End Function
    ''' <summary>
    ''' Reads every line of a section and splits each into a command and its arguments:
    ''' "putcell(1,2,$x)" gives command "putcell" and arguments "1", "2" and "$x".
    ''' </summary>
    Private Function lgetAllDefines(ByVal vpstr_filename As String, ByVal vpstr_Section As String, ByRef rplng_count As Int32, ByRef rpcls_defines() As z0repToolInfo) As Boolean
        Dim lng_cnt As Integer
        Dim lng_pos1 As Int16
        Dim lng_pos2 As Int16
        Dim lng_pos3 As Int16
        Dim str_temp As String
        Dim str_deftemp() As String = Nothing
        Dim str_buffer() As String = Nothing
        Dim str_param() As String = Nothing
        If Not lvcls_prop.getSectionAllString(vpstr_Section, rplng_count, str_param, str_deftemp, vpstr_filename) Then
            lsetError(lvcls_prop.GetLastError)
            Exit Function
        End If
        If rplng_count > 0 Then
            ReDim rpcls_defines(rplng_count - 1)
            For lng_cnt = 0 To rplng_count - 1
                rpcls_defines(lng_cnt) = New z0repToolInfo
                rpcls_defines(lng_cnt).lngParamCount = 0
                str_temp = str_param(lng_cnt)
                ' The first "(" starts the argument list and the last ")" ends it, so brackets
                ' inside arguments stay in the text.
                lng_pos1 = InStr(str_temp, "(")
                lng_pos2 = 0
                ' Scans forward until no further ")" is found, leaving the position of the last
                ' one.
                Do While True
                    lng_pos3 = InStr(lng_pos2 + 1, str_temp, ")")
                    If lng_pos3 < 1 Then
                        Exit Do
                    Else
                        lng_pos2 = lng_pos3
                    End If
                Loop
                If lng_pos1 > 0 And lng_pos2 > 0 Then
                    ' Arguments are split on every comma, so an argument cannot contain a comma.
                    lvcls_str.split_Renamed(Mid(str_temp, lng_pos1 + 1, lng_pos2 - lng_pos1 - 1), ",", str_buffer)
                    rpcls_defines(lng_cnt).lngParamCount = UBound(str_buffer) + 1
                    rpcls_defines(lng_cnt).strParams = str_buffer
                    rpcls_defines(lng_cnt).strCommand = Left(str_temp, lng_pos1 - 1)
                Else
                    ' A line without brackets is a command with no arguments and no argument
                    ' array.
                    rpcls_defines(lng_cnt).strCommand = str_temp
                End If
            Next
        Else
            rpcls_defines = Nothing
        End If
        lgetAllDefines = True
    End Function
    ''' <summary>
    ''' Dispatches one parsed line by its command name in any letter case; an unknown name sets an
    ''' error and fails.
    ''' </summary>
    Private Function leditItem(ByVal vpstr_command As String, ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        Dim str_log As String
        Dim cnt As Integer
        ' In debug mode logs pid, command, count and raw arguments for every line before running
        ' it.
        If bDebugMode Then
            str_log = lvstr_pid & "," & vpstr_command & "," & vplng_paramcount.ToString
            If Not vpstr_params Is Nothing Then
                For cnt = 0 To vpstr_params.Length - 1
                    str_log = str_log & "," & vpstr_params(cnt)
                Next
            End If
            z0logger.debug(str_log)
        End If
        Select Case LCase(vpstr_command)
            '' 1:database
            Case "dbuse"
                If Not leditDbuse(vplng_paramcount, vpstr_params) Then Exit Function

            Case "dbselect"
                If Not leditDbselect(vplng_paramcount, vpstr_params) Then Exit Function

            Case "dbprocedure"
                If Not leditDbprocedure(vplng_paramcount, vpstr_params) Then Exit Function

                '' 2:parameter
            Case "initparam"
                If Not leditInitparam(vplng_paramcount, vpstr_params) Then Exit Function

                '' 3:report
            Case "filename"
                If Not leditFilename(vplng_paramcount, vpstr_params) Then Exit Function
            Case "deforgpage"
                If Not leditDeforgpage(vplng_paramcount, vpstr_params) Then Exit Function
            Case "chgorgpage"
                If Not leditChgorgpage(vplng_paramcount, vpstr_params) Then Exit Function
            Case "defheadarea"
                If Not leditDefheadarea(vplng_paramcount, vpstr_params) Then Exit Function
            Case "defbodyarea"
                If Not leditDefbodyarea(vplng_paramcount, vpstr_params) Then Exit Function
            Case "dstpath"
                If Not leditDstpath(vplng_paramcount, vpstr_params) Then Exit Function
            Case "printerid"
                If Not leditPrinterid(vplng_paramcount, vpstr_params) Then Exit Function
            Case "dstprefix"
                If Not leditDstprefix(vplng_paramcount, vpstr_params) Then Exit Function

                '' 4:calculate
            Case "new"
                If Not leditNew(vplng_paramcount, vpstr_params) Then Exit Function
            Case "addparam"
                If Not leditAddparam(vplng_paramcount, vpstr_params) Then Exit Function
            Case "setdouble"
                If Not leditSetdouble(vplng_paramcount, vpstr_params) Then Exit Function
            Case "sum"
                If Not leditSum(vplng_paramcount, vpstr_params) Then Exit Function
            Case "diff"
                If Not leditDiff(vplng_paramcount, vpstr_params) Then Exit Function
            Case "div"
                If Not leditDiv(vplng_paramcount, vpstr_params) Then Exit Function
            Case "realdiv"
                If Not leditRealDiv(vplng_paramcount, vpstr_params) Then Exit Function
            Case "compare"
                If Not leditCompare(vplng_paramcount, vpstr_params) Then Exit Function
            Case "multi"
                If Not leditMulti(vplng_paramcount, vpstr_params) Then Exit Function
            Case "cmp"
                If Not leditCmp(vplng_paramcount, vpstr_params) Then Exit Function

                '' 5:string
            Case "concatenate"
                If Not leditConcatenate(vplng_paramcount, vpstr_params) Then Exit Function
            Case "substring"
                If Not leditSubstring(vplng_paramcount, vpstr_params) Then Exit Function
            Case "formatstring"
                If Not leditFormatstring(vplng_paramcount, vpstr_params) Then Exit Function
            Case "case"
                If Not leditCase(vplng_paramcount, vpstr_params) Then Exit Function
            Case "multiline"
                If Not leditMultiline(vplng_paramcount, vpstr_params) Then Exit Function

                '' 6:excel
            Case "putcell"
                If Not leditPutcell(vplng_paramcount, vpstr_params) Then Exit Function
            Case "putformula"
                If Not leditPutformula(vplng_paramcount, vpstr_params) Then Exit Function
            Case "putline"
                If Not leditPutline(vplng_paramcount, vpstr_params) Then Exit Function
            Case "putheader"
                If Not leditPutheader(vplng_paramcount, vpstr_params) Then Exit Function
            Case "putfooter"
                If Not leditPutfooter(vplng_paramcount, vpstr_params) Then Exit Function
            Case "setborder"
                If Not leditSetborder(vplng_paramcount, vpstr_params) Then Exit Function
            Case "formatspecialrow"
                If Not leditFormatspecialrow(vplng_paramcount, vpstr_params) Then Exit Function
            Case "formatspecialcol"
                If Not leditFormatspecialcol(vplng_paramcount, vpstr_params) Then Exit Function
            Case "formatspecialrowrange"
                If Not leditFormatspecialrowrange(vplng_paramcount, vpstr_params) Then Exit Function
            Case "vpagebreak"
                If Not leditVpagebreak(vplng_paramcount, vpstr_params) Then Exit Function
            Case "hpagebreak"
                If Not leditHpagebreak(vplng_paramcount, vpstr_params) Then Exit Function
            Case "pageopen"
                If Not leditPageopen(vplng_paramcount, vpstr_params) Then Exit Function
            Case "pageclose"
                If Not leditPageclose(vplng_paramcount, vpstr_params) Then Exit Function
            Case "resetorg"
                If Not leditResetorg(vplng_paramcount, vpstr_params) Then Exit Function
            Case "printreport"
                If Not leditPrintreport(vplng_paramcount, vpstr_params) Then Exit Function

                '' 7:control
            Case "iterate"
                If Not leditIterate(vplng_paramcount, vpstr_params) Then Exit Function
            Case "loop"
                If Not leditLoop(vplng_paramcount, vpstr_params) Then Exit Function
            Case "keyvalue"
                If Not leditKeyvalue(vplng_paramcount, vpstr_params) Then Exit Function
            Case "keybreakproc"
                If Not leditKeybreakproc(vplng_paramcount, vpstr_params) Then Exit Function
            Case "subroutine"
                If Not leditSubroutine(vplng_paramcount, vpstr_params) Then Exit Function

                '' 9:other
            Case "action"
                If Not leditAction(vplng_paramcount, vpstr_params) Then Exit Function
            Case "mergecells"
                If Not leditMergecells(vplng_paramcount, vpstr_params) Then Exit Function
            Case "setcellbgcolor"
                If Not leditSetcellBgcolor(vplng_paramcount, vpstr_params) Then Exit Function

            Case "tempimage"
                If Not leditTempImage(vplng_paramcount, vpstr_params) Then Exit Function
            Case "putimage"
                If Not leditPutImage(vplng_paramcount, vpstr_params) Then Exit Function
            Case "showimage"
                If Not leditShowImage(vplng_paramcount, vpstr_params) Then Exit Function
            Case "putole"
                If Not leditPutOle(vplng_paramcount, vpstr_params) Then Exit Function
            Case "superfont"
                If Not leditSuperFont(vplng_paramcount, vpstr_params) Then Exit Function

                '' 10:EXCEL
            Case "sheetprefix"
                If Not leditSheetprefix(vplng_paramcount, vpstr_params) Then Exit Function

            Case Else
                ' The message names the unknown command.
                lsetError("コマンド｢" & vpstr_command & "｣は定義されていません。")
                Exit Function
        End Select
        leditItem = True
    End Function
    ''' <summary>
    ''' Runs the lines in order and stops at the first failure, leaving later lines unrun.
    ''' </summary>
    Private Function leditAllItems(ByVal vplng_count As Integer, ByRef vpcls_defines() As z0repToolInfo) As Boolean
        Dim i_cnt As Integer
        For i_cnt = 0 To vplng_count - 1
            If Not leditItem(vpcls_defines(i_cnt).strCommand, vpcls_defines(i_cnt).lngParamCount, vpcls_defines(i_cnt).strParams) Then Exit Function
        Next
        leditAllItems = True
    End Function
    ''' <summary>
    ''' Runs a section by name: an empty name is a successful no-op, otherwise the section is parsed
    ''' on first use and its lines executed.
    ''' </summary>
    Private Function ldoActionProc(ByVal vpstr_event As String) As Boolean
        Dim int_cnt As Integer
        Dim cls_defines() As z0repToolInfo = Nothing
        If vpstr_event <> "" Then
            ' Hashtable lookup is case-sensitive, so names that differ only in case are parsed and
            ' cached separately.
            If lvobj_eventMap.ContainsKey(vpstr_event) Then
                Dim objArray() As Object = CType(lvobj_eventMap.Item(vpstr_event), Object())
                int_cnt = CType(objArray(0), Integer)
                cls_defines = CType(objArray(1), z0repToolInfo())
            Else
                If Not lgetAllDefines(lvstr_filename, vpstr_event, int_cnt, cls_defines) Then Exit Function
                ' Only successfully read sections are cached; a failed read stops the caller.
                lvobj_eventMap.Add(vpstr_event, New Object() {int_cnt, cls_defines})
            End If
            If Not leditAllItems(int_cnt, cls_defines) Then Exit Function
        End If
        ldoActionProc = True
    End Function
    '' public
    Public Function getLastError() As String
        getLastError = lvstr_errormessage
    End Function
    ''' <summary>
    ''' Stored for initparam, which splits it into positional values.
    ''' </summary>
    Public Sub setParameters(ByVal vpstr_params As String)
        lvstr_params = vpstr_params
    End Sub
    ''' <summary>
    ''' Runs one report: the host must expose getPid and dispatch, the script is reptool.dir plus
    ''' pid plus ".properties", and the startup section defaults to Main. Destination and printer
    ''' given here are applied before any script line runs.
    ''' </summary>
    Public Function doPrint(ByRef rpobj_this As Object, Optional ByVal vpstr_startup As String = "Main", Optional ByVal vpstr_dstpath As String = "", Optional ByVal vpstr_printerid As String = "") As Boolean
        Dim ls_str_buffer As String = String.Empty
        lvcls_this = rpobj_this
        Call linitVals()
        Call linitRss()
        ' Must come after the collections are created and before the script path is built.
        lvstr_pid = lvcls_this.getPid()

        If Not lvcls_prop.getString("config", "reptool.dir", ls_str_buffer) Then
            lsetError(lvcls_prop.GetLastError)
            GoTo lbl_exit
        End If
        lvstr_filename = ls_str_buffer & lvstr_pid & ".properties"
        If Not lrepInit() Then GoTo lbl_exit
        If vpstr_dstpath <> "" Then
            If Not lvcls_rep.setDstPath(lvcls_repinf, vpstr_dstpath) Then GoTo lbl_exit
        End If
        If vpstr_printerid <> "" Then
            If Not lvcls_rep.setPrinterId(lvcls_repinf, vpstr_printerid) Then GoTo lbl_exit
        End If
        ' The script does all further work; its first failure ends the run with its message kept.
        If Not ldoActionProc(vpstr_startup) Then GoTo lbl_exit
        doPrint = True
' Reached on success and failure: result sets, connection and values are released, so values
' cannot be read after doPrint returns.
lbl_exit:
        lunloadAllObjects()
        lrepTerm()
        lvcls_this = Nothing
    End Function
    ''' <summary>
    ''' Gives the host the current report objects; errors are suppressed.
    ''' </summary>
    Public Sub getRepInfos(ByRef rpobj_cls As Object, ByRef rpobj_info As Object)
        On Error Resume Next
        rpobj_cls = lvcls_rep
        rpobj_info = lvcls_repinf
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Counts pageopen calls that reached the page counter, including pages already closed.
    ''' </summary>
    Public Function getSheetCount() As Integer
        getSheetCount = lvlng_pagecount
    End Function
    ''' <summary>
    ''' Leaves the output untouched when the key is empty or absent.
    ''' </summary>
    Public Sub getValObject(ByRef rpobj_value As Object, ByVal vpstr_key As String)
        On Error Resume Next
        If vpstr_key <> "" Then
            rpobj_value = lvcol_vals.Item(LCase(vpstr_key))
        End If
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Returns "" for an empty or absent key, and also once the collection has been released.
    ''' </summary>
    Public Function getValString(ByVal vpstr_key As String) As String
        Dim str_value As String = String.Empty
        On Error Resume Next
        If vpstr_key <> "" Then
            str_value = lvcol_vals.Item(LCase(vpstr_key))
        End If
        On Error GoTo 0
        getValString = str_value
    End Function
    ''' <summary>
    ''' Parses the stored value with Val, so a missing key or non-numeric text reads as 0.
    ''' </summary>
    Public Function getValNumber(ByVal vpstr_key As String) As Double
        Dim str_value As String = String.Empty
        On Error Resume Next
        If vpstr_key <> "" Then
            str_value = lvcol_vals.Item(LCase(vpstr_key))
        End If
        On Error GoTo 0
        getValNumber = Val(str_value)
    End Function
    Public Function getArgString(ByVal vpstr_param As String) As String
        Dim rs As Object
        Dim str_key As String = String.Empty
        Dim str_field As String = String.Empty
        rs = Nothing
        If lgetValKey(str_key, vpstr_param) Then
            getArgString = getValString(str_key)
        ElseIf lgetRsKey(str_key, str_field, vpstr_param) Then
            Call lgetRs(rs, str_key)
            getArgString = lvcls_db.getStringValue(rs, str_field)
        Else
            getArgString = vpstr_param
        End If
        rs = Nothing
    End Function
    ''' <summary>
    ''' A trailing "#" is cut off before resolving: "$amt#" resolves "$amt" and formats it as a CSV
    ''' number.
    ''' </summary>
    Public Function getCsvValue(ByVal vpstr_param As String) As String
        If Right(vpstr_param, 1) = "#" Then
            getCsvValue = lvcls_str.getCsvNumber(getArgString(Left(vpstr_param, Len(vpstr_param) - 1)))
        Else
            getCsvValue = lvcls_str.getCsvString(getArgString(vpstr_param))
        End If
    End Function
    ''' <summary>
    ''' Replaces by removing then adding; the error from removing a missing key is suppressed, and
    ''' an empty key stores nothing.
    ''' </summary>
    Public Sub setValObject(ByVal vpstr_key As String, ByRef rpobj_value As Object)
        If vpstr_key <> "" Then
            On Error Resume Next
            lvcol_vals.Remove(LCase(vpstr_key))
            lvcol_vals.Add(rpobj_value, LCase(vpstr_key))
            On Error GoTo 0
        End If
    End Sub
    ''' <summary>
    ''' Same replace rule, storing the value as a String.
    ''' </summary>
    Public Sub setValString(ByVal vpstr_key As String, ByVal vpstr_value As String)
        If vpstr_key <> "" Then
            On Error Resume Next
            lvcol_vals.Remove(LCase(vpstr_key))
            lvcol_vals.Add(vpstr_value, LCase(vpstr_key))
            On Error GoTo 0
        End If
    End Sub
    ''' <summary>
    ''' Same replace rule, storing a Double; getValString returns it converted to text.
    ''' </summary>
    Public Sub setValNumber(ByVal vpstr_key As String, ByVal vpdbl_value As Double)
        If vpstr_key <> "" Then
            On Error Resume Next
            lvcol_vals.Remove(LCase(vpstr_key))
            lvcol_vals.Add(vpdbl_value, LCase(vpstr_key))
            On Error GoTo 0
        End If
    End Sub
    ''' <summary>
    ''' Skips the first byte, then reads each following pair of ASCII hex digits as one byte; the
    ''' five bytes of "x4142" give {&amp;H41, &amp;H42}. Nothing input, or any error while parsing,
    ''' returns Nothing.
    ''' </summary>
    Public Function decodeDbBytea(ByVal bData As Byte()) As Byte()
        Try
            Dim source As Byte() = bData
            If source Is Nothing Then Return Nothing
            ' Bytes after the skipped first one, counted in pairs: 5 input bytes give 2 output
            ' bytes.
            Dim len As Integer = ((source.Length - 1) / 2)
            Dim ret(len - 1) As Byte
            Dim i As Integer = 1
            Dim j As Integer = 0
            While i < source.Length
                Dim x As Char = Convert.ToChar(source(i + 0))
                Dim y As Char = Convert.ToChar(source(i + 1))
                Dim z As String = Char.ToString(x) + Char.ToString(y)
                ret(j) = Convert.ToByte(z, 16)
                j += 1
                i += 2
            End While
            Return ret
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sends the resolved sheet prefix to the report; fails when the report rejects it.
    ''' </summary>
    Private Function leditSheetprefix(ByVal vplng_paramcount As Integer, ByRef vpstr_params() As String) As Boolean
        If Not lvcls_rep.putCmdSetSheetPrefix(lvcls_repinf, getArgString(vpstr_params(0))) Then Exit Function
        leditSheetprefix = True
    End Function
End Class
