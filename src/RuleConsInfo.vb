''' <summary>
''' The column indexes of a rule row and the marker characters of a rule file. No Khmer code
''' uses a marker, so a cell holds either a marker or the code it stands for.
''' </summary>
Public Class RuleConsInfo
    Public Const CONSONANT As Integer = 0
    Public Const SUBSCRIPT As Integer = 1
    Public Const CONSONANT_SHIFTER As Integer = 2
    Public Const VOWEL As Integer = 3
    Public Const VARIOUS_SIGN As Integer = 4

    ' Left side, consonant column: a consonant of either sound, of sound A or of sound O.
    Public Const KCC_EITHER_SOUND As Char = "%"c
    Public Const KCC_SOUND_A As Char = "A"c
    Public Const KCC_SOUND_O As Char = "O"c
    ' Left side, other columns: the part must be there, must not be there, or may be either.
    Public Const OTHER_EXIST As Char = "+"c
    Public Const OTHER_NOT_EXIST As Char = "-"c
    Public Const OTHER_OPTIONAL As Char = "*"c
    ' Right side: copy the part, leave it out, or write the consonant of the other series.
    Public Const RIGHT_SAME As Char = "@"c
    Public Const RIGHT_NOT_EXIST As Char = "_"c
    Public Const RIGHT_ALTERNATESOUND As Char = "^"c
End Class
