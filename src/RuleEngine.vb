Imports PLCKCCDetector

''' <summary>
''' Holds three rule tables read from a rule file and turns one detected cluster into an output
''' string; the cluster is a KCCBuffer whose kh array is indexed by KCCBufferInfo slots. The
''' usual flow is to get a rule number from each table with the get...RulesNumber functions,
''' optionally prune them with reallyMatch, then pass them to fillBuffer. A rule number of -1
''' means no rule matched, and every fill function then copies the cluster's own codes
''' unchanged.
''' </summary>
Public Class RuleEngine

    '****************************************************'
    ' Variables
    '****************************************************'
    Public consonantRules As Rule()
    ''' <summary>
    ''' Like consonantRules, this array stays Nothing until the constructor reads its count line
    ''' (S here, V for vowelRules), and then has exactly that many slots. The rule numbers
    ''' returned by the lookup functions are indexes into these arrays.
    ''' </summary>
    Public subscriptRules As Rule()
    Public vowelRules As Rule()

    '****************************************************'
    ' Function to Read Rules from PLC Files
    ' PLC Files Format : Number ( 1=> Consonant , 2=> Subscript,
    ' 3=> Vowel ) with followed by sound mapping
    ' e.g 3 ka-aa = aa1
    '     3 coAkonasobdaayVowel-eeshortVowel=ac2
    ' Mean Coararentkonasobdaay and eshortVowel with ac2 
    '****************************************************'
    Public Sub New(ByVal fileName As String)
        Dim r As System.IO.StreamReader
        Dim s As String = ""
        ' Each table has its own write position, so rule lines of the three kinds may be mixed
        ' in the file. Each table is filled in file order, which is also the order the lookups
        ' try its rules.
        Dim conIndex, subIndex, vowIndex As Int32
        conIndex = 0
        subIndex = 0
        vowIndex = 0
        Try
            ' checkHeader reads the whole file once, looking for the fixed author header line.
            ' Only if that line is found is the file reopened here for parsing. Otherwise an
            ' exception naming the file is thrown and passed on by the Catch below.
            If checkHeader(fileName) Then
                r = System.IO.File.OpenText(fileName)
                s = ""
            Else
                Throw New Exception("NOT PLC FILE : The file < " & fileName & _
                "> might have been changed. Please check again!!!")
            End If
            ' The loop runs once more after the last line. ReadLine then returns Nothing, and
            ' VB compares Nothing as equal to "", so both branches are skipped before Loop
            ' Until ends the loop.
            Do
                s = r.ReadLine()
                ' Empty lines, '#' comment lines and count lines (C, S, V) are kept out of
                ' this branch. Of the remaining lines, only those starting with 1, 2 or 3 are
                ' used, and any other line is silently ignored.
                If s <> "" AndAlso s.Substring(0, 1) <> "#" AndAlso _
                s.Substring(0, 1) <> "C" AndAlso s.Substring(0, 1) <> "S" _
                AndAlso s.Substring(0, 1) <> "V" Then
                    If s(0) = "1"c Then
                        ' Remove(0, 2) drops the type digit and the one separator after it.
                        ' For example, "3 ka-aa = aa1" becomes "ka-aa = aa1", splits on '='
                        ' into "ka-aa " and " aa1", and trims to left side "ka-aa" and right
                        ' side "aa1". A line without '=' makes partRule(1) throw, and any text
                        ' after a second '=' is ignored.
                        s = s.Remove(0, 2)
                        Dim partRule As String() = s.Split("="c)
                        ' The array is created only by the C count line, so that line must
                        ' come earlier in the file than any 1-line. More 1-lines than the
                        ' count gives an index-out-of-range error that aborts the load.
                        consonantRules(conIndex) = _
                        New ConsonantRule(partRule(0).Trim(), partRule(1).Trim())
                        conIndex = conIndex + 1
                    ElseIf s(0) = "2"c Then
                        s = s.Remove(0, 2)
                        Dim partRule As String() = s.Split("="c)
                        subscriptRules(subIndex) = _
                        New SubscriptRule(partRule(0).Trim(), partRule(1).Trim())
                        subIndex = subIndex + 1
                    ElseIf s(0) = "3"c Then
                        s = s.Remove(0, 2)
                        Dim partRule As String() = s.Split("="c)
                        vowelRules(vowIndex) = _
                        New VowelRule(partRule(0).Trim(), partRule(1).Trim())
                        vowIndex = vowIndex + 1
                    End If
                ElseIf s <> "" AndAlso s.Substring(0, 1) <> "#" Then
                    ' Count lines have the form letter, tab, number; for example "C<tab>5"
                    ' allocates five slots, indices 0 to 4. The number must parse with CInt or
                    ' the load fails. A second count line with the same letter replaces the
                    ' array and discards the rules already stored in it.
                    Select Case s.Substring(0, 1)
                        Case "C"
                            Dim fields As String() = s.Split(ControlChars.Tab)
                            consonantRules = _
                            New Rule(CInt(fields(1)) - 1) {}
                        Case "S"
                            Dim fields As String() = s.Split(ControlChars.Tab)
                            subscriptRules = _
                            New Rule(CInt(fields(1)) - 1) {}
                        Case "V"
                            Dim fields As String() = s.Split(ControlChars.Tab)
                            vowelRules = _
                            New Rule(CInt(fields(1)) - 1) {}
                    End Select


                End If
            Loop Until s Is Nothing
            ' Any failure above is rethrown as a plain Exception carrying only the message.
            ' Callers therefore cannot tell a missing file from a malformed line by exception
            ' type.
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        Finally
            If r IsNot Nothing Then r.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Linear first-match search: rules are tried in file order, and the first one whose
    ''' matchRule accepts the cluster at index wins. A specific rule must therefore come before
    ''' any general rule that overlaps it. Returns -1 when nothing matches; it throws if the
    ''' table was never allocated because no C count line was read.
    ''' </summary>
    Public Function getConsonantRulesNumber(ByVal khScripts As KCCBuffer(), _
    ByVal index As Int32) As Int32
        Dim i As Int32
        Try
            For i = 0 To consonantRules.Length - 1
                If consonantRules(i).matchRule(khScripts, index) Then

                    Return i
                End If
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Same first-match scan as getConsonantRulesNumber, over the subscript table; -1 means no
    ''' subscript rule applies.
    ''' </summary>
    Public Function getSubscriptRulesNumber(ByVal khScripts As KCCBuffer(), _
    ByVal index As Int32) As Int32
        Dim i As Int32
        Try
            For i = 0 To subscriptRules.Length - 1
                If subscriptRules(i).matchRule(khScripts, index) Then
                    Return i
                End If
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Same first-match scan over the vowel table. The rule returned here also decides, inside
    ''' fillVowelBuffer, whether the caller's index is moved forward.
    ''' </summary>
    Public Function getVowelRulesNumber(ByVal khScripts As KCCBuffer(), _
    ByVal index As Int32) As Int32
        Dim i As Int32
        Try
            For i = 0 To vowelRules.Length - 1
                If vowelRules(i).matchRule(khScripts, index) Then
                    Return i
                End If
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Builds the output for one cluster, where crn, srn and vrn are rule numbers or -1.
    ''' Without a sound shift, the consonant, subscripts, vowel and delimiter each come from
    ''' their own fill function. With a sound shift, fillmainblock handles the consonant and
    ''' subscripts together, using each consonant's CoChar as its replacement. index is passed
    ''' by reference all the way down, so fillVowelBuffer can move the caller's position
    ''' forward.
    ''' </summary>
    Public Function fillBuffer(ByRef kh As KCCBuffer, ByVal crn As Int32, _
    ByVal srn As Int32, ByVal vrn As Int32, _
    ByRef kccgen As PLCKCCDetector.KCCDetector, _
    ByRef index As Int32) As String
        ' khBuffers starts as Nothing, and VB's + and & treat Nothing as "". The first append
        ' therefore works, and a part that returns Nothing adds no text.
        Dim khBuffers As String
        Try
            ' filterShiftSound resets exactly the rule numbers whose mapping is
            ' RIGHT_ALTERNATESOUND, so once it resets any, shiftSound below finds none and the
            ' plain path is taken. Example: vrn = 4 with an alternate-sound mapping and a base
            ' consonant whose CoChar is Chr(0). vrn becomes -1, shiftSound returns False, and
            ' the vowel is copied unchanged.
            Me.filterShiftSound(crn, srn, vrn, kh)
            If Not Me.shiftSound(crn, srn, vrn) Then
                khBuffers += Me.fillConsonantBuffer(kh, crn, index)
                khBuffers &= Me.fillSubscriptBuffer(kh, srn, index)
                khBuffers &= Me.fillVowelBuffer(kh, vrn, index)
                khBuffers += Me.fillDelimiter(kh, index)
            Else
                khBuffers &= Me.fillmainblock(kh, crn, srn, kccgen, index)
                khBuffers &= Me.fillVowelBuffer(kh, vrn, index)
                khBuffers += Me.fillDelimiter(kh, index)
            End If
            Return khBuffers
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The If/ElseIf chain only tests whether at least one matched rule has
    ''' RIGHT_ALTERNATESOUND in the consonant column of its first mapping row; if none does, the
    ''' Sub exits without changes. Otherwise, when the base slot holds a Consonant whose CoChar
    ''' is Chr(0), or an IndependentVowel, every rule number with that mapping is set to -1.
    ''' The new values reach the caller through ByRef.
    ''' </summary>
    Public Sub filterShiftSound(ByRef crn As Int32, _
    ByRef srn As Int32, ByRef vrn As Int32, ByVal kh As KCCBuffer)
        Try
            If vrn <> -1 AndAlso Me.vowelRules(vrn).mapping(0, _
            RuleConsInfo.CONSONANT) = _
            RuleConsInfo.RIGHT_ALTERNATESOUND Then

            ElseIf crn <> -1 AndAlso Me.consonantRules(crn).mapping(0, _
            RuleConsInfo.CONSONANT) = _
            RuleConsInfo.RIGHT_ALTERNATESOUND Then

            ElseIf srn <> -1 AndAlso Me.subscriptRules(srn).mapping(0, _
            RuleConsInfo.CONSONANT) = _
            RuleConsInfo.RIGHT_ALTERNATESOUND Then

            Else
                Exit Sub
            End If
            ' An IndependentVowel has no CoChar either, so its rule numbers are reset too. For
            ' an empty slot the rule numbers are kept and fillBuffer takes the sound-shift path.
            If (TypeOf kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)) Is PLCKCCDetector.Consonant AndAlso _
              DirectCast(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)), Consonant).CoChar = Chr(0)) OrElse _
              TypeOf kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)) Is PLCKCCDetector.IndependentVowel Then
                If vrn <> -1 AndAlso Me.vowelRules(vrn).mapping(0, _
                RuleConsInfo.CONSONANT) = _
                RuleConsInfo.RIGHT_ALTERNATESOUND Then
                    vrn = -1
                End If
                If crn <> -1 AndAlso Me.consonantRules(crn).mapping( _
                0, RuleConsInfo.CONSONANT) = _
                RuleConsInfo.RIGHT_ALTERNATESOUND Then
                    crn = -1
                End If
                If srn <> -1 AndAlso Me.subscriptRules(srn).mapping( _
                0, RuleConsInfo.CONSONANT) = _
                RuleConsInfo.RIGHT_ALTERNATESOUND Then
                    srn = -1
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the code in the OTHERS slot, or Nothing when the slot is empty, which adds no
    ''' text in fillBuffer.
    ''' </summary>
    Private Function fillDelimiter(ByRef kh As KCCBuffer, ByRef index As Int32) As String
        Dim output As String
        Try
            'Putting Delimiter to the buffer
            If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.OTHERS)) IsNot Nothing Then
                output = CType(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.OTHERS)).code, String)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return output
    End Function

    '*******************************************************'
    ' This function is used for filling encoding the phonetic'
    ' string to KCCBuffer
    '*******************************************************'
    Private Function fillmainblock(ByRef kh As KCCBuffer, ByVal crn As Int32, _
    ByVal srn As Int32, ByRef kccgen As PLCKCCDetector.KCCDetector, _
    ByRef index As Int32)
        ' Used only on the sound-shift path. When the consonant slot and both subscript slots
        ' are filled, the consonant goes through fillConsonantBuffer. Each subscript becomes
        ' the CoChar of the Consonant that chrRecognizer returns for its code, falling back to
        ' the original code when that CoChar is Chr(0). srn and the subscript rule's mapping
        ' decide whether each subscript is kept, replaced or dropped.
        Dim kcbuffers As String
        Try
            '<--------GENERAL CASE--------->

            If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)) IsNot Nothing AndAlso _
              kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)) IsNot Nothing AndAlso _
              kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)) IsNot Nothing Then

                kcbuffers += Me.fillConsonantBuffer(kh, crn, index)
                ' With no subscript rule, the first subscript is converted to its alternate
                ' character and the second is copied as is.
                If srn = -1 Then
                    ' The DirectCast requires the first subscript's code to map to a
                    ' Consonant. Any other type makes it throw, and the Catch rethrows the
                    ' error as a plain Exception.
                    If DirectCast(kccgen.chrRecognizer.getCharacter(CChar(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code)), PLCKCCDetector.Consonant).CoChar <> Chr(0) Then
                        kcbuffers += DirectCast(kccgen.chrRecognizer.getCharacter(CChar(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code)), PLCKCCDetector.Consonant).CoChar
                    Else
                        kcbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code
                    End If
                    kcbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)).code

                ElseIf Me.subscriptRules(srn).mapping(0, RuleConsInfo.SUBSCRIPT) = RuleConsInfo.RIGHT_SAME Then

                    ' RIGHT_SAME produces the same output as having no subscript rule.
                    If DirectCast(kccgen.chrRecognizer.getCharacter(CChar(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code)), PLCKCCDetector.Consonant).CoChar <> Chr(0) Then
                        kcbuffers += DirectCast(kccgen.chrRecognizer.getCharacter(CChar(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code)), PLCKCCDetector.Consonant).CoChar
                    Else
                        kcbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code
                    End If
                    kcbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)).code

                ElseIf Me.subscriptRules(srn).mapping(0, RuleConsInfo.SUBSCRIPT) = RuleConsInfo.RIGHT_NOT_EXIST Then

                    ' RIGHT_NOT_EXIST: a first subscript equal to the rule's left-hand
                    ' subscript is left out; any other first subscript is converted as above.
                    ' The second subscript is left out under the same test on its own code.
                    If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)) IsNot Nothing AndAlso _
                    kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code <> Me.subscriptRules(srn).rule(0, RuleConsInfo.SUBSCRIPT) Then
                        If DirectCast(kccgen.chrRecognizer.getCharacter(CChar(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code)), PLCKCCDetector.Consonant).CoChar <> Chr(0) Then
                            kcbuffers += DirectCast(kccgen.chrRecognizer.getCharacter(CChar(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code)), PLCKCCDetector.Consonant).CoChar
                        Else
                            kcbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code
                        End If
                    End If
                    If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)) IsNot Nothing AndAlso _
                    kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)).code <> Me.subscriptRules(srn).rule(0, RuleConsInfo.SUBSCRIPT) Then
                        kcbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)).code
                    End If
                Else
                    ' Replacement case: when the first subscript equals the rule's left side,
                    ' the mapped character is looked up and its CoChar is used. If that CoChar
                    ' is Chr(0), the original first subscript code is written instead of the
                    ' mapped one.
                    If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code = Me.subscriptRules(srn).rule(0, RuleConsInfo.SUBSCRIPT) Then
                        'Convert SubScript @ varia to be missing by adding a subscript TA Take
                        If DirectCast(kccgen.chrRecognizer.getCharacter(Me.subscriptRules(srn).mapping(0, RuleConsInfo.SUBSCRIPT)), PLCKCCDetector.Consonant).CoChar <> Chr(0) Then
                            kcbuffers += DirectCast(kccgen.chrRecognizer.getCharacter(Me.subscriptRules(srn).mapping(0, RuleConsInfo.SUBSCRIPT)), PLCKCCDetector.Consonant).CoChar
                        Else
                            kcbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code
                        End If
                    Else
                        If DirectCast(kccgen.chrRecognizer.getCharacter(CChar(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code)), PLCKCCDetector.Consonant).CoChar <> Chr(0) Then
                            kcbuffers += DirectCast(kccgen.chrRecognizer.getCharacter(CChar(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code)), PLCKCCDetector.Consonant).CoChar
                        Else
                            kcbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code
                        End If

                    End If
                    ' Unlike the first subscript, the second one is replaced by the mapped
                    ' character itself, with no CoChar lookup.
                    If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)).code = Me.subscriptRules(srn).rule(0, RuleConsInfo.SUBSCRIPT) Then
                        kcbuffers += Me.subscriptRules(srn).mapping(0, RuleConsInfo.SUBSCRIPT)
                    Else
                        kcbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)).code
                    End If
                End If
                'filling in the buffer the shift
                If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT_SHIFTER)) IsNot Nothing Then
                    kcbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT_SHIFTER)).code
                End If
                'CASE OF CONSONANT WITH SUBSCRIPT------>
            Else
                ' Cluster without two subscripts: only the base consonant is swapped for its
                ' CoChar, and this DirectCast requires the slot to hold a Consonant. The robat
                ' follows it, and the subscripts, shifter and ZWJ then come from
                ' fillSubscriptBuffer.
                If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)) IsNot Nothing Then
                    If DirectCast(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)), PLCKCCDetector.Consonant).CoChar <> Chr(0) Then
                        kcbuffers += DirectCast(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)), PLCKCCDetector.Consonant).CoChar
                    Else
                        kcbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)).code
                    End If
                End If
                If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.ROBAT)) IsNot Nothing Then
                    kcbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.ROBAT)).code
                End If
                kcbuffers &= Me.fillSubscriptBuffer(kh, srn, index)
            End If
            Return kcbuffers
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when any matched rule has RIGHT_ALTERNATESOUND in the consonant column of
    ''' its first mapping row. The three tests are independent, so their order does not change
    ''' the result. AndAlso skips the array access when a rule number is -1, so -1 never indexes
    ''' a table.
    ''' </summary>
    Private Function shiftSound(ByVal crn As Int32, ByVal srn As Int32, _
    ByVal vrn As Int32) As Boolean
        Try
            If vrn <> -1 AndAlso Me.vowelRules(vrn).mapping(0, _
            RuleConsInfo.CONSONANT) = _
            RuleConsInfo.RIGHT_ALTERNATESOUND Then
                Return True
            End If
            If crn <> -1 AndAlso Me.consonantRules(crn).mapping(0, _
            RuleConsInfo.CONSONANT) = _
            RuleConsInfo.RIGHT_ALTERNATESOUND Then
                Return True
            End If
            If srn <> -1 AndAlso Me.subscriptRules(srn).mapping(0, _
            RuleConsInfo.CONSONANT) = _
            RuleConsInfo.RIGHT_ALTERNATESOUND Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    '*******************************************************'
    ' This function is used for filling encoding 
    ' the phonetic string to KCCBuffer
    '*******************************************************'
    Private Function fillConsonantBuffer(ByRef kh As KCCBuffer, ByVal ruleNumber As Int32, _
     ByRef index As Int32) As String
        Dim cbIndex As Int32
        Dim conbuffers As String
        Dim consonantMapping As Char
        Try
            '<------------NOT MACHED BY ANY RULES ------------------>
            If ruleNumber = -1 Then
                'filling normal consonant
                If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)) IsNot Nothing Then
                    ' Independent vowels are written as their SimSound rather than their code,
                    ' both here and in the RIGHT_SAME case below.
                    If TypeOf kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)) Is PLCKCCDetector.IndependentVowel Then
                        conbuffers += DirectCast(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)), IndependentVowel).SimSound
                    Else
                        conbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)).code
                    End If
                End If
            Else
                'if there is rules mapping , checking whether
                'the left side is null the use the first column
                '(mapping(0, 1) else use the second column
                ' (mapping(1,1) )
                If Me.consonantRules(ruleNumber).mapping.GetLength(0) = 1 Then
                    cbIndex = 0
                Else
                    cbIndex = 1
                End If
                ' consonantMapping selects one of three outcomes. RIGHT_NOT_EXIST writes no consonant,
                ' though the robat is still appended below. RIGHT_SAME copies the cluster's
                ' own consonant, as does RIGHT_ALTERNATESOUND, which reaches here only for a
                ' cluster with two subscripts, where fillmainblock shifts the first subscript.
                ' Any other value writes that mapped character.
                consonantMapping = Me.consonantRules(ruleNumber).mapping(cbIndex, _
                RuleConsInfo.CONSONANT)
                '<----------- CASE DECOMPOSING-------->
                If consonantMapping = RuleConsInfo.RIGHT_NOT_EXIST Then
                    '<--------- CASE COMPOSITION---------->
                ElseIf consonantMapping = RuleConsInfo.RIGHT_SAME OrElse consonantMapping = RuleConsInfo.RIGHT_ALTERNATESOUND Then
                    If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)) IsNot Nothing Then
                        If TypeOf kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)) Is PLCKCCDetector.IndependentVowel Then
                            conbuffers += DirectCast(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)), IndependentVowel).SimSound
                        Else
                            conbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)).code
                        End If
                    End If
                Else
                    If Me.consonantRules(ruleNumber).mapping(cbIndex, _
                    RuleConsInfo.CONSONANT) <> "" Then

                        conbuffers += Me.consonantRules(ruleNumber).mapping(cbIndex, _
                        RuleConsInfo.CONSONANT)
                    End If
                End If
            End If
            'check for robat, if there is robat put it in the
            'first element now
            If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.ROBAT)) IsNot Nothing Then
                ' The robat is appended whatever rule applied, even when the consonant was
                ' left out, so it always ends this part of the output.
                conbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.ROBAT)).code
            End If
            Return conbuffers
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Private Function fillSubscriptBuffer(ByRef kh As KCCBuffer, _
    ByVal ruleNumber As Int32, ByRef index As Int32)
        ' With no rule, or with RIGHT_SAME, both subscripts are copied. RIGHT_NOT_EXIST leaves
        ' out every subscript equal to the rule's left-hand subscript. Any other mapping
        ' replaces each subscript equal to the left side with the mapped character and copies
        ' the rest. Example: a rule whose left subscript is X and whose mapping is Y turns
        ' subscripts X then Z into Y then Z.
        Dim sbbuffers As String
        Try
            '<------------NOT MACHED BY ANY RULES ------------------>
            If ruleNumber = -1 Then
                'if there is no rule match then fill as orginal 
                'to the first element of sbBuffer
                If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)) IsNot Nothing Then
                    sbbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code
                End If
                'fill also for the second sbbuffer subscript
                If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)) IsNot Nothing Then
                    sbbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)).code
                End If
                'FOR GENERAL CASE
            Else
                If Me.subscriptRules(ruleNumber).mapping(0, RuleConsInfo.SUBSCRIPT) = RuleConsInfo.RIGHT_SAME Then
                    'for copy mode: like ka-kuuka
                    If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)) IsNot Nothing Then
                        sbbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code
                    End If
                    'filling also for the secmetion sbbuffer subscript
                    If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)) IsNot Nothing Then
                        sbbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)).code
                    End If
                ElseIf Me.subscriptRules(ruleNumber).mapping(0, RuleConsInfo.SUBSCRIPT) = RuleConsInfo.RIGHT_NOT_EXIST Then
                    'For such as           k-a-aa
                    If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)) IsNot Nothing AndAlso _
                      kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code <> _
                      Me.subscriptRules(ruleNumber).rule(0, RuleConsInfo.SUBSCRIPT) Then
                        ''Get only when it is not equal to the rule on the left
                        sbbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code
                    End If

                    If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)) IsNot Nothing AndAlso _
                       kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)).code <> _
                      Me.subscriptRules(ruleNumber).rule(0, RuleConsInfo.SUBSCRIPT) Then
                        ''Get only when it is not equal to the rule on the left
                        sbbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)).code
                    End If
                Else
                    If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)) IsNot Nothing Then
                        If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code = _
                           Me.subscriptRules(ruleNumber).rule(0, RuleConsInfo.SUBSCRIPT) Then
                            'Maping subscript here
                            sbbuffers += Me.subscriptRules(ruleNumber).mapping(0, RuleConsInfo.SUBSCRIPT)
                        Else
                            sbbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code
                        End If
                    End If
                    If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)) IsNot Nothing Then
                        If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)).code = _
                           Me.subscriptRules(ruleNumber).rule(0, RuleConsInfo.SUBSCRIPT) Then
                            sbbuffers += Me.subscriptRules(ruleNumber).mapping(0, _
                            RuleConsInfo.SUBSCRIPT)
                        Else
                            sbbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)).code
                        End If
                    End If
                End If
            End If
            'filling in buffer the shift
            If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT_SHIFTER)) IsNot Nothing Then
                ' The shifter and then the ZWJ are appended after the subscripts in every
                ' case, whatever rule matched.
                sbbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT_SHIFTER)).code
            End If
            'filling in buffer Zero width joiner
            If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.ZWJ)) IsNot Nothing Then
                sbbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.ZWJ)).code
            End If
            Return sbbuffers
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Private Function fillVowelBuffer(ByRef kh As KCCBuffer, _
     ByVal ruleNumber As Int32, ByRef index As Int32)
        Dim vwbuffers As String
        Dim vowelMapping As Char
        Try
            ' Without a rule the vowel is copied, but various signs marked Omittable are still
            ' left out; only non-omittable signs reach the output.
            If ruleNumber = -1 Then
                'if there is no rule match then fill as orginal 
                'to the first element of sbBuffer
                If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VOWEL)) IsNot Nothing Then
                    vwbuffers = vwbuffers & kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VOWEL)).code
                End If

                'handling for variosign
                If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1)) IsNot Nothing AndAlso Not DirectCast(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1)), VariousSign).Omittable Then
                    vwbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1)).code
                End If
                'fill also for the second vowel sbbuffer  
                If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2)) IsNot Nothing AndAlso Not DirectCast(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2)), VariousSign).Omittable Then
                    vwbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2)).code
                End If
                'FOR GENERAL CASE
            Else
                ' The vowel column of the first mapping row decides the vowel output.
                ' RIGHT_SAME copies the cluster's vowel, RIGHT_NOT_EXIST writes nothing, and
                ' any other value writes the mapped character.
                vowelMapping = Me.vowelRules(ruleNumber).mapping(0, _
                RuleConsInfo.VOWEL)
                If vowelMapping = RuleConsInfo.RIGHT_SAME Then
                    'for copy mode: if the mapping is @ , then
                    'the width is also the same, it is like k-a-aa
                    'but handling with the arrayindex
                    If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VOWEL)) IsNot Nothing Then
                        vwbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VOWEL)).code
                    End If
                ElseIf vowelMapping = RuleConsInfo.RIGHT_NOT_EXIST Then
                    'Do Nothing
                Else
                    If Me.vowelRules(ruleNumber).mapping(0, RuleConsInfo.VOWEL) <> "" Then
                        vwbuffers += Me.vowelRules(ruleNumber).mapping(0, RuleConsInfo.VOWEL)
                    End If
                End If
                'increase the next index that is done intentially
                'because in varias it can be the coincidence as
                'the back of the subscript of varia
                If Me.vowelRules(ruleNumber).mapping.GetLength(0) > 1 Then
                    ' Only a second mapping row whose five columns are all RIGHT_NOT_EXIST
                    ' advances the caller's index by one, through the ByRef chain from
                    ' fillBuffer. A rule with a single row, or with any other value in row 1,
                    ' leaves index unchanged.
                    If Me.vowelRules(ruleNumber).mapping(1, RuleConsInfo.CONSONANT) = RuleConsInfo.RIGHT_NOT_EXIST AndAlso Me.vowelRules(ruleNumber).mapping(1, RuleConsInfo.SUBSCRIPT) = RuleConsInfo.RIGHT_NOT_EXIST AndAlso Me.vowelRules(ruleNumber).mapping(1, RuleConsInfo.CONSONANT_SHIFTER) = RuleConsInfo.RIGHT_NOT_EXIST AndAlso Me.vowelRules(ruleNumber).mapping(1, RuleConsInfo.VOWEL) = RuleConsInfo.RIGHT_NOT_EXIST AndAlso Me.vowelRules(ruleNumber).mapping(1, RuleConsInfo.VARIOUS_SIGN) = RuleConsInfo.RIGHT_NOT_EXIST Then
                        index = index + 1
                    End If
                End If
                ' The various-sign column works like the subscript rules: RIGHT_SAME copies
                ' the signs, and RIGHT_NOT_EXIST leaves out signs equal to the rule's left
                ' side. Any other value replaces each matching sign with the mapped character.
                Select Case Me.vowelRules(ruleNumber).mapping(0, RuleConsInfo.VARIOUS_SIGN)
                    Case RuleConsInfo.RIGHT_SAME
                        'Like k-a-aa
                        If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1)) IsNot Nothing AndAlso Not DirectCast(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1)), VariousSign).Omittable Then
                            vwbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1)).code
                        End If

                        'Filling also for the vowel  in the second arra
                        'element of sbBuffer
                        If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2)) IsNot Nothing AndAlso Not DirectCast(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2)), VariousSign).Omittable Then
                            vwbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2)).code
                        End If
                    Case RuleConsInfo.RIGHT_NOT_EXIST
                        'this is for missing letter because
                        ' the subscript is different
                        If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1)) IsNot Nothing AndAlso Not DirectCast(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1)), VariousSign).Omittable Then
                            If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1)).code <> _
                            Me.vowelRules(ruleNumber).rule(0, RuleConsInfo.VARIOUS_SIGN) Then
                                ''Get only when it is not equal to the
                                ' rule on the left
                                vwbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1)).code
                            End If
                        End If

                        'this is for missing letter because
                        ' the subscript is different
                        If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2)) IsNot Nothing AndAlso Not DirectCast(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2)), VariousSign).Omittable Then
                            If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2)).code <> _
                            Me.vowelRules(ruleNumber).rule(0, RuleConsInfo.VARIOUS_SIGN) Then
                                ''Get only when it is not equal to the
                                ' rule  on the left
                                vwbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2)).code
                            End If
                        End If
                    Case Else
                        ' In the replacement case, a sign equal to the rule's left side is
                        ' replaced even if it is marked Omittable. Only signs that do not
                        ' match the rule are filtered by Omittable.
                        If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1)) IsNot Nothing Then
                            If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1)).code = _
                            Me.vowelRules(ruleNumber).rule(0, RuleConsInfo.VARIOUS_SIGN) Then
                                'Maping subscript here
                                vwbuffers = vwbuffers & _
                                Me.vowelRules(ruleNumber).mapping(0, _
                                RuleConsInfo.VARIOUS_SIGN)
                            Else
                                If Not DirectCast(kh.kh( _
                                CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1)), _
                                VariousSign).Omittable Then

                                    vwbuffers = vwbuffers & kh.kh( _
                                    CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_1)).code

                                End If
                            End If
                        End If
                        If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2)) IsNot Nothing Then
                            If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2)).code = _
                            Me.vowelRules(ruleNumber).rule(0, _
                            RuleConsInfo.VARIOUS_SIGN) Then

                                vwbuffers += Me.vowelRules(ruleNumber).mapping(0, _
                                RuleConsInfo.VARIOUS_SIGN)
                            Else
                                If Not DirectCast(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2)), VariousSign).Omittable Then
                                    vwbuffers &= kh.kh( _
                                    CInt(PLCKCCDetector.KCCBufferInfo.VARIOUS_SIGN_2)).code
                                End If
                            End If
                        End If
                End Select
            End If
            'filling other subscript
            If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.OTHER_SUBSCRIPT)) IsNot Nothing Then
                ' OTHER_SUBSCRIPT comes last in the vowel part, whatever branch ran above.
                vwbuffers &= kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.OTHER_SUBSCRIPT)).code
            End If
            Return vwbuffers
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Sub reallyMatch(ByRef kccgen As PLCKCCDetector.KCCDetector, _
    ByVal kh As KCCBuffer, ByRef crn As Int32, ByRef srn As Int32, _
    ByRef vrn As Int32)
        ' Prunes sound-shift rules, writing the results back through ByRef crn, srn and vrn.
        ' It does nothing unless shiftSound finds an alternate-sound mapping. For a cluster
        ' with a consonant and two subscripts, the test is on the first subscript: if the
        ' Consonant that chrRecognizer returns for its code has CoChar Chr(0), every
        ' alternate-sound rule number becomes -1. Other clusters test the base consonant's own
        ' CoChar, as filterShiftSound does.
        Try
            If shiftSound(crn, srn, vrn) Then
                If kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)) IsNot Nothing AndAlso _
                  kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)) IsNot Nothing AndAlso _
                  kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT2)) IsNot Nothing Then
                    If DirectCast(kccgen.chrRecognizer.getCharacter( _
                    CChar(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.SUB_SCRIPT1)).code)), PLCKCCDetector.Consonant).CoChar = Chr(0) Then
                        If vrn <> -1 AndAlso Me.vowelRules(vrn).mapping(0, _
                        RuleConsInfo.CONSONANT) = _
                        RuleConsInfo.RIGHT_ALTERNATESOUND Then
                            vrn = -1
                        End If
                        If crn <> -1 AndAlso Me.consonantRules(crn).mapping _
                        (0, RuleConsInfo.CONSONANT) = _
                        RuleConsInfo.RIGHT_ALTERNATESOUND Then
                            crn = -1
                        End If
                        If srn <> -1 AndAlso Me.subscriptRules(srn).mapping( _
                        0, RuleConsInfo.CONSONANT) = _
                        RuleConsInfo.RIGHT_ALTERNATESOUND Then
                            srn = -1
                        End If
                    End If
                Else
                    ' As in filterShiftSound, an IndependentVowel base has no CoChar either.
                    If (TypeOf kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)) Is PLCKCCDetector.Consonant AndAlso _
                    DirectCast(kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)), Consonant).CoChar = Chr(0)) OrElse _
                    TypeOf kh.kh(CInt(PLCKCCDetector.KCCBufferInfo.CONSONANT)) Is PLCKCCDetector.IndependentVowel Then
                        If vrn <> -1 AndAlso Me.vowelRules(vrn).mapping(0, _
                        RuleConsInfo.CONSONANT) = RuleConsInfo.RIGHT_ALTERNATESOUND Then
                            vrn = -1
                        End If
                        If crn <> -1 AndAlso Me.consonantRules(crn).mapping( _
                        0, RuleConsInfo.CONSONANT) = RuleConsInfo.RIGHT_ALTERNATESOUND Then
                            crn = -1
                        End If
                        If srn <> -1 AndAlso Me.subscriptRules(srn).mapping( _
                        0, RuleConsInfo.CONSONANT) = RuleConsInfo.RIGHT_ALTERNATESOUND Then
                            srn = -1
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True if any line of the file, once trimmed, equals the fixed author header; the
    ''' line may appear anywhere, not only first. A missing or unreadable file raises an
    ''' exception instead of returning False.
    ''' </summary>
    Public Function checkHeader(ByVal fileName As String) As Boolean
        Dim r As System.IO.StreamReader
        Dim s As String = ""
        Try
            r = System.IO.File.OpenText(fileName)
            Do
                s = r.ReadLine
                ' In VB, s <> Nothing compares like s <> "", so the two tests overlap. A
                ' Nothing line at end of file fails both tests, and Loop Until then stops.
                If s <> Nothing AndAlso s <> "" _
                AndAlso s.Trim = "# Author : ElreRio" Then
                    Exit Do
                End If
            Loop Until (s Is Nothing)
            ' After the loop, s is either the matching line or Nothing, so the match test is
            ' repeated to tell which way the loop ended.
            If s <> Nothing AndAlso s <> "" AndAlso s.Trim = _
            "# Author : ElreRio" Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If r IsNot Nothing Then r.Close()
        End Try
    End Function

End Class
