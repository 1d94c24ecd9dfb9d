' String, number and array helpers, most of which count text in Shift-JIS bytes rather than
' characters. length, leftValue, midValue, rightValue and getMultiline all go through lenByte and
' midByte with "shift-jis", so a double-byte character counts as 2. tokn is a cursor-based
' tokenizer that split_Renamed drives until the cursor returns 0. getCsvString relies on
' replace_Renamed to rewrite special characters before it wraps the value. The class keeps no
' state, so each call stands alone.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Public Class z0string

    ''' <summary>
    ''' The result is the byte count of target in the encoding named by encType; for example, "あa"
    ''' gives 3 in Shift-JIS (2 + 1).
    ''' </summary>
    Public Function lenByte(ByVal target As String, ByVal encType As String) As Long
        Return System.Text.Encoding.GetEncoding(encType).GetByteCount(target)
    End Function

    ''' <summary>
    ''' Cuts byteNum bytes starting at byte startPosition (1-based) from the encoded text, then
    ''' decodes the cut bytes back to a string.
    ''' </summary>
    Public Function midByte(ByVal target As String, ByVal startPosition As Integer, ByVal byteNum As Integer, ByVal encType As String) As String


        ' Empty input returns "" before any byte arithmetic is done.
        If target = "" Then Return ""

        ' This is the number of bytes from startPosition to the end; for a 6-byte text and start 3
        ' it is 4.
        Dim targetByte As Integer = System.Text.Encoding.GetEncoding(encType).GetByteCount(target) - startPosition + 1

        ' A byteNum of 0 means "to the end", and a byteNum that is too large is clamped to the
        ' bytes remaining.
        If byteNum = 0 OrElse byteNum > targetByte Then byteNum = targetByte

        Dim encoder As System.Text.Encoding = System.Text.Encoding.GetEncoding(encType)

        Dim result(byteNum - 1) As Byte

        ' startPosition is 1-based, while Array.Copy is 0-based, hence the -1.
        Array.Copy(encoder.GetBytes(target), startPosition - 1, result, 0, byteNum)

        Dim returnString As String = encoder.GetString(result)

        ' A last character whose Asc is 0 is dropped from the decoded text.
        If returnString <> "" AndAlso Asc(VB.Strings.Right(returnString, 1)) = 0 Then
            returnString = returnString.Substring(0, returnString.Length - 1)
        End If

        Dim returnStringByte As Integer = System.Text.Encoding.GetEncoding(encType).GetByteCount(returnString)

        ' A half character decoded to a whole one makes the text a byte longer: it is removed too.
        If byteNum = returnStringByte - 1 Then
            Return returnString.Substring(0, returnString.Length - 1)
        Else
            Return returnString
        End If

    End Function

    Public Function addParam(ByVal vPstrParam As String, Optional ByRef vPstrParamAdd As String = "") As String
        ' Joins the value, the optional extra text and the character Chr(&H8); for example,
        ' addParam("A", "B") gives "AB" followed by that character.
        addParam = vPstrParam & vPstrParamAdd & Chr(&H8)
    End Function

    ''' <summary>
    ''' Returns field p_no, counted from 0, of p_bas split on p_sep, with spaces trimmed;
    ''' toknitem(",", "a, b ,c", 1) gives "b".
    ''' </summary>
    Public Function toknitem(ByVal p_sep As String, ByVal p_bas As String, ByVal p_no As Integer) As String

        '*  機能     : 文字列分割した項目の編集
        '*  説明     :
        '*  仮引数   :
        '* p_sep     char  a   : 区切り文字
        '* p_bas     Ｆ整読。ｌ長
        '* p_no      Ｆ區切り文字の数
        '*  引数( I=入力 O=出力 I/O=入力及び出力 ）

        Dim l_sep_pos As Short
        Dim l_bas As String
        Dim l_ptr As Short

        '* 初期化
        toknitem = ""

        l_bas = p_bas
        l_ptr = 0

        ' Each pass drops everything up to and including the next separator, so after p_no passes
        ' l_bas starts at the wanted field.
        Do While l_ptr < p_no
            '*     次の区切り文字の位置を求める
            l_sep_pos = InStr(l_bas, p_sep) '
            If l_sep_pos = 0 Then Exit Do

            l_bas = Mid(l_bas, l_sep_pos + 1)
            l_ptr = l_ptr + 1
        Loop

        ' If the text has fewer than p_no separators, the result stays "".
        If l_ptr < p_no Then
            '* エラー処理
        Else
            l_sep_pos = InStr(l_bas, p_sep)
            If l_sep_pos = 0 Then
                toknitem = Trim(l_bas)
            Else
                toknitem = Trim(VB.Left(l_bas, l_sep_pos - 1))
            End If
        End If


    End Function

    ''' <summary>
    ''' p_pos is a 1-based cursor in and out. The call returns the text from p_pos up to the next
    ''' separator and moves p_pos past it. For "a,bc" starting at 1, the first call gives "a" with
    ''' the cursor at 3, and the next gives "bc" with the cursor at 0.
    ''' </summary>
    Public Function tokn(ByVal p_sep As String, ByVal p_bas As String, ByRef p_pos As Integer) As String

        'DOC_M*************************************************************/

        '*  機能     : 文字列分割
        '* 説明     :
        '* 仮引数   :
        '* p_sep     - 区切り文字
        '* p_bas     - 文字列
        '* p_pos     - 文字列位置
        '* 引数( I=入力 O=出力 I/O=入力及び出力 ）

        '/DOC_M*************************************************************/

        Dim l_tmp_str As String
        Dim l_tmp_pos As Integer

        tokn = String.Empty

        ' A cursor of 0 marks that the last token has been taken, so further calls return ""
        ' without reading p_bas.
        If p_pos <= 0 Then
            Exit Function
        End If

        l_tmp_str = Mid(p_bas, p_pos)
        l_tmp_pos = InStr(l_tmp_str, p_sep)
        If l_tmp_pos > 0 Then
            tokn = VB.Left(l_tmp_str, l_tmp_pos - 1)
            ' The cursor moves by Len(p_sep), so separators longer than one character are skipped
            ' whole.
            p_pos = p_pos + (l_tmp_pos - 1) + Len(p_sep)
        Else
            tokn = l_tmp_str
            p_pos = 0
        End If

    End Function

    Public Function length(ByVal p_src As String) As Integer

        ' The length is in Shift-JIS bytes, so "あい" gives 4.
        length = CInt(lenByte(p_src, "shift-jis"))

    End Function

    ''' <summary>
    ''' Replaces every vPstrtext1 with vPstrtext2. Because vPstrWords is ByRef, the caller's
    ''' variable is rewritten as well as returned.
    ''' </summary>
    Public Function replace_Renamed(ByRef vPstrWords As String, ByRef vPstrtext1 As String, ByRef vPstrtext2 As String) As String

        Dim start As Object
        Dim l_pos As Integer

        start = 1
        Do While InStr(start, vPstrWords, vPstrtext1) <> 0
            l_pos = InStr(start, vPstrWords, vPstrtext1)
            vPstrWords = VB.Left(vPstrWords, l_pos - 1) & vPstrtext2 & Mid(vPstrWords, l_pos + Len(vPstrtext1))
            ' The search resumes after the inserted text, so a replacement that contains the
            ' search text is not scanned again; replacing "a" with "aa" in "a" gives "aa".
            start = l_pos + Len(vPstrtext2)
        Loop

        replace_Renamed = vPstrWords

    End Function

    Public Sub addCsv(ByRef vPstrCSV As String, ByVal vPstrCSV_Add As String)
        ' A comma is always put first, so adding "x" to an empty string gives ",x".
        vPstrCSV = vPstrCSV & "," & vPstrCSV_Add
    End Sub

    ''' <summary>
    ''' Turns a value into a spreadsheet formula of the form ="text" for a CSV field. A DBNull or
    ''' empty value returns vPstrInit unchanged.
    ''' </summary>
    Public Function getCsvString(ByRef vPstrDat As Object, Optional ByRef vPstrInit As String = "") As String
        Dim l_return As String
        Dim l_tmp As String

        l_return = vPstrInit
        If Not IsDBNull(vPstrDat) = True Then
            If CStr(vPstrDat) <> "" Then
                l_tmp = CStr(vPstrDat)

                'ダブルコート
                l_tmp = replace_Renamed(l_tmp, """", """&CHAR(34)&""")
                l_tmp = replace_Renamed(l_tmp, "J", """&CHAR(74)&""")
                l_tmp = replace_Renamed(l_tmp, Chr(&H8167), """&""" & Chr(&H8167) & """&""")
                l_tmp = replace_Renamed(l_tmp, Chr(&H8168), Chr(&H8168) & Chr(&H8168))
                ' Commas become CHAR(44) pieces, so the value cannot split the CSV field.
                l_tmp = replace_Renamed(l_tmp, ",", """&CHAR(44)&""")
                l_tmp = replace_Renamed(l_tmp, vbNewLine, """&CHAR(10)&""")

                ' For example, a,b becomes ="a"&CHAR(44)&"b".
                l_return = "=""" & l_tmp & """"
            End If
        End If
        getCsvString = l_return
    End Function

    ''' <summary>
    ''' Returns the value as plain text with no quoting; a DBNull or empty value returns vPstrInit.
    ''' </summary>
    Public Function getCsvNumber(ByRef vPstrDat As Object, Optional ByRef vPstrInit As String = "") As String
        Dim l_return As String

        l_return = vPstrInit
        If Not IsDBNull(vPstrDat) = True Then
            If CStr(vPstrDat) <> "" Then
                l_return = CStr(vPstrDat)
            End If
        End If
        getCsvNumber = l_return
    End Function

    ''' <summary>
    ''' Splits psData on psSeparater into psArray. "a,b" gives {"a","b"}, and a trailing separator
    ''' adds a final "", so "a," gives {"a",""}.
    ''' </summary>
    Public Sub str2array(ByRef psArray() As String, ByRef psData As String, ByRef psSeparater As String)

        '機能：文字列をterminatorで分割して配列へ


        Dim sItem As String
        Dim iPosNext As Integer
        Dim iPos As Integer
        Dim iIndex As Short
        iIndex = 0
        ReDim psArray(0)
        '# データがない場合は、何もしない
        If VB.Len(psData) <= 0 Then Exit Sub
        '# 文字列の分解
        iPos = 0
        Do
            iPosNext = InStr(iPos + 1, psData, psSeparater)
            ' With no separator left, the rest of the text becomes the last element and the loop
            ' ends.
            If iPosNext = 0 Then
                '# データの取り出し
                sItem = Mid(psData, iPos + 1, VB.Len(psData) - iPos)
                iPos = iPosNext
                ReDim Preserve psArray(iIndex)
                psArray(iIndex) = sItem
                Exit Do
            Else
                ReDim Preserve psArray(iIndex)
                sItem = Mid(psData, iPos + 1, iPosNext - (iPos + 1))
                iPos = iPosNext
                psArray(iIndex) = sItem
                iIndex = iIndex + 1
            End If
        Loop

    End Sub

    Public Function leftValue(ByVal psChar As String, ByVal piLen As Short) As String


        ' The length is in Shift-JIS bytes, and piLen 0 returns the whole string through midByte.
        leftValue = midValue(psChar, 1, piLen)

    End Function

    Public Function rightValue(ByVal psChar As String, ByVal piLen As Short) As String


        Dim iStr As Short
        Dim iSpl As Short

        ' Counted in Shift-JIS bytes, as midValue takes its start; Nothing counts as "".
        iStr = lenByte(psChar & "", "shift-jis")
        ' For example, "abcde" with piLen 2 gives a start of 5 - 2 + 1 = 4, so the result is "de".
        iSpl = iStr - piLen + 1
        ' When piLen is longer than the text, the start is clamped to 1 and the whole text comes
        ' back.
        If iSpl <= 0 Then iSpl = 1
        rightValue = midValue(psChar, iSpl, piLen)

    End Function

    Public Function midValue(ByVal psChar As String, ByVal piStt As Short, ByVal piLen As Short) As String


        ' piStt is a 1-based byte position and piLen a byte count, both in Shift-JIS.
        midValue = midByte(psChar, piStt, piLen, "shift-jis")

    End Function

    ''' <summary>
    ''' Calls tokn from cursor 1 until it returns 0, so the result always has at least one element;
    ''' "" gives {""} and "a,,b" gives {"a","","b"}.
    ''' </summary>
    Public Sub split_Renamed(ByVal vpstr_value As String, ByVal vpstr_sep As String, ByRef rpstr_items() As String)


        rpstr_items = Nothing

        Dim l_pos As Integer
        Dim l_cnt As Short

        l_pos = 1
        l_cnt = 0
        Do While l_pos <> 0
            ReDim Preserve rpstr_items(l_cnt)
            rpstr_items(l_cnt) = tokn(vpstr_sep, vpstr_value, l_pos)
            l_cnt = l_cnt + 1
        Loop

    End Sub

    ''' <summary>
    ''' Scales the value by 10 to the power vpint_pos, applies the rounding mode, then scales back.
    ''' A vpint_pos of 0 or below means no scaling.
    ''' </summary>
    Public Function roundValue(ByVal vpdbl_value As Double, ByVal vpint_pos As Short, ByVal vpstr_kbn As String) As Double

        Dim l_return As Double
        Dim l_mag As Double

        l_mag = 1
        If vpint_pos > 0 Then
            For i As Short = 0 To CShort(vpint_pos - 1)
                l_mag = l_mag * 10
            Next
        End If

        l_return = vpdbl_value
        If vpint_pos > 0 Then
            l_return = l_return * l_mag
        End If

        ' The mode is matched case-insensitively; any other text leaves the value unchanged apart
        ' from the scaling.
        Select Case VB.Strings.LCase(vpstr_kbn)
            Case "round"
                ' Rounds half away from zero: 2.345 with pos 1 becomes 23.45 + 0.5, which
                ' truncates to 23, giving 2.3; -1.5 with pos 0 gives -2.
                If (l_return < 0) Then
                    l_return = Fix(CDbl(CStr(l_return - 0.5)))
                Else
                    l_return = Fix(CDbl(CStr(l_return + 0.5)))
                End If

            Case "up"
                If (l_return < 0) Then
                    ' Adds 0.99 away from zero before truncating: 1.2 with pos 0 becomes
                    ' Fix(2.19), which is 2.
                    l_return = Fix(l_return - 0.99)
                Else
                    l_return = Fix(l_return + 0.99)
                End If

            Case "down"
                ' Truncates toward zero, so -1.7 gives -1.
                l_return = Fix(CDbl(CStr(l_return))) '....... 小数点以下切捨て

        End Select

        If vpint_pos > 0 Then
            l_return = l_return / l_mag
        End If
        roundValue = l_return

    End Function

    Public Function getArrayFirst(ByRef vpstr_values() As String, Optional ByRef vpint_dim As Short = 1) As Integer

        getArrayFirst = -1

        On Error Resume Next
        ' When the array is Nothing or lacks that dimension, the error is ignored and -1 is
        ' returned.
        getArrayFirst = LBound(vpstr_values, vpint_dim)
        On Error GoTo 0

    End Function

    Public Function getArrayLast(ByRef vpstr_values() As String, Optional ByRef vpint_dim As Short = 1) As Integer

        getArrayLast = -1

        On Error Resume Next
        ' This returns -1 for Nothing or a missing dimension, just as getArrayFirst does.
        getArrayLast = UBound(vpstr_values, vpint_dim)
        On Error GoTo 0

    End Function

    Public Function getArraySize(ByRef vpstr_values() As String, Optional ByRef vpint_dim As Short = 1) As Integer
        Dim l_return As Integer

        l_return = getArrayLast(vpstr_values, vpint_dim)
        ' VB.NET arrays start at 0, so the size is the upper bound + 1; Nothing gives -1 + 1 = 0.
        getArraySize = 1 + l_return
    End Function

    Public Function isKeyNumeric(ByVal vpint_key As Short) As Boolean

        ' Only codes 8 and 48 to 57 return True; 48 to 57 are the ASCII codes of the digits 0 to
        ' 9.
        isKeyNumeric = False

        Select Case vpint_key
            Case 8, 48 To 57
            Case Else : Exit Function
        End Select

        isKeyNumeric = True

    End Function

    ''' <summary>
    ''' Wraps text into lines no wider than vplng_colsize Shift-JIS bytes, returning the lines and
    ''' their count. Empty input gives a count of 0 and Nothing.
    ''' </summary>
    Public Sub getMultiline(ByVal vpstr_value As String, ByVal vplng_colsize As Integer, ByRef rplng_rowcount As Integer, ByRef rpstr_lines() As String)

        Dim l_line As String
        Dim l_char As String
        Dim l_text As String
        Dim l_len As Integer
        Dim l_clen As Integer
        Dim l_pos As Integer

        l_line = String.Empty
        rplng_rowcount = 0
        rpstr_lines = Nothing
        Do
            '* データの改行コードを統一
            l_text = replace_Renamed(vpstr_value, vbCrLf, vbCr)
            l_len = Len(l_text)
            '* データ長の分
            For l_pos = 0 To l_len - 1
                '* １文字分のデータを取得
                l_char = Mid(l_text, 1 + l_pos, 1)
                '* 改行コードが見つかった場合
                If l_char = vbCr Then
                    '* データ登録
                    ReDim Preserve rpstr_lines(rplng_rowcount)
                    ' A CR ends the current line even when it is empty, so blank lines are kept.
                    rpstr_lines(rplng_rowcount) = l_line
                    '* 行追加
                    rplng_rowcount = rplng_rowcount + 1
                    l_line = ""
                Else
                    '* 文字数取得
                    l_clen = length(l_line & l_char)
                    '* データを追加すると列数を超える場合
                    If l_clen > vplng_colsize Then
                        '* データ登録
                        ReDim Preserve rpstr_lines(rplng_rowcount)
                        rpstr_lines(rplng_rowcount) = l_line
                        '* 行追加
                        rplng_rowcount = rplng_rowcount + 1
                        ' A character that would push the line past the width starts the next
                        ' line. For width 4, "abcあ" gives {"abc","あ"}, because adding あ would make
                        ' 5 bytes.
                        l_line = l_char
                    Else
                        '*文字追加
                        l_line = l_line & l_char
                    End If
                End If
            Next l_pos
            '* データが残っている場合
            If Not l_line = "" Then
                '* データ登録
                ReDim Preserve rpstr_lines(rplng_rowcount)
                ' Text after the last break is flushed here, so "ab" followed by a CR gives only
                ' {"ab"} with no empty line after it.
                rpstr_lines(rplng_rowcount) = l_line
                '* 行追加
                rplng_rowcount = rplng_rowcount + 1
            End If
            ' The Do loop always runs exactly once.
            Exit Do
        Loop

    End Sub

    Public Function isInt(ByVal vpdbl_value As Double) As Boolean

        Dim l_return As Boolean
        Dim l_pos As Short
        Dim l_text As String

        l_return = False

        ' The Double is turned into text, and only a "." in that text counts as a decimal point.
        l_text = vpdbl_value

        l_pos = InStr(l_text, ".")
        If l_pos <> 0 Then
            '* 小数点コードが含まれる場合
            If Val(Mid(l_text, InStr(l_text, ".") + 1)) = 0 Then
                l_return = True
            Else
                l_return = False
            End If
        Else
            l_return = True
        End If

        isInt = l_return

    End Function

    ''' <summary>
    ''' Counts the digits after the decimal point; 1.25 gives "1.25", so the result is 4 - 2 = 2.
    ''' </summary>
    Public Function getDecimalLength(ByVal vpdbl_value As Double) As Integer

        Dim l_pos As Short
        Dim l_text As String

        l_text = vpdbl_value
        l_pos = InStr(l_text, ".")
        If l_pos <> 0 Then
            '* 小数点コードが含まれる場合
            If Val(Mid(l_text, InStr(l_text, ".") + 1)) = 0 Then
                getDecimalLength = 0
            Else
                getDecimalLength = length(l_text) - InStr(l_text, ".")
            End If
        Else
            getDecimalLength = 0
        End If

    End Function

End Class
