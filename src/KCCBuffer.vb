''' <summary>
''' One detected cluster: kh has one slot per KCCBufferInfo member, Nothing where the cluster
''' has no such part, and kccSound is the sound of its consonant.
''' </summary>
Public Class KCCBuffer
    Public kh(PLCKCCDetector.KCCBufferInfo.OTHERS) As PLCKCCDetector.KhmerCharacter
    Public kccSound As KCCSOUND
End Class
