Imports System

Imports PLCKCCDetector


''' <summary>
''' Class VowelRule.
''' </summary>
Public Class VowelRule
    Inherits Rule


    ''' <summary>
    '''   Constructor of the PLCKCCDetector.Rule.
    ''' </summary>
    ''' <param name="rules">Rules syntax. Syntax structure: Subscript (including subscript type1, 2, 3, 4),ConsonantShifter Consonant Vowel VS</param>
    ''' <param name="mapp"></param>
    Public Sub New(ByVal rules As String, ByVal mapp As String)
        MyBase.New(rules, mapp)
    End Sub

    ''' <summary>
    ''' This methods checks KccBuffer (a buffer of KCC characters) is match this rule or not.
    ''' </summary>
    ''' <param name="khScr">KccBuffer.</param>
    ''' <param name="index">Index of a buffer, that starting to match.</param>
    ''' <returns>If match >> true. Not match >> false</returns>
    Public Overloads Overrides Function matchRule(ByVal khScr() As KCCBuffer, ByRef index As Integer) As Boolean
        Try

            ' Row 0 of the rule table describes the cluster at index. A second row, if present,
            ' describes the cluster right after it and is read as rindex + 1.
            Dim rindex As Integer = 0


            ' All five component checks must pass. AndAlso stops at the first failure, so later
            ' checks never run for a cluster already rejected. An index outside khScr throws here
            ' and reaches the caller as a plain Exception through the Catch.
            If (matchConsonant(khScr(index), rindex) AndAlso matchSubscript(khScr(index), rindex) AndAlso matchConsonantShifter(khScr(index), rindex) AndAlso matchVowel(khScr(index), rindex) AndAlso matchVS(khScr(index), rindex)) Then
                ' GetLength(0) is the number of rule rows. With one row, the single cluster
                ' decides the result. With two or more rows, only row 1 is also checked against
                ' the next cluster, and any further rows are never read.
                If (rule.GetLength(0) > 1) Then
                    ' At the last cluster there is nothing for row 1 to match, so a two-row rule
                    ' fails instead of reading past the end of khScr. Example: khScr.Length 3 and
                    ' index 2 give 3 < 3, which is false, so the result is False.
                    If (index + 1 < khScr.Length) Then
                        ' These are the same five checks as above, applied with row 1 to the
                        ' following cluster. Index itself is never changed, even though it is
                        ' passed ByRef.
                        If (matchConsonant(khScr(index + 1), rindex + 1) AndAlso matchSubscript(khScr(index + 1), rindex + 1) AndAlso matchConsonantShifter(khScr(index + 1), rindex + 1) AndAlso matchVowel(khScr(index + 1), rindex + 1) AndAlso matchVS(khScr(index + 1), rindex + 1)) Then
                            Return True

                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return True
                End If
            Else
                Return False
            End If


        Catch ex As Exception
            ' Every failure is rethrown as a new plain Exception that holds only the message.
            ' Callers therefore cannot catch by the original exception type, and the original
            ' stack trace is not kept.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' This methods checks, This Kcc is match this rule or not.
    ''' </summary>
    ''' <param name="kh">Kcc.</param>
    ''' <param name="indexRule">Index of Char, that starting to match.</param>
    ''' <returns>If match >> true. Not match >> false</returns>
    Protected Function matchConsonant(ByVal kh As KCCBuffer, ByVal indexRule As Integer) As Boolean
        Try
            ' The three sound markers let a rule ask for a consonant by its inherent sound instead
            ' of by a specific code. Any other value in the CONSONANT column is taken as an exact
            ' consonant code.
            If (rule(indexRule, RuleConsInfo.CONSONANT) = RuleConsInfo.KCC_EITHER_SOUND OrElse rule(indexRule, RuleConsInfo.CONSONANT) = RuleConsInfo.KCC_SOUND_A OrElse rule(indexRule, RuleConsInfo.CONSONANT) = RuleConsInfo.KCC_SOUND_O) Then
                ' A sound marker still requires a consonant to be present. There is no exist,
                ' not-exist or optional form for the consonant column, so a cluster without a
                ' consonant never matches.
                If (kh.kh(KCCBufferInfo.CONSONANT) Is Nothing) Then
                    Return False
                End If
                ' Example: a rule cell of KCC_SOUND_A rejects a cluster whose kccSound is SOUND_O.
                ' KCC_EITHER_SOUND accepts both SOUND_A and SOUND_O.
                Select Case (kh.kccSound)
                    Case KCCSOUND.SOUND_A
                        If (rule(indexRule, RuleConsInfo.CONSONANT) <> RuleConsInfo.KCC_EITHER_SOUND AndAlso rule(indexRule, RuleConsInfo.CONSONANT) <> RuleConsInfo.KCC_SOUND_A) Then
                            Return False
                        End If
                    Case KCCSOUND.SOUND_O
                        If (rule(indexRule, RuleConsInfo.CONSONANT) <> RuleConsInfo.KCC_EITHER_SOUND AndAlso rule(indexRule, RuleConsInfo.CONSONANT) <> RuleConsInfo.KCC_SOUND_O) Then
                            Return False
                        End If
                    ' With no sound, the consonant is already known to be present, so any of the
                    ' three sound markers matches.
                    Case KCCSOUND.NO_SOUND
                        If (kh.kh(KCCBufferInfo.CONSONANT) Is Nothing) Then
                            Return False
                        End If
                    ' Any other kccSound falls back to comparing the consonant code with the rule
                    ' cell itself.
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
                ' For a concrete code, the cluster must have a consonant and its code must equal
                ' the rule cell exactly.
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
            ' The SUBSCRIPT column holds either one of three markers or a concrete subscript code.
            ' It is checked against the two slots SUB_SCRIPT1 and SUB_SCRIPT2.
            Select Case rule(indexRule, RuleConsInfo.SUBSCRIPT)
                Case RuleConsInfo.OTHER_EXIST '# for Exist
                    ' Exist is satisfied when either subscript slot is filled.
                    If (kh.kh(KCCBufferInfo.SUB_SCRIPT1) Is Nothing AndAlso kh.kh(KCCBufferInfo.SUB_SCRIPT2) Is Nothing) Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_NOT_EXIST '# for Not exist
                    ' Not exist needs both slots empty, so one filled slot is enough to fail.
                    If (Not kh.kh(KCCBufferInfo.SUB_SCRIPT1) Is Nothing OrElse Not kh.kh(KCCBufferInfo.SUB_SCRIPT2) Is Nothing) Then
                        Return False
                    End If
                ' Optional accepts the cluster whatever its subscripts are and falls through to
                ' Return True.
                Case RuleConsInfo.OTHER_OPTIONAL '# for Optional
                Case Else
                    ' A concrete code needs at least one subscript, so a cluster with none fails
                    ' at once.
                    If (kh.kh(KCCBufferInfo.SUB_SCRIPT1) Is Nothing AndAlso kh.kh(KCCBufferInfo.SUB_SCRIPT2) Is Nothing) Then
                        Return False
                    Else
                        ' With both slots filled, the rule matches if either slot carries the
                        ' code. Example: slots X and Y with rule X pass, but slots Y and Z with
                        ' rule X fail.
                        If (Not kh.kh(KCCBufferInfo.SUB_SCRIPT1) Is Nothing AndAlso Not kh.kh(KCCBufferInfo.SUB_SCRIPT2) Is Nothing) Then
                            If (kh.kh(KCCBufferInfo.SUB_SCRIPT1).code <> rule(indexRule, RuleConsInfo.SUBSCRIPT) AndAlso kh.kh(KCCBufferInfo.SUB_SCRIPT2).code <> rule(indexRule, RuleConsInfo.SUBSCRIPT)) Then
                                Return False
                            End If
                        Else
                            ' With one slot filled, that slot alone must carry the code. The null
                            ' test before each comparison skips the empty slot.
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
            ' The shifter column uses the same three markers over a single slot. Exist needs the
            ' slot filled, not exist needs it empty, and optional accepts either. A concrete code
            ' needs a filled slot with that exact code.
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
            ' Vowel matching follows the single-slot pattern. Exist, Not exist and Optional test
            ' only whether a vowel is present. Any other value must equal the VOWEL entry's code,
            ' and an empty VOWEL entry fails it. Example: a rule cell of OTHER_NOT_EXIST rejects a
            ' cluster that has any vowel.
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
            ' Various signs are checked over two slots, VARIOUS_SIGN_1 and VARIOUS_SIGN_2, in the
            ' same way as subscripts.
            Select Case rule(indexRule, RuleConsInfo.VARIOUS_SIGN)
                Case RuleConsInfo.OTHER_EXIST '# for Exist
                    If (kh.kh(KCCBufferInfo.VARIOUS_SIGN_1) Is Nothing AndAlso kh.kh(KCCBufferInfo.VARIOUS_SIGN_2) Is Nothing) Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_NOT_EXIST '# for Not exist
                    If (Not kh.kh(KCCBufferInfo.VARIOUS_SIGN_1) Is Nothing OrElse Not kh.kh(KCCBufferInfo.VARIOUS_SIGN_2) Is Nothing) Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_OPTIONAL '# for Optional
                Case Else
                    If (kh.kh(KCCBufferInfo.VARIOUS_SIGN_1) Is Nothing AndAlso kh.kh(KCCBufferInfo.VARIOUS_SIGN_2) Is Nothing) Then
                        Return False
                    Else
                        ' When both sign slots are filled, a match in either one is enough. When
                        ' only one is filled, it must match by itself. Example: if only
                        ' VARIOUS_SIGN_2 is filled and its code differs from the rule, the check
                        ' fails even though slot 1 is empty.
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
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
