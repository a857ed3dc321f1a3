''' <summary>
''' Consonant sound class that matchConsonant compares against a rule's sound markers.
''' </summary>
Public Enum KCCSOUND As Byte
    SOUND_A = 0
    SOUND_O = 1
    NO_SOUND = 2
End Enum
