' Stand-in for the cluster detector library PLCKCCDetector, which can't be had here.

''' <summary>
''' The slots of a detected cluster, in the order KCCBuffer.kh holds them.
''' </summary>
Public Enum KCCBufferInfo
    CONSONANT
    ROBAT
    SUB_SCRIPT1
    SUB_SCRIPT2
    CONSONANT_SHIFTER
    VOWEL
    VARIOUS_SIGN_1
    VARIOUS_SIGN_2
    OTHER_SUBSCRIPT
    ZWJ
    OTHERS
End Enum
