''CustomControlの補助クラスです
Public Class Tool
    ''' <summary>
    ''' Collects descendants depth-first: each child is followed at once by all of its own
    ''' descendants, and the top control itself is left out. For example, a form holding panel P,
    ''' which contains text box T, and then button B yields P, T, B.
    ''' </summary>
    Public Overloads Shared Function GetAllControls(topControl As Control) As Control()
        Dim result As List(Of Control) = New List(Of Control)
        For Each ctrl As Control In topControl.Controls
            result.Add(ctrl)
            result.AddRange(GetAllControls(ctrl))
        Next

        Return result.ToArray
    End Function
    ''' <summary>
    ''' A VB function that reaches End Function returns its default, so over-limit text yields
    ''' False. Shift_JIS counts half-width characters as one byte and full-width ones as two.
    ''' </summary>
    Public Shared Function IsBelowMaxByteLength(target As String, maxByteLength As Integer) As Boolean
        Dim sjis = System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim byteCount As Integer = sjis.GetByteCount(target)
        If byteCount <= maxByteLength Then
            Return True
        End If
    End Function
    Public Shared Function IsMatchRegexPattern(target As Char, pattern As String) As Boolean
        ' An empty pattern accepts every character. The Char is matched as a one-character string,
        ' and the pattern is not anchored.
        If pattern = String.Empty OrElse System.Text.RegularExpressions.Regex.IsMatch(target, pattern) Then '正規表現チェック
            Return True
        End If
    End Function
    Public Shared Function IsNarrow(stTarget As String) As Boolean
        '半角OR全角チェック
        Dim sjisEnc = System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim stBuff = sjisEnc.GetBytes(stTarget)
        ' Narrow means every character takes one Shift_JIS byte, so the byte count equals the
        ' character count. For example, ｱa is 2 characters and 2 bytes.
        If stTarget.Length = stBuff.Length Then Return True
    End Function
    Public Shared Function IsWide(stTarget As String) As Boolean
        '半角OR全角チェック
        Dim sjisEnc = System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim stBuff = sjisEnc.GetBytes(stTarget)
        ' Wide means every character takes two bytes. あ gives 1 × 2 = 2 and passes, while aあ gives
        ' 2 × 2 = 4 against 3 bytes and fails.
        If stTarget.Length * 2 = stBuff.Length Then Return True
    End Function
    Public Overloads Shared Function GetMaxByteString(target As String, byteLength As Integer) As String
        If IsBelowMaxByteLength(target, byteLength) Then Return target
        Dim sjis = System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim result As String = String.Empty
        ' A character that no longer fits is skipped, but later shorter ones can still be taken.
        ' For example, with limit 2 and aあb, a leaves 1, あ needs 2 and is skipped, and b fits,
        ' giving ab.
        For Each c As Char In target
            Dim bytes() As Byte = sjis.GetBytes(c)
            If bytes.Length <= byteLength Then
                result &= c
                byteLength -= bytes.Length
            End If
        Next
        Return result
    End Function
    Public Shared Function GetMatchRegexString(target As String, pattern As String) As String
        If pattern = String.Empty Then Return target
        Dim result As String = String.Empty
        For Each c As Char In target
            If IsMatchRegexPattern(c, pattern) Then result &= c
        Next
        Return result
    End Function
    Public Shared Function GetNarrowString(target As String) As String
        ' The whole-string check returns the input untouched when all of it qualifies. Otherwise
        ' characters that don't qualify are removed, not converted as ToNarrow would.
        If IsNarrow(target) Then Return target
        Dim result As String = String.Empty
        For Each c As Char In target
            If IsNarrow(c) Then result &= c
        Next
        Return result
    End Function
    Public Shared Function GetWideString(target As String) As String
        If IsWide(target) Then Return target
        Dim result As String = String.Empty
        For Each c As Char In target
            If IsWide(c) Then result &= c
        Next
        Return result
    End Function
    Public Shared Function ToNarrow(stTarget As String) As String
        ' StrConv converts character widths instead of filtering, so full-width Ａ becomes A.
        Return StrConv(stTarget, VbStrConv.Narrow) '半角に変換
    End Function
    Public Shared Function ToWide(stTarget As String) As String
        Return StrConv(stTarget, VbStrConv.Wide) '全角に変換
    End Function
End Class
