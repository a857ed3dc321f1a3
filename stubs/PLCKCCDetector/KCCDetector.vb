' Stand-in for the cluster detector library PLCKCCDetector, which can't be had here.

''' <summary>
''' The cluster detector; only its character recognizer is used.
''' </summary>
Public Class KCCDetector
    Public chrRecognizer As New CharacterRecognizer()
End Class
