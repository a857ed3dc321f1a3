' Stand-in for the cluster detector library PLCKCCDetector, which can't be had here.

''' <summary>
''' One character of a cluster; code is its Unicode character.
''' </summary>
Public Class KhmerCharacter
    Public code As Char

    Public Sub New(ByVal c As Char)
        code = c
    End Sub
End Class
