Imports PLCKCCDetector.KCCBufferInfo
Imports SolnoNia.KCCSOUND

''' <summary>
''' A caller's usual flow: load a rule file (the sample, or the path given as the argument),
''' then for each cluster of a word get the three rule numbers, prune them with reallyMatch and
''' pass them to fillBuffer, which may move the index on.
''' </summary>
Module Program
    Private ReadOnly detector As New PLCKCCDetector.KCCDetector()

    Function Main(ByVal args() As String) As Integer
        Dim fileName As String = If(args.Length > 0, args(0), IO.Path.Combine(AppContext.BaseDirectory, "sample.plc"))
        Dim engine As RuleEngine
        Try
            engine = New RuleEngine(fileName)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Show(engine, "គាត់", Cluster(SOUND_O, CONSONANT, "គ"c, VOWEL, "ា"c), Cluster(SOUND_A, CONSONANT, "ត"c, VARIOUS_SIGN_1, "់"c))
        Show(engine, "ឥឡូវ", Cluster(NO_SOUND, CONSONANT, "ឥ"c), Cluster(SOUND_A, CONSONANT, "ឡ"c, VOWEL, "ូ"c), _
            Cluster(SOUND_O, CONSONANT, "វ"c))
        Show(engine, "ស្រុក", Cluster(SOUND_A, CONSONANT, "ស"c, SUB_SCRIPT1, "រ"c, VOWEL, "ុ"c), Cluster(SOUND_A, CONSONANT, "ក"c))
        Show(engine, "ណាស់", Cluster(SOUND_A, CONSONANT, "ណ"c, VOWEL, "ា"c), Cluster(SOUND_A, CONSONANT, "ស"c, VARIOUS_SIGN_1, "់"c))
        Return 0
    End Function

    ''' <summary>
    ''' A cluster of the given sound, from pairs of a slot and the character in it.
    ''' </summary>
    Private Function Cluster(ByVal sound As KCCSOUND, ByVal ParamArray parts() As Object) As KCCBuffer
        Dim k As New KCCBuffer()
        k.kccSound = sound
        For i As Integer = 0 To parts.Length - 1 Step 2
            k.kh(CInt(parts(i))) = detector.chrRecognizer.getCharacter(CChar(parts(i + 1)))
        Next
        Return k
    End Function

    Private Sub Show(ByVal engine As RuleEngine, ByVal word As String, ByVal ParamArray khs() As KCCBuffer)
        Dim output As String = ""
        Dim index As Integer = 0
        While index < khs.Length
            Dim crn = engine.getConsonantRulesNumber(khs, index)
            Dim srn = engine.getSubscriptRulesNumber(khs, index)
            Dim vrn = engine.getVowelRulesNumber(khs, index)
            engine.reallyMatch(detector, khs(index), crn, srn, vrn)
            output &= engine.fillBuffer(khs(index), crn, srn, vrn, detector, index)
            index += 1
        End While
        Console.WriteLine(word & " -> " & output)
    End Sub
End Module
