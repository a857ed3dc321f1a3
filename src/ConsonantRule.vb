''' <summary>
''' Matches one or two rows of the inherited rule table against syllable clusters, one row per
''' cluster, with columns for consonant, subscript, shifter, vowel and sign; each match helper reads
''' only its own column of one row and returns True when that part of the cluster fits.
''' </summary>
Public Class ConsonantRule
    Inherits Rule


    ''' <summary>
    ''' Both strings go unchanged to the Rule constructor; this class adds no state of its own, only
    ''' the matching below.
    ''' </summary>
    Public Sub New(ByVal rules As String, ByVal mapp As String)
        MyBase.New(rules, mapp)
    End Sub

    ''' <summary>
    ''' Returns True only if every component check passes; index is read but never changed here, so
    ''' the caller sees it exactly as passed.
    ''' </summary>
    Public Overrides Function matchRule(ByVal khScr() As KCCBuffer, ByRef index As Integer) As Boolean
        Try

            Dim i As Integer

            ' A table with more than one row is a two-cluster rule: row 1 describes the cluster at
            ' index and row 0 the cluster before it.
            If rule.GetLength(0) > 1 Then

                ' The current cluster is checked first, so a mismatch there returns False without
                ' reading khScr(index - 1).
                i = 1
                'check consonant
                If matchConsonant(khScr(index), i) AndAlso _
                    matchSubscript(khScr(index), i) AndAlso _
                    matchConsonantShifter(khScr(index), i) AndAlso _
                    matchVowel(khScr(index), i) AndAlso _
                    matchVS(khScr(index), i) Then
                    ' At index 0 there is no earlier cluster, so a two-row rule can never match
                    ' the first cluster of the buffer.
                    If (index - 1) >= 0 Then
                        i = 0
                        ' These checks run in a different order than the ones above, but each only
                        ' reads its cluster, so the AndAlso chain gives the same result either
                        ' way.
                        If matchSubscript(khScr(index - 1), i) AndAlso _
                            matchConsonantShifter(khScr(index - 1), i) AndAlso _
                            matchConsonant(khScr(index - 1), i) AndAlso _
                            matchVowel(khScr(index - 1), i) AndAlso _
                            matchVS(khScr(index - 1), i) Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If

                Else
                    Return False
                End If
            Else
                ' A single-row rule tests only the cluster at index against row 0; a table with no
                ' rows would make the first lookup raise an error, which the Catch below rethrows.
                i = 0
                If matchConsonant(khScr(index), i) AndAlso _
                  matchSubscript(khScr(index), i) AndAlso _
                  matchConsonantShifter(khScr(index), i) AndAlso _
                  matchVowel(khScr(index), i) AndAlso _
                  matchVS(khScr(index), i) Then
                    Return True
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            ' Rethrows as a plain Exception carrying only the message, so callers see neither the
            ' original exception type nor its stack trace; every helper below does the same.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The consonant column holds either a concrete consonant code or one of three sound markers
    ''' (either sound, sound A, sound O); every path requires the cluster to have a consonant.
    ''' </summary>
    Protected Function matchConsonant(ByVal kh As KCCBuffer, ByVal indexRule As Integer) As Boolean
        Try

            ' The value is not a marker, so the cluster's consonant code must equal the rule value
            ' exactly.
            If (rule(indexRule, RuleConsInfo.CONSONANT) <> RuleConsInfo.KCC_EITHER_SOUND AndAlso _
                rule(indexRule, RuleConsInfo.CONSONANT) <> RuleConsInfo.KCC_SOUND_A AndAlso _
                rule(indexRule, RuleConsInfo.CONSONANT) <> RuleConsInfo.KCC_SOUND_O) Then

                If kh.kh(PLCKCCDetector.KCCBufferInfo.CONSONANT) Is Nothing Then
                    Return False
                Else
                    If kh.kh(PLCKCCDetector.KCCBufferInfo.CONSONANT).code <> rule(indexRule, RuleConsInfo.CONSONANT) Then
                        Return False
                    End If
                End If

            Else

                If kh.kh(PLCKCCDetector.KCCBufferInfo.CONSONANT) Is Nothing Then
                    Return False
                Else
                    ' For a marker, the cluster's kccSound decides: a SOUND_A cluster passes
                    ' KCC_SOUND_A or KCC_EITHER_SOUND, a SOUND_O cluster passes KCC_SOUND_O or
                    ' KCC_EITHER_SOUND; for example, rule KCC_SOUND_O against a SOUND_A cluster
                    ' returns False.
                    Select Case kh.kccSound
                        Case KCCSOUND.SOUND_A
                            If rule(indexRule, RuleConsInfo.CONSONANT) <> RuleConsInfo.KCC_EITHER_SOUND AndAlso _
                               rule(indexRule, RuleConsInfo.CONSONANT) <> RuleConsInfo.KCC_SOUND_A Then
                                Return False
                            End If
                        Case KCCSOUND.SOUND_O
                            If rule(indexRule, RuleConsInfo.CONSONANT) <> RuleConsInfo.KCC_EITHER_SOUND AndAlso _
                               rule(indexRule, RuleConsInfo.CONSONANT) <> RuleConsInfo.KCC_SOUND_O Then
                                Return False
                            End If
                        ' NO_SOUND accepts any of the three markers, since the consonant's
                        ' presence was already confirmed above.
                        Case KCCSOUND.NO_SOUND
                            If kh.kh(PLCKCCDetector.KCCBufferInfo.CONSONANT) Is Nothing Then
                                Return False
                            End If

                        ' Reached only when kccSound holds a Byte value outside the three named
                        ' members; then the consonant code is compared with the marker value
                        ' itself.
                        Case Else

                            If kh.kh(PLCKCCDetector.KCCBufferInfo.CONSONANT) Is Nothing Then
                                Return False
                            Else
                                If kh.kh(PLCKCCDetector.KCCBufferInfo.CONSONANT).code <> rule(indexRule, RuleConsInfo.CONSONANT) Then
                                    Return False
                                End If
                            End If
                    End Select

                End If


            End If

            ' Reached when no branch rejected the cluster: either the exact code matched or the
            ' sound class fits the marker.
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Subscript column: OTHER_EXIST needs at least one of the two subscript slots filled,
    ''' OTHER_NOT_EXIST needs both empty, OTHER_OPTIONAL accepts anything, and any other value is a
    ''' subscript code that must appear.
    ''' </summary>
    Protected Function matchSubscript(ByVal kh As KCCBuffer, ByVal indexRule As Integer) As Boolean
        Try
            Select Case rule(indexRule, RuleConsInfo.SUBSCRIPT)
                Case RuleConsInfo.OTHER_EXIST
                    If kh.kh(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1) Is Nothing AndAlso kh.kh(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2) Is Nothing Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_NOT_EXIST
                    If (Not kh.kh(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1) Is Nothing) OrElse (Not kh.kh(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2) Is Nothing) Then
                        Return False
                    End If
                ' VB Select Case does not fall through, so this empty case skips straight to
                ' Return True.
                Case RuleConsInfo.OTHER_OPTIONAL
                ' With a concrete code at least one slot must be filled; when both are filled
                ' either may match, and when only one is, that one must match. Example: rule code
                ' C with SUB_SCRIPT1 = C and SUB_SCRIPT2 = D passes, but SUB_SCRIPT2 = D alone
                ' fails.
                Case Else
                    If kh.kh(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1) Is Nothing AndAlso kh.kh(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2) Is Nothing Then
                        Return False
                    ElseIf (Not kh.kh(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1) Is Nothing) AndAlso (Not kh.kh(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2) Is Nothing) Then
                        If kh.kh(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1).code <> rule(indexRule, RuleConsInfo.SUBSCRIPT) AndAlso _
                            kh.kh(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2).code <> rule(indexRule, RuleConsInfo.SUBSCRIPT) Then
                            Return False
                        End If
                    Else
                        If (Not kh.kh(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1) Is Nothing) AndAlso kh.kh(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1).code <> rule(indexRule, RuleConsInfo.SUBSCRIPT) Then
                            Return False
                        End If
                        If (Not kh.kh(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2) Is Nothing) AndAlso kh.kh(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2).code <> rule(indexRule, RuleConsInfo.SUBSCRIPT) Then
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
    ''' Same four-way column logic as matchSubscript, but over the single shifter slot, so a
    ''' concrete code must equal that slot's code.
    ''' </summary>
    Protected Function matchConsonantShifter(ByVal kh As KCCBuffer, ByVal indexRule As Integer) As Boolean
        Try
            Select Case rule(indexRule, RuleConsInfo.CONSONANT_SHIFTER)
                Case RuleConsInfo.OTHER_EXIST
                    If kh.kh(PLCKCCDetector.KCCBufferInfo.CONSONANT_SHIFTER) Is Nothing Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_NOT_EXIST
                    If Not kh.kh(PLCKCCDetector.KCCBufferInfo.CONSONANT_SHIFTER) Is Nothing Then
                        Return False
                    End If
                ' Empty case with no fall-through: an optional shifter always passes.
                Case RuleConsInfo.OTHER_OPTIONAL
                Case Else
                    If kh.kh(PLCKCCDetector.KCCBufferInfo.CONSONANT_SHIFTER) Is Nothing Then
                        Return False
                    ElseIf kh.kh(PLCKCCDetector.KCCBufferInfo.CONSONANT_SHIFTER).code <> rule(indexRule, RuleConsInfo.CONSONANT_SHIFTER) Then
                        Return False
                    End If
            End Select


            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The vowel column follows the shifter logic with one vowel slot: required, forbidden,
    ''' optional, or an exact vowel code.
    ''' </summary>
    Protected Function matchVowel(ByVal kh As KCCBuffer, ByVal indexRule As Integer) As Boolean
        Try
            Select Case rule(indexRule, RuleConsInfo.VOWEL)
                Case RuleConsInfo.OTHER_EXIST
                    If kh.kh(PLCKCCDetector.KCCBufferInfo.VOWEL) Is Nothing Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_NOT_EXIST
                    If Not kh.kh(PLCKCCDetector.KCCBufferInfo.VOWEL) Is Nothing Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_OPTIONAL
                Case Else
                    If kh.kh(PLCKCCDetector.KCCBufferInfo.VOWEL) Is Nothing Then
                        Return False
                    ElseIf kh.kh(PLCKCCDetector.KCCBufferInfo.VOWEL).code <> rule(indexRule, RuleConsInfo.VOWEL) Then
                        Return False
                    End If
            End Select

            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Signs use the two-slot logic of matchSubscript over VARIOUS_SIGN_1 and VARIOUS_SIGN_2.
    ''' </summary>
    Protected Function matchVS(ByVal kh As KCCBuffer, ByVal indexRule As Integer) As Boolean
        Try
            Select Case rule(indexRule, RuleConsInfo.VARIOUS_SIGN)
                Case RuleConsInfo.OTHER_EXIST
                    If kh.kh(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1) Is Nothing AndAlso kh.kh(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2) Is Nothing Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_NOT_EXIST
                    If Not kh.kh(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1) Is Nothing OrElse Not kh.kh(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2) Is Nothing Then
                        Return False
                    End If
                Case RuleConsInfo.OTHER_OPTIONAL
                ' With a concrete sign code, a cluster whose only sign differs fails, while one
                ' carrying the code in either slot beside any other sign passes.
                Case Else
                    If kh.kh(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1) Is Nothing AndAlso kh.kh(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2) Is Nothing Then
                        Return False
                    ElseIf (Not kh.kh(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1) Is Nothing) AndAlso (Not kh.kh(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2) Is Nothing) Then
                        If kh.kh(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1).code <> rule(indexRule, RuleConsInfo.VARIOUS_SIGN) AndAlso _
                            kh.kh(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2).code <> rule(indexRule, RuleConsInfo.VARIOUS_SIGN) Then
                            Return False
                        End If
                    Else
                        If (Not kh.kh(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1) Is Nothing) AndAlso kh.kh(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1).code <> rule(indexRule, RuleConsInfo.VARIOUS_SIGN) Then
                            Return False
                        End If
                        If (Not kh.kh(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2) Is Nothing) AndAlso kh.kh(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2).code <> rule(indexRule, RuleConsInfo.VARIOUS_SIGN) Then
                            Return False
                        End If

                    End If
            End Select
            Return True

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
