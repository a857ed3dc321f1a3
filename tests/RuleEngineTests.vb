Imports PLCKCCDetector.KCCBufferInfo
Imports SolnoNia.KCCSOUND

''' <summary>
''' Drives RuleEngine as a caller does, on small rule files written by the tests.
''' </summary>
Public Class RuleEngineTests
    ''' <summary>
    ''' Shared by every test; only its chrRecognizer is used, to turn characters into Consonant,
    ''' IndependentVowel, VariousSign or plain objects.
    ''' </summary>
    Private Shared ReadOnly detector As New PLCKCCDetector.KCCDetector()

    ''' <summary>
    ''' GetTempFileName creates an empty file and returns its path, and WriteAllLines then replaces
    ''' the contents, so each call gives a separate file.
    ''' </summary>
    Private Shared Function WriteFile(ByVal ParamArray lines() As String) As String
        Dim path As String = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(path, lines)
        Return path
    End Function

    ''' <summary>
    ''' Loads a file of the author header, the C, S and V count lines, and the rule lines given.
    ''' </summary>
    Private Shared Function Load(ByVal ParamArray ruleLines() As String) As RuleEngine
        ' A rule line's leading digit gives its kind: 1 consonant, 2 subscript, 3 vowel. For
        ' example, two lines starting "1" and one starting "3" give the counts C 2, S 0 and V 1.
        Dim count = Function(kind As String) ruleLines.Count(Function(l) l.StartsWith(kind))
        ' The author line comes first because RefusesAFileWithoutTheAuthorHeader shows a file
        ' without it is refused.
        Dim head As String() = {"# Author : ElreRio", "C" & vbTab & count("1"), "S" & vbTab & count("2"), "V" & vbTab & count("3")}
        Return New RuleEngine(WriteFile(head.Concat(ruleLines).ToArray()))
    End Function

    ''' <summary>
    ''' A cluster of the given sound, from pairs of a slot and the character in it.
    ''' </summary>
    Private Shared Function Cluster(ByVal sound As KCCSOUND, ByVal ParamArray parts() As Object) As KCCBuffer
        Dim k As New KCCBuffer()
        k.kccSound = sound
        ' parts alternates a KCCBufferInfo slot with the character for it, so an odd count fails
        ' at parts(i + 1). Slots not named stay Nothing.
        For i As Integer = 0 To parts.Length - 1 Step 2
            k.kh(CInt(parts(i))) = detector.chrRecognizer.getCharacter(CChar(parts(i + 1)))
        Next
        Return k
    End Function

    Private Shared Function Numbers(ByVal lookup As Func(Of KCCBuffer(), Integer, Integer), ByVal khs() As KCCBuffer) As Integer()
        ' The lookup gets the whole array and an index, so two-row rules can see the clusters next
        ' to index.
        Return Enumerable.Range(0, khs.Length).Select(Function(i) lookup(khs, i)).ToArray()
    End Function

    ''' <summary>
    ''' The three lookups, then fillBuffer, for the cluster at index.
    ''' </summary>
    Private Shared Function Convert(ByVal e As RuleEngine, ByVal khs() As KCCBuffer, ByRef index As Integer) As String
        ' The three numbers are passed to fillBuffer unpruned; these tests do not call
        ' reallyMatch.
        Dim crn = e.getConsonantRulesNumber(khs, index)
        Dim srn = e.getSubscriptRulesNumber(khs, index)
        Dim vrn = e.getVowelRulesNumber(khs, index)
        Return e.fillBuffer(khs(index), crn, srn, vrn, detector, index)
    End Function

    Private Shared Function Outputs(ByVal e As RuleEngine, ByVal ParamArray khs() As KCCBuffer) As String()
        ' Each cluster is converted on its own: if fillBuffer moves index, that changes only the
        ' lambda's i, and the next cluster is still converted.
        Return Enumerable.Range(0, khs.Length).Select(Function(i) Convert(e, khs, i)).ToArray()
    End Function

    <Fact>
    Public Sub LoadsRuleLinesIntoTheirTablesInFileOrder()
        ' The count lines come in the order C, V, S, and kind 1 and 3 lines are mixed. The asserts
        ' expect stray lines to be skipped, each rule to land in its own table in file order, and
        ' a two-row rule to keep both rows, so row 1 of the second consonant rule holds A.
        Dim e As New RuleEngine(WriteFile("# comment", "# Author : ElreRio", "C" & vbTab & "2", "V" & vbTab & "1", _
            "S" & vbTab & "0", "1 ក---- = ខ@@@@", "3 %*-ា* O**** = @@@_@ _____", "1 ខ**** A---- = @@@@@ _@@@@", "ignored line"))
        Assert.Equal(2, e.consonantRules.Length)
        Assert.Equal("ខ"c, e.consonantRules(0).mapping(0, RuleConsInfo.CONSONANT))
        Assert.Equal(RuleConsInfo.KCC_SOUND_A, e.consonantRules(1).rule(1, RuleConsInfo.CONSONANT))
        Assert.IsType(Of VowelRule)(e.vowelRules(0))
        Assert.Equal(RuleConsInfo.RIGHT_NOT_EXIST, e.vowelRules(0).mapping(1, RuleConsInfo.VARIOUS_SIGN))
        Assert.Empty(e.subscriptRules)
    End Sub

    <Fact>
    Public Sub RefusesAFileWithoutTheAuthorHeader()
        Dim path As String = WriteFile("C" & vbTab & "1", "1 ក---- = ខ@@@@")
        ' Assert.Throws needs the exact type Exception, not a subclass.
        Dim ex = Assert.Throws(Of Exception)(Function() New RuleEngine(path))
        Assert.StartsWith("NOT PLC FILE", ex.Message)
        Assert.Contains(path, ex.Message)
    End Sub

    <Fact>
    Public Sub LookupsReturnTheFirstMatchingRuleElseMinusOne()
        Dim e = Load("1 ខ---- = @@@@@", "1 ក**** = @@@@@", "1 ក---- = @@@@@", "2 %ម*** = @@@@@", "2 %+*** = @@@@@", _
            "3 %*-ិ* = @@@@@", "3 %*-+* = @@@@@")
        ' Trace for the consonant lookup: ក fails rule 0 (ខ) and matches rule 1 (ក****) before
        ' rule 2 is tried, giving 1. ង matches no rule, giving -1.
        Dim khs = {Cluster(SOUND_A, CONSONANT, "ក"c), Cluster(SOUND_A, CONSONANT, "ក"c, SUB_SCRIPT1, "ស"c, VOWEL, "ិ"c), _
            Cluster(SOUND_O, CONSONANT, "ង"c, VOWEL, "ា"c)}
        Assert.Equal({1, 1, -1}, Numbers(AddressOf e.getConsonantRulesNumber, khs))
        Assert.Equal({-1, 1, -1}, Numbers(AddressOf e.getSubscriptRulesNumber, khs))
        Assert.Equal({-1, 0, 1}, Numbers(AddressOf e.getVowelRulesNumber, khs))
    End Sub

    <Fact>
    Public Sub TwoRowRulesNeedTheClusterBeforeOrAfter()
        ' Consonant rows line up with the previous cluster and the current one, while vowel rows
        ' line up with the current cluster and the next one. So index 0 finds a consonant rule
        ' only through the vowel lookup, and index 1 only through the consonant lookup.
        Dim e = Load("1 ខ---- ខ---- = @@@@@ ឃ@@@@", "3 ខ---- ខ---- = @@@@@ @@@@@")
        Dim khs = {Cluster(SOUND_A, CONSONANT, "ខ"c), Cluster(SOUND_A, CONSONANT, "ខ"c)}
        Assert.Equal({-1, 0}, Numbers(AddressOf e.getConsonantRulesNumber, khs))
        Assert.Equal({0, -1}, Numbers(AddressOf e.getVowelRulesNumber, khs))
        ' A two-row consonant mapping writes its second row.
        Assert.Equal("ឃ", Convert(e, khs, 1))
    End Sub

    <Fact>
    Public Sub SoundMarkersMatchByTheClusterSound()
        ' A NO_SOUND cluster matches both the O and the A marker; a cluster with an empty
        ' consonant slot matches nothing, giving -1.
        Dim e = Load("1 O---- = @@@@@", "1 A---- = @@@@@", "2 O---- = @@@@@", "2 %---- = @@@@@", "3 A---- = @@@@@", "3 %---- = @@@@@")
        Dim khs = {Cluster(SOUND_A, CONSONANT, "ក"c), Cluster(SOUND_O, CONSONANT, "គ"c), Cluster(NO_SOUND, CONSONANT, "ឥ"c), _
            Cluster(NO_SOUND, OTHERS, " "c)}
        Assert.Equal({1, 0, 0, -1}, Numbers(AddressOf e.getConsonantRulesNumber, khs))
        Assert.Equal({1, 0, 0, -1}, Numbers(AddressOf e.getSubscriptRulesNumber, khs))
        Assert.Equal({0, 1, 0, -1}, Numbers(AddressOf e.getVowelRulesNumber, khs))
    End Sub

    <Fact>
    Public Sub FillBufferWritesThePlainAndTheSoundShiftOutput()
        Dim e = Load("3 O*-ា* = ^@@@@")
        ' The vowel rule needs sound O, so the first cluster is written as it stands, trailing
        ' space included. ព is shifted to its CoChar ប.
        Assert.Equal({"កសា ", "បា"}, Outputs(e, _
            Cluster(SOUND_A, CONSONANT, "ក"c, SUB_SCRIPT1, "ស"c, VOWEL, "ា"c, OTHERS, " "c), _
            Cluster(SOUND_O, CONSONANT, "ព"c, VOWEL, "ា"c)))
    End Sub

    <Fact>
    Public Sub ConsonantMappingCopiesDropsOrReplaces()
        ' @ copies the consonant, _ drops it, and any other character replaces it.
        Dim e = Load("1 ក---- = @@@@@", "1 ខ---- = _@@@@", "1 ច---- = ជ@@@@", "1 ឥ---- = @@@@@")
        ' The robat stays when its consonant is left out; an independent vowel is written as its SimSound.
        Assert.Equal({"ក", "៌", "ជ", "អិ"}, Outputs(e, Cluster(SOUND_A, CONSONANT, "ក"c), _
            Cluster(SOUND_A, CONSONANT, "ខ"c, ROBAT, "៌"c), Cluster(SOUND_A, CONSONANT, "ច"c), Cluster(NO_SOUND, CONSONANT, "ឥ"c)))
    End Sub

    <Fact>
    Public Sub SubscriptMappingCopiesDropsOrReplaces()
        ' A subscript rule matches either subscript slot and acts on the one it matched, copying
        ' the other. For example, (ម, ស) hits rule 1 through SUB_SCRIPT2 and loses ស, giving កម.
        ' The subscripts are written as bare consonants.
        Dim e = Load("2 %រ*** = @ល@@@", "2 %ស*** = @_@@@", "2 %ម*** = @@@@@")
        Assert.Equal({"កសល", "កម", "កម", "កមង"}, Outputs(e, _
            Cluster(SOUND_A, CONSONANT, "ក"c, SUB_SCRIPT1, "ស"c, SUB_SCRIPT2, "រ"c), _
            Cluster(SOUND_A, CONSONANT, "ក"c, SUB_SCRIPT1, "ស"c, SUB_SCRIPT2, "ម"c), _
            Cluster(SOUND_A, CONSONANT, "ក"c, SUB_SCRIPT1, "ម"c, SUB_SCRIPT2, "ស"c), _
            Cluster(SOUND_A, CONSONANT, "ក"c, SUB_SCRIPT1, "ម"c, SUB_SCRIPT2, "ង"c)))
    End Sub

    <Fact>
    Public Sub VowelMappingCopiesDropsOrReplacesAndLeavesOmittableSignsOut()
        ' ំ ់ after េ matches rule 3 on the first sign, which drops ំ and keeps ់. ៎ ះ matches
        ' rule 4 on the second sign, which replaces ះ with ៈ.
        Dim e = Load("3 %*-ា* = @@@@@", "3 %*-ិ* = @@@_@", "3 %*-ុ* = @@@ូ@", "3 %*-*ំ = @@@@_", "3 %*-*ះ = @@@@ៈ")
        ' ៎ is Omittable: it is left out unless a rule replaces it.
        Assert.Equal({"កាំ", "ក", "កូ", "កេ់", "កៈ", "កែ"}, Outputs(e, _
            Cluster(SOUND_A, CONSONANT, "ក"c, VOWEL, "ា"c, VARIOUS_SIGN_1, "ំ"c, VARIOUS_SIGN_2, "៎"c), _
            Cluster(SOUND_A, CONSONANT, "ក"c, VOWEL, "ិ"c), _
            Cluster(SOUND_A, CONSONANT, "ក"c, VOWEL, "ុ"c), _
            Cluster(SOUND_A, CONSONANT, "ក"c, VOWEL, "េ"c, VARIOUS_SIGN_1, "ំ"c, VARIOUS_SIGN_2, "់"c), _
            Cluster(SOUND_A, CONSONANT, "ក"c, VARIOUS_SIGN_1, "៎"c, VARIOUS_SIGN_2, "ះ"c), _
            Cluster(SOUND_A, CONSONANT, "ក"c, VOWEL, "ែ"c, VARIOUS_SIGN_1, "៎"c)))
    End Sub

    <Fact>
    Public Sub OnlyAnEmptySecondVowelMappingRowMovesTheIndexOn()
        ' The first rule's second mapping row is all _, so the next cluster is consumed and index
        ' becomes 1. The second rule copies its second row, so index stays at 2.
        Dim e = Load("3 %*-ា* %**** = @@@@@ _____", "3 %*-ិ* %**** = @@@@@ @@@@@")
        Dim khs = {Cluster(SOUND_A, CONSONANT, "ក"c, VOWEL, "ា"c), Cluster(SOUND_A, CONSONANT, "ខ"c), _
            Cluster(SOUND_A, CONSONANT, "ក"c, VOWEL, "ិ"c), Cluster(SOUND_A, CONSONANT, "ខ"c)}
        Dim index As Integer = 0
        Assert.Equal("កា", Convert(e, khs, index))
        Assert.Equal(1, index)
        index = 2
        Assert.Equal("កិ", Convert(e, khs, index))
        Assert.Equal(2, index)
    End Sub

    <Fact>
    Public Sub SoundShiftWritesCoCharsOrFallsBackWithoutOne()
        ' From PAIRS, ក pairs with គ, ប with ព and ត with ទ. A consonant shifter is kept after the
        ' shifted consonant.
        Dim e = Load("3 %**** = ^@@@@")
        ' With two subscripts the first one is shifted; ង has no CoChar, so its cluster is copied, and
        ' so is an independent vowel, as its SimSound. The robat stays after the shifted consonant.
        Assert.Equal({"គា", "ងា", "ព៊", "កទម", "គ៌ា", "អិ"}, Outputs(e, _
            Cluster(SOUND_A, CONSONANT, "ក"c, VOWEL, "ា"c), _
            Cluster(SOUND_O, CONSONANT, "ង"c, VOWEL, "ា"c), _
            Cluster(SOUND_A, CONSONANT, "ប"c, CONSONANT_SHIFTER, "៊"c), _
            Cluster(SOUND_A, CONSONANT, "ក"c, SUB_SCRIPT1, "ត"c, SUB_SCRIPT2, "ម"c), _
            Cluster(SOUND_A, CONSONANT, "ក"c, ROBAT, "៌"c, VOWEL, "ា"c), _
            Cluster(NO_SOUND, CONSONANT, "ឥ"c)))
        ' A consonant rule's alternate sound shifts the first subscript and copies the base consonant.
        Assert.Equal("កទម", Outputs(Load("1 %**** = ^@@@@"), _
            Cluster(SOUND_A, CONSONANT, "ក"c, SUB_SCRIPT1, "ត"c, SUB_SCRIPT2, "ម"c))(0))
    End Sub

    <Fact>
    Public Sub SoundShiftLeavesOutEachSubscriptEqualToTheRule()
        ' The first subscript left after the drop is the one shifted: in ត ប, ត is dropped and ប
        ' stays, giving កបា. In ប ត, ប becomes ព and ត is dropped, giving កពា.
        Dim e = Load("2 %ត*** = @_@@@", "3 %**** = ^@@@@")
        Assert.Equal({"កបា", "កពា"}, Outputs(e, _
            Cluster(SOUND_A, CONSONANT, "ក"c, SUB_SCRIPT1, "ត"c, SUB_SCRIPT2, "ប"c, VOWEL, "ា"c), _
            Cluster(SOUND_A, CONSONANT, "ក"c, SUB_SCRIPT1, "ប"c, SUB_SCRIPT2, "ត"c, VOWEL, "ា"c)))
    End Sub

    <Fact>
    Public Sub ReallyMatchDropsAlternateSoundRulesWithoutACoChar()
        ' Rules 1 and 3 ask for the alternate sound, while rule 2 copies, so only srn should
        ' survive when no CoChar exists.
        Dim e = Load("1 %**** = ^@@@@", "2 %+*** = @@@@@", "3 %**** = ^@@@@")
        Dim pruned = Function(k As KCCBuffer) As Integer()
                         Dim khs = {k}
                         Dim crn = e.getConsonantRulesNumber(khs, 0)
                         Dim srn = e.getSubscriptRulesNumber(khs, 0)
                         Dim vrn = e.getVowelRulesNumber(khs, 0)
                         e.reallyMatch(detector, k, crn, srn, vrn)
                         Return {crn, srn, vrn}
                     End Function
        ' ង has no CoChar, so crn and vrn go to -1, while srn stays 0.
        Assert.Equal({-1, 0, -1}, pruned(Cluster(SOUND_O, CONSONANT, "ង"c, SUB_SCRIPT1, "ស"c)))
        Assert.Equal({0, 0, 0}, pruned(Cluster(SOUND_A, CONSONANT, "ក"c, SUB_SCRIPT1, "ស"c)))
        ' With two subscripts the first subscript decides, not the base consonant.
        Assert.Equal({-1, 0, -1}, pruned(Cluster(SOUND_A, CONSONANT, "ក"c, SUB_SCRIPT1, "ស"c, SUB_SCRIPT2, "ម"c)))
        ' ត is in PAIRS, so this cluster keeps all three numbers even though its base ង has no
        ' CoChar.
        Assert.Equal({0, 0, 0}, pruned(Cluster(SOUND_O, CONSONANT, "ង"c, SUB_SCRIPT1, "ត"c, SUB_SCRIPT2, "ម"c)))
        ' An independent vowel has no CoChar either.
        Assert.Equal({-1, -1, -1}, pruned(Cluster(NO_SOUND, CONSONANT, "ឥ"c)))
    End Sub
End Class
