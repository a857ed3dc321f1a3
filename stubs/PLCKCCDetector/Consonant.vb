' Stand-in for the cluster detector library PLCKCCDetector, which can't be had here.

''' <summary>
''' A consonant; CoChar is the consonant of the other series with the same sound, or Chr(0)
''' when there is none.
''' </summary>
Public Class Consonant
    Inherits KhmerCharacter
    Public CoChar As Char

    Public Sub New(ByVal c As Char, ByVal other As Char)
        MyBase.New(c)
        CoChar = other
    End Sub
End Class
