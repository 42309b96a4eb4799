' Text helpers for COM callers: trimming a set of characters, re-encoding text between character
' sets, measuring how tall wrapped text is when drawn, and hashing a string with MD5. Encoding
' work runs from a VBATextEncoding value or a code page through GetEncoding to Encoding.Convert.
' Text height comes from the Win32 DrawText call in measuring mode on a hidden PictureBox, built
' from the private DrawTextFormatFlags bits. Every method catches exceptions, reports them to
' ErrMsg and returns a fallback such as "", 0 or "#Error#".
Imports System
Imports System.Text
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

<ComVisible(True), Guid("AAA00961-7605-8392-AAAA-000000000031"), ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class VBAText

    ''' <summary>
    ''' Win32 DrawText from user32. GetTextHeight passes the rectangle ByRef so the measured size
    ''' comes back in it.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", CharSet:=CharSet.Auto)> _
    Private Shared Function DrawText(ByVal hdc As IntPtr, ByVal lpString As String, ByVal nCount As Integer, ByRef lpRect As Rectangle, ByVal uFormat As Integer) As Integer
    End Function

    Public Function TrimAny( _
            ByVal Str As String, _
            ByVal Chars As String _
        ) As String
        Try
            ' Removes every character of Chars from both ends, e.g. TrimAny("--ab-", "-") gives
            ' ab. A Nothing argument lands in the catch and returns "".
            Return Str.Trim(Chars.ToCharArray())
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Maps the VBATextEncoding numbers 0, -1, -7, -8 and -32 to the matching .NET encodings and
    ''' treats any other number as a code page. A code page that cannot be found yields Nothing.
    ''' </summary>
    Private Function GetEncoding( _
            ByVal nEncoding As Integer _
        ) As Text.Encoding
        Dim r As Text.Encoding
        Try
            Select Case nEncoding
                Case 0
                    ' unicode
                    r = System.Text.Encoding.Unicode

                Case -1
                    ' ascii
                    r = System.Text.Encoding.ASCII

                Case -7
                    ' utf7
                    r = System.Text.Encoding.UTF7

                Case -8
                    ' utf8
                    r = System.Text.Encoding.UTF8

                Case -32
                    ' utf32
                    r = System.Text.Encoding.UTF32

                Case Else
                    ' 国際規格
                    r = System.Text.Encoding.GetEncoding(nEncoding)
            End Select
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            r = Nothing
        End Try
        Return r
    End Function

    Public Function EncodingConvert( _
            ByVal sText As String, _
            ByVal nFormEncoding As VBATextEncoding, _
            ByVal nToEncoding As VBATextEncoding _
        ) As String
        Try
            ' The enum values are the same numbers GetEncoding understands, so this shares the
            ' code-page version.
            Return EncodingConvertByCodePage(sText, CInt(nFormEncoding), CInt(nToEncoding))
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return "#Error#"
        End Try
    End Function

    Public Function EncodingConvertByCodePage( _
            ByVal sText As String, _
            ByVal nFormCodePage As Integer, _
            ByVal nToCodePage As Integer _
        ) As String
        Try
            Dim FromEncoding As Text.Encoding
            Dim ToEncoding As Text.Encoding
            FromEncoding = GetEncoding(nFormCodePage)
            ToEncoding = GetEncoding(nToCodePage)
            ' Encodes the string with the source encoding, converts those bytes to the target
            ' encoding and decodes them again, so characters the target cannot hold may come back
            ' changed. A Nothing encoding from GetEncoding makes GetBytes fail, giving "#Error#".
            Dim bytes As Byte() = Text.Encoding.Convert( _
                FromEncoding, _
                ToEncoding, _
                FromEncoding.GetBytes(sText))
            '文字列に戻す
            Return ToEncoding.GetString(bytes)
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return "#Error#"
        End Try
    End Function

    Public Function GetTextHeight( _
            ByVal sText As String, _
            ByVal fon As Font, _
            Optional ByVal Width As Integer = 300, _
            Optional ByVal RTL As Boolean = True _
        ) As Integer
        ' Static keeps one PictureBox across all calls. It only supplies a Graphics whose device
        ' context DrawText measures against.
        Static s As PictureBox = New PictureBox
        Dim nFormat As Integer
        Dim grs As Graphics
        Dim xTextBox As Rectangle
        Try
            ' グラフィック作成
            grs = s.CreateGraphics

            ' 四角計算
            xTextBox.Width = Width
            If xTextBox.Width > 10 Then
                ' Widths up to 10 are kept as given, and larger ones lose 6 pixels, e.g. the
                ' default 300 is measured at 294.
                xTextBox.Width = xTextBox.Width - 6
            End If

            ' 文字位置企画
            nFormat = DrawTextFormatFlags.DT_WORDBREAK
            nFormat = nFormat Or DrawTextFormatFlags.DT_WORD_ELLIPSIS
            ' DT_CALCRECT makes DrawText measure instead of draw. Together with word wrapping,
            ' only the rectangle's height grows to fit the text.
            nFormat = nFormat Or DrawTextFormatFlags.DT_CALCRECT

            ' 単一行は無し
            nFormat = nFormat And Not DrawTextFormatFlags.DT_SINGLELINE

            ' RTL, the default, right-aligns the text and uses right-to-left reading order.
            If RTL Then
                ' 右つめ
                nFormat = nFormat Or DrawTextFormatFlags.DT_RIGHT
                nFormat = nFormat Or DrawTextFormatFlags.DT_RTLREADING
            Else
                ' 左つめ
                nFormat = nFormat Or DrawTextFormatFlags.DT_TOP
                nFormat = nFormat And Not DrawTextFormatFlags.DT_RTLREADING
            End If

            ' 項目の太字のフォントの高さを獲得
            DrawText( _
                grs.GetHdc(), _
                sText & vbNullChar, -1, _
                xTextBox, _
                nFormat)
            ' The device context taken by GetHdc must be released before the Graphics is disposed.
            grs.ReleaseHdc()
            grs.Dispose()

            ' 結果との差
            Return xTextBox.Bottom - xTextBox.Top

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Win32 DT_ format bits for DrawText, combined with Or and cleared with And Not. DT_TOP and
    ''' DT_LEFT are 0, so they set no bit.
    ''' </summary>
    Private Enum DrawTextFormatFlags
        DT_TOP = 0
        DT_LEFT = 0
        DT_CENTER = 1
        DT_RIGHT = 2
        DT_VCENTER = 4
        DT_BOTTOM = 8
        DT_WORDBREAK = 16
        DT_SINGLELINE = 32
        DT_EXPANDTABS = 64
        DT_TABSTOP = 128
        DT_NOCLIP = 256
        DT_EXTERNALLEADING = 512
        DT_CALCRECT = 1024
        DT_NOPREFIX = 2048
        DT_INTERNAL = 4096
        DT_EDITCONTROL = 8192
        DT_PATH_ELLIPSIS = 16384
        DT_END_ELLIPSIS = 32768
        DT_MODIFYSTRING = 65536
        DT_RTLREADING = 131072
        DT_WORD_ELLIPSIS = 262144
    End Enum

    ''' <summary>
    ''' Hashes the bytes of the string in Encoding.Default, whose code page depends on the system,
    ''' so the same text can hash differently elsewhere. The 16 hash bytes become 32 hex digits.
    ''' </summary>
    Public Function Md5Hash( _
        ByVal input As String _
    ) As String
        Try
            Dim md5 As System.Security.Cryptography.MD5 = _
                System.Security.Cryptography.MD5.Create()

            Dim Bytes() As Byte
            Bytes = md5.ComputeHash(System.Text.Encoding.Default.GetBytes(input))

            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()

            Dim i As Integer

            For i = 0 To Bytes.Length - 1
                ' "x2" writes each byte as two lowercase hex digits, padding small values, e.g. 10
                ' becomes 0a.
                sb.Append(Bytes(i).ToString("x2"))
            Next i

            Return sb.ToString()
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

End Class

''' <summary>
''' The values are explicit, so the order of the members does not change their numbers.
''' </summary>
<ComVisible(True)> _
Public Enum VBATextDataFormat
    ''' <summary>UTF-8で、html形式。</summary>
    Html = 3
    ''' <summary>UTF-8で、カンマ区切り形式。</summary>
    CommaSeparatedValue = 4
    ''' <summary>ASCIIで、リッチテキスト形式。</summary>
    Rtf = 2
    ''' <summary>ASCIIで、テキスト形式。</summary>
    Text = 0
    ''' <summary>UTF-16で、テキスト形式。</summary>
    UnicodeText = 1
End Enum

''' <summary>
''' These numbers must stay in step with the Case values in GetEncoding, which turns them into
''' encodings. Zero and negative values keep them apart from real code pages, which GetEncoding
''' receives as positive numbers.
''' </summary>
<ComVisible(True)> _
Public Enum VBATextEncoding
    ''' <summary>文字コード Unicode (UTF-16) </summary>
    Unicode = 0
    ''' <summary>文字コード ASCII </summary>
    ASCII = -1
    ''' <summary>文字コード UTF7 </summary>
    UTF7 = -7
    ''' <summary>文字コード UTF8 </summary>
    UTF8 = -8
    ''' <summary>文字コード UTF32 </summary>
    UTF32 = -32

End Enum
