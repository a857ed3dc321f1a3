Imports System

Imports PLCKCCDetector

''' <summary>
''' Class SubscriptRule
''' </summary>
Public Class SubscriptRule
    Inherits Rule


    ''' <summary>
    ''' This methods checks KccBuffer (a buffer of KCC characters) is match this rule or not.
    ''' </summary>
    ''' <param name="khScr">KccBuffer.</param>
    ''' <param name="index">Index of a buffer, that starting to match.</param>
    ''' <returns>If match >> true. Not match >> false</returns>
    Public Overloads Overrides Function matchRule(ByVal khScr() As KCCBuffer, ByRef index As Integer) As Boolean
        ' Only one cluster is ever checked here. Rule row 0 is read and any further rows are
        ' ignored, unlike VowelRule, which can also require the next cluster.
        Try
            ' khScr(index) throws when index is outside the buffer, and the Catch turns that into
            ' a plain Exception. Index is passed ByRef but is never changed here.
            Dim kh As KCCBuffer = khScr(index)
            Dim rindex As Integer = 0
            ' The subscript, shifter, consonant, vowel and sign checks run in that order and stop
            ' at the first failure. Reordering them does not change the result, because each check
            ' reads only its own rule column and its own slots.
            If (matchSubscript(kh, rindex) AndAlso matchConsonantShifter(kh, rindex) AndAlso matchConsonant(kh, rindex) AndAlso matchVowel(kh, rindex) AndAlso matchVS(kh, rindex)) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' Failures reach the caller as a new Exception that carries only the original message.
            ' The original type and stack trace are not kept.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    '''   Constructor of the PLCKCCDetector.Rule.
    ''' </summary>
    ''' <param name="rules">Rules syntax. Syntax structure: Subscript (including subscript type1, 2, 3, 4), Consonant, Vowel, VS</param>
    ''' <param name="mapp"></param>
    Public Sub New(ByVal rules As String, ByVal mapp As String)
        ' The rule text and mapp go to the base constructor unchanged. The rule table that the
        ' match methods index as rule(row, column) comes from Rule, not from this class.
        MyBase.New(rules, mapp)
    End Sub

    ''' <summary>
    ''' This methods checks, This Kcc is match this rule or not.
    ''' </summary>
    ''' <param name="kh">Kcc.</param>
    ''' <param name="indexRule">Index of Char, that starting to match.</param>
    ''' <returns>If match >> true. Not match >> false</returns>
    Protected Function matchConsonant(ByVal kh As KCCBuffer, ByVal indexRule As Integer) As Boolean
        Try
            ' KCC_EITHER_SOUND, KCC_SOUND_A and KCC_SOUND_O match by the cluster's kccSound. Any
            ' other consonant cell must equal the consonant code.
            If (rule(indexRule, RuleConsInfo.CONSONANT) = RuleConsInfo.KCC_EITHER_SOUND OrElse rule(indexRule, RuleConsInfo.CONSONANT) = RuleConsInfo.KCC_SOUND_A OrElse rule(indexRule, RuleConsInfo.CONSONANT) = RuleConsInfo.KCC_SOUND_O) Then
                ' Even a sound marker needs a consonant present, so a cluster without one never
                ' matches any rule of this class.
                If (kh.kh(KCCBufferInfo.CONSONANT) Is Nothing) Then
                    Return False
                End If
                Select Case (kh.kccSound)
                    ' SOUND_A passes only for KCC_EITHER_SOUND or KCC_SOUND_A, and SOUND_O passes
                    ' only for KCC_EITHER_SOUND or KCC_SOUND_O. Example: a rule cell of
                    ' KCC_SOUND_O with kccSound SOUND_A returns False.
                    Case KCCSOUND.SOUND_A
                        If (rule(indexRule, RuleConsInfo.CONSONANT) <> RuleConsInfo.KCC_EITHER_SOUND AndAlso rule(indexRule, RuleConsInfo.CONSONANT) <> RuleConsInfo.KCC_SOUND_A) Then
                            Return False
                        End If
                    Case KCCSOUND.SOUND_O
                        If (rule(indexRule, RuleConsInfo.CONSONANT) <> RuleConsInfo.KCC_EITHER_SOUND AndAlso rule(indexRule, RuleConsInfo.CONSONANT) <> RuleConsInfo.KCC_SOUND_O) Then
                            Return False
                        End If
                    ' NO_SOUND accepts every sound marker once the consonant is present.
                    Case KCCSOUND.NO_SOUND
                        If (kh.kh(KCCBufferInfo.CONSONANT) Is Nothing) Then
                            Return False
                        End If
                    Case Else
                        If (kh.kh(KCCBufferInfo.CONSONANT) Is Nothing) Then
                            Return False
                        Else
                            If (kh.kh(KCCBufferInfo.CONSONANT).code <> rule(indexRule, RuleConsInfo.CONSONANT)) Then
                                Return False
                            End If
                        End If
                End Select
            Else
                ' This is an exact match: an empty consonant or a different code fails.
                If (kh.kh(KCCBufferInfo.CONSONANT) Is Nothing) Then
                    Return False
                Else
                    If (kh.kh(KCCBufferInfo.CONSONANT).code <> rule(indexRule, RuleConsInfo.CONSONANT)) Then
                        Return False
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' This methods checks, This Kcc is match this rule or not.
    ''' </summary>
    ''' <param name="kh">Kcc.</param>
    ''' <param name="indexRule">Index of Char, that starting to match.</param>
    ''' <returns>If match >> true. Not match >> false</returns>
    Protected Function matchSubscript(ByVal kh As KCCBuffer, ByVal indexRule As Integer) As Boolean
        Try
            ' The markers OTHER_EXIST, OTHER_NOT_EXIST and OTHER_OPTIONAL test presence only. Any
            ' other value is a subscript code, which is searched for in both subscript slots.
            Select Case rule(indexRule, RuleConsInfo.SUBSCRIPT)
                Case RuleConsInfo.OTHER_EXIST '# for Exist
                    If (kh.kh(KCCBufferInfo.SUB_SCRIPT1) Is Nothing AndAlso kh.kh(KCCBufferInfo.SUB_SCRIPT2) Is Nothing) Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_NOT_EXIST '# for Not exist
                    ' Not exist fails as soon as either subscript slot is filled.
                    If (Not kh.kh(KCCBufferInfo.SUB_SCRIPT1) Is Nothing OrElse Not kh.kh(KCCBufferInfo.SUB_SCRIPT2) Is Nothing) Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_OPTIONAL '# for Optional
                Case Else
                    ' A concrete subscript code cannot match a cluster that has no subscript.
                    If (kh.kh(KCCBufferInfo.SUB_SCRIPT1) Is Nothing AndAlso kh.kh(KCCBufferInfo.SUB_SCRIPT2) Is Nothing) Then
                        Return False
                    Else
                        If (Not kh.kh(KCCBufferInfo.SUB_SCRIPT1) Is Nothing AndAlso Not kh.kh(KCCBufferInfo.SUB_SCRIPT2) Is Nothing) Then
                            ' With both slots filled, the cluster fails only when neither slot
                            ' holds the code.
                            If (kh.kh(KCCBufferInfo.SUB_SCRIPT1).code <> rule(indexRule, RuleConsInfo.SUBSCRIPT) AndAlso kh.kh(KCCBufferInfo.SUB_SCRIPT2).code <> rule(indexRule, RuleConsInfo.SUBSCRIPT)) Then
                                Return False
                            End If
                        Else
                            ' With exactly one slot filled, each check skips the empty slot and
                            ' compares the filled one. Example: SUB_SCRIPT1 empty and SUB_SCRIPT2
                            ' holding the rule code passes.
                            If (Not kh.kh(KCCBufferInfo.SUB_SCRIPT1) Is Nothing AndAlso kh.kh(KCCBufferInfo.SUB_SCRIPT1).code <> rule(indexRule, RuleConsInfo.SUBSCRIPT)) Then
                                Return False
                            End If
                            If (Not kh.kh(KCCBufferInfo.SUB_SCRIPT2) Is Nothing AndAlso kh.kh(KCCBufferInfo.SUB_SCRIPT2).code <> rule(indexRule, RuleConsInfo.SUBSCRIPT)) Then
                                Return False
                            End If
                        End If

                    End If
            End Select
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' This methods checks, This Kcc is match this rule or not.
    ''' </summary>
    ''' <param name="kh">Kcc.</param>
    ''' <param name="indexRule">Index of Char, that starting to match.</param>
    ''' <returns>If match >> true. Not match >> false</returns>
    Private Function matchConsonantShifter(ByVal kh As KCCBuffer, ByVal indexRule As Integer) As Boolean
        Try
            ' This is a single-slot check on CONSONANT_SHIFTER. Exist needs the slot filled, Not
            ' exist needs it empty, and Optional accepts either. Any other value must equal the
            ' code, which also requires the slot to be filled.
            Select Case rule(indexRule, RuleConsInfo.CONSONANT_SHIFTER)
                Case RuleConsInfo.OTHER_EXIST '# for Exist
                    If (kh.kh(KCCBufferInfo.CONSONANT_SHIFTER) Is Nothing) Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_NOT_EXIST '# for Not exist
                    If (Not kh.kh(KCCBufferInfo.CONSONANT_SHIFTER) Is Nothing) Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_OPTIONAL '# for Optional
                Case Else
                    If (kh.kh(KCCBufferInfo.CONSONANT_SHIFTER) Is Nothing) Then
                        Return False
                    Else
                        If (kh.kh(KCCBufferInfo.CONSONANT_SHIFTER).code <> rule(indexRule, RuleConsInfo.CONSONANT_SHIFTER)) Then
                            Return False
                        End If
                    End If
            End Select
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' This methods checks, This Kcc is match this rule or not.
    ''' </summary>
    ''' <param name="kh">Kcc.</param>
    ''' <param name="indexRule">Index of Char, that starting to match.</param>
    ''' <returns>If match >> true. Not match >> false</returns>
    Protected Function matchVowel(ByVal kh As KCCBuffer, ByVal indexRule As Integer) As Boolean
        Try
            ' The vowel column follows the same single-slot pattern. A concrete vowel code rejects
            ' clusters without a vowel as well as clusters with a different one.
            Select Case rule(indexRule, RuleConsInfo.VOWEL)
                Case RuleConsInfo.OTHER_EXIST '# for Exist
                    If (kh.kh(KCCBufferInfo.VOWEL) Is Nothing) Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_NOT_EXIST '# for Not exist
                    If (Not kh.kh(KCCBufferInfo.VOWEL) Is Nothing) Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_OPTIONAL '# for Optional
                Case Else
                    If (kh.kh(KCCBufferInfo.VOWEL) Is Nothing) Then
                        Return False
                    Else
                        If (kh.kh(KCCBufferInfo.VOWEL).code <> rule(indexRule, RuleConsInfo.VOWEL)) Then
                            Return False
                        End If
                    End If
            End Select
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' This methods checks, This Kcc is match this rule or not.
    ''' </summary>
    ''' <param name="kh">Kcc.</param>
    ''' <param name="indexRule">Index of Char, that starting to match.</param>
    ''' <returns>If match >> true. Not match >> false</returns>
    Protected Function matchVS(ByVal kh As KCCBuffer, ByVal indexRule As Integer) As Boolean
        Try
            ' Various signs use the two-slot pattern of matchSubscript, over VARIOUS_SIGN_1 and
            ' VARIOUS_SIGN_2.
            Select Case rule(indexRule, RuleConsInfo.VARIOUS_SIGN)
                Case RuleConsInfo.OTHER_EXIST '# for Exist
                    If (kh.kh(KCCBufferInfo.VARIOUS_SIGN_1) Is Nothing AndAlso kh.kh(KCCBufferInfo.VARIOUS_SIGN_2) Is Nothing) Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_NOT_EXIST '# for Not exist
                    ' Not exist needs both sign slots empty.
                    If (Not kh.kh(KCCBufferInfo.VARIOUS_SIGN_1) Is Nothing OrElse Not kh.kh(KCCBufferInfo.VARIOUS_SIGN_2) Is Nothing) Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_OPTIONAL '# for Optional
                Case Else
                    ' A concrete sign code needs at least one sign. With two signs, the code may
                    ' appear in either; with one, it must appear in that one. Example: signs A and
                    ' B with rule B pass, while sign A alone with rule B fails.
                    If (kh.kh(KCCBufferInfo.VARIOUS_SIGN_1) Is Nothing AndAlso kh.kh(KCCBufferInfo.VARIOUS_SIGN_2) Is Nothing) Then
                        Return False
                    Else
                        If (Not kh.kh(KCCBufferInfo.VARIOUS_SIGN_1) Is Nothing AndAlso Not kh.kh(KCCBufferInfo.VARIOUS_SIGN_2) Is Nothing) Then
                            If (kh.kh(KCCBufferInfo.VARIOUS_SIGN_1).code <> rule(indexRule, RuleConsInfo.VARIOUS_SIGN) AndAlso kh.kh(KCCBufferInfo.VARIOUS_SIGN_2).code <> rule(indexRule, RuleConsInfo.VARIOUS_SIGN)) Then
                                Return False
                            End If
                        Else
                            If (Not kh.kh(KCCBufferInfo.VARIOUS_SIGN_1) Is Nothing AndAlso kh.kh(KCCBufferInfo.VARIOUS_SIGN_1).code <> rule(indexRule, RuleConsInfo.VARIOUS_SIGN)) Then
                                Return False
                            End If
                            If (Not kh.kh(KCCBufferInfo.VARIOUS_SIGN_2) Is Nothing AndAlso kh.kh(KCCBufferInfo.VARIOUS_SIGN_2).code <> rule(indexRule, RuleConsInfo.VARIOUS_SIGN)) Then
                                Return False
                            End If
                        End If
                    End If
            End Select
            ' This is reached for every case that did not fail, including OTHER_OPTIONAL, whose
            ' Case has no body.
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
