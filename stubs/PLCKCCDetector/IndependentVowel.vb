' Stand-in for the cluster detector library PLCKCCDetector, which can't be had here.

''' <summary>
''' An independent vowel; SimSound is the consonant-and-vowel spelling that sounds the same.
''' </summary>
Public Class IndependentVowel
    Inherits KhmerCharacter
    Public SimSound As String

    Public Sub New(ByVal c As Char, ByVal sound As String)
        MyBase.New(c)
        SimSound = sound
    End Sub
End Class
