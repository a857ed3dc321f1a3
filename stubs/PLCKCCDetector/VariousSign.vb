' Stand-in for the cluster detector library PLCKCCDetector, which can't be had here.

''' <summary>
''' A various sign; an Omittable sign may be left out of the output.
''' </summary>
Public Class VariousSign
    Inherits KhmerCharacter
    Public Omittable As Boolean

    Public Sub New(ByVal c As Char, ByVal canOmit As Boolean)
        MyBase.New(c)
        Omittable = canOmit
    End Sub
End Class
