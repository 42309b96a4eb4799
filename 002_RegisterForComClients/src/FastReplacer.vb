Namespace Global.Omega.Alpha.Common

  ''' <summary>
  ''' Collects text and replaces its tokens. A token starts with the opening delimiter and ends
  ''' with the closing one, such as "{Guid}"; CaseSensitive False matches tokens in any case.
  ''' </summary>
  <Runtime.InteropServices.ComVisible(False)> _
  Public Class FastReplacer
    Private ReadOnly m_Open As String
    Private ReadOnly m_Close As String
    Private ReadOnly m_Compare As CompareMethod
    Private m_Text As New Text.StringBuilder

    Public Sub New(ByVal OpenDelimiter As String, ByVal CloseDelimiter As String, Optional ByVal CaseSensitive As Boolean = True)
      m_Open = OpenDelimiter
      m_Close = CloseDelimiter
      m_Compare = If(CaseSensitive, CompareMethod.Binary, CompareMethod.Text)
    End Sub

    Public Sub Append(ByVal Text As String)
      m_Text.Append(Text)
    End Sub

    Public Sub Replace(ByVal Token As String, ByVal Value As String)
      If Not (Token.StartsWith(m_Open) AndAlso Token.EndsWith(m_Close)) Then
        Throw New ArgumentException("Token must start with " & m_Open & " and end with " & m_Close, "Token")
      End If
      If m_Text.Length = 0 Then Return
      m_Text = New Text.StringBuilder(Strings.Replace(m_Text.ToString, Token, If(Value, ""), , , m_Compare))
    End Sub

    Public Overrides Function ToString() As String
      Return m_Text.ToString
    End Function
  End Class

End Namespace
