''' <summary>
''' Base of the consonant, subscript and vowel rules. rule holds the left side of a rule line
''' and mapping its right side, one row per cluster and one column per RuleConsInfo column.
''' </summary>
Public MustInherit Class Rule
    Public rule(,) As Char
    Public mapping(,) As Char

    ''' <summary>
    ''' Each side is a list of rows separated by spaces; a row is five cells, one Char each, in
    ''' the order consonant, subscript, shifter, vowel, various sign.
    ''' </summary>
    Public Sub New(ByVal rules As String, ByVal mapp As String)
        rule = parseSide(rules)
        mapping = parseSide(mapp)
    End Sub

    Public MustOverride Function matchRule(ByVal khScr() As KCCBuffer, ByRef index As Integer) As Boolean

    Private Shared Function parseSide(ByVal side As String) As Char(,)
        Dim rows As String() = side.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim table(rows.Length - 1, RuleConsInfo.VARIOUS_SIGN) As Char
        For r As Integer = 0 To rows.Length - 1
            For c As Integer = 0 To RuleConsInfo.VARIOUS_SIGN
                table(r, c) = rows(r)(c)
            Next
        Next
        Return table
    End Function
End Class
