' Stand-in for the outside library's EasyFC functions, which no registry serves.
Public Class EasyFC
    ''' <summary>Doubles single quotes, so that Text can stand inside a quoted SQL string.</summary>
    Public Shared Function SQLEncode(ByVal Text As String) As String
        Return Replace(Text, "'", "''")
    End Function

    ' The first GB2312 code of each pinyin initial; level-1 characters are ordered by pinyin.
    Private Shared ReadOnly SpellStarts() As Integer = {45217, 45253, 45761, 46318, 46826, 47010, 47297, 47614, 48119, 49062, 49324,
        49896, 50371, 50614, 50622, 50906, 51387, 51446, 52218, 52698, 52980, 53689, 54481, 55290}
    Private Const SpellLetters As String = "ABCDEFGHJKLMNOPQRSTWXYZ"

    ''' <summary>The upper-case pinyin initials of Text (张三 gives ZS); other characters are kept.</summary>
    Public Shared Function GetChineseSpell(ByVal Text As String) As String
        Dim Spell As String = ""
        For Each c As Char In Text
            Dim Bytes() As Byte = System.Text.Encoding.GetEncoding(936).GetBytes(c)
            Dim Code As Integer = If(Bytes.Length = 2, Bytes(0) * 256 + Bytes(1), 0)
            Dim i As Integer = Array.FindLastIndex(SpellStarts, Function(Start) Start <= Code)
            Spell &= If(i >= 0 AndAlso i < SpellLetters.Length, SpellLetters(i), c)
        Next
        Return Spell
    End Function
End Class
