' Stand-in for the cluster detector library PLCKCCDetector, which can't be had here.

''' <summary>
''' Turns one Khmer code into its character object.
''' </summary>
Public Class CharacterRecognizer
    ' Consonants of the two series with the same sound, side by side: each pair's partner is
    ' at the index with the lowest bit flipped.
    Private Const PAIRS As String = "កគខឃចជឆឈដឌឋឍតទថធបពផភណនឡល"
    ' SimSound of the independent vowels U+17A3 to U+17B3, in code order.
    Private Shared ReadOnly SIM_SOUNDS As String() = {"អ", "អា", "អិ", "អី", "អុ", "អុក", "អូ", _
        "អៅ", "រឹ", "រឺ", "លឹ", "លឺ", "អេ", "អៃ", "អោ", "អោ", "អៅ"}
    Private Const SIGNS As String = "ំះៈ់៍៎៏័៑៓៝"
    Private Const OMITTABLE_SIGNS As String = "៎៏៑៝"

    ''' <summary>
    ''' Returns a Consonant for U+1780 to U+17A2, an IndependentVowel for U+17A3 to U+17B3, a
    ''' VariousSign for a sign, and a plain KhmerCharacter for any other code.
    ''' </summary>
    Public Function getCharacter(ByVal c As Char) As KhmerCharacter
        If c >= ChrW(&H1780) AndAlso c <= ChrW(&H17A2) Then
            Dim i As Integer = PAIRS.IndexOf(c)
            If i < 0 Then
                Return New Consonant(c, Chr(0))
            End If
            Return New Consonant(c, PAIRS(i Xor 1))
        ElseIf c >= ChrW(&H17A3) AndAlso c <= ChrW(&H17B3) Then
            Return New IndependentVowel(c, SIM_SOUNDS(AscW(c) - &H17A3))
        ElseIf SIGNS.IndexOf(c) >= 0 Then
            Return New VariousSign(c, OMITTABLE_SIGNS.IndexOf(c) >= 0)
        End If
        Return New KhmerCharacter(c)
    End Function
End Class
