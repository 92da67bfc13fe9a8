' Tracks block structure while source lines are printed, using a stack of IndentInfo tokens that
' mark where a block opens, continues or closes. ParseNextStatement takes one line's outline
' entries and strips leading whitespace, quoted-name groups and the procedural keywords loaded by
' LoadKeywords. It then picks the first remaining word and, based on that word and on
' PrintHelpers.State, may push a token through PushToken. Unless the line is empty or starts with
' a comment, it ends by popping the top of the stack, so each call returns the newest token
' whether this call pushed it or it was left from earlier. The keyword lists are filled once in
' the constructor, and the stack persists across calls until Dispose clears it. Option Compare
' Text makes the = and <> string tests in this file ignore case, but Equals calls without a
' StringComparison argument stay case-sensitive.
Option Compare Text

Namespace CodePrinting
Friend Class ConnectionAnalyser
    Implements IDisposable

    Private Const cClassName As String = "clsAnalyseConnections"

    Private mflgJustAddedObjectDeclaration As Boolean
    ''' <summary>
    ''' Stack of IndentInfo tokens. PushToken appends at the end and PopConnection removes from the
    ''' end by default, so the last item is the top of the stack.
    ''' </summary>
    Private mcolConnectionsFromStartLine As System.Collections.ArrayList
    ''' <summary>
    ''' Keywords skipped before the deciding word of a statement and blanked out by
    ''' IsDeclarationLine. Lookups lowercase the caption with PrintHelpers.Culture, and
    ''' ArrayList.Contains compares exactly, so an entry matches only if it equals that lowercased
    ''' form.
    ''' </summary>
    Private mcolInstructionNames_Procedural As System.Collections.ArrayList
    ''' <summary>
    ''' Keywords that ParseNextStatement and IsDeclarationLine treat as the deciding word of a block
    ''' or declaration. They follow the same lowercase matching rule as the procedural list.
    ''' </summary>
    Private mcolInstructionNames_DynamicModule As System.Collections.ArrayList

    Private mflgCheckIsWrittenOutputParam As Boolean = False
    Private mflgLineHasBeenCleared As Boolean = False
    ''' <summary>
    ''' Becomes True when a pushed dynamic-module word equals GetString(167) in an exact-case
    ''' comparison. While it is True, later dynamic-module words push nothing. Only a non-dynamic
    ''' instruction equal to GetString(208) resets it to False.
    ''' </summary>
    Private mflgIsFirstProcLine As Boolean = False

    Private mintLatestCreatedObjectRef As Integer = 0
    Private mintConnectionSequence As Integer = 0

    ''' <summary>
    ''' Guards ReleaseResources. It is set by the first call whether or not that call was disposing.
    ''' </summary>
    Private mflgDisposed As Boolean

    Friend Enum ParseState
        Idle = 0
        Opening = 1
        Closing = 2
    End Enum

    Friend Sub New()

        ' The lists must exist before LoadKeywords adds to them, so they are created first.
        mcolConnectionsFromStartLine = New System.Collections.ArrayList
        mcolInstructionNames_Procedural = New System.Collections.ArrayList
        mcolInstructionNames_DynamicModule = New System.Collections.ArrayList

        ' Without this call both keyword lists stay empty, and every Contains lookup in
        ' ParseNextStatement and IsDeclarationLine finds nothing.
        Call Me.LoadKeywords()
    End Sub

    ''' <summary>
    ''' Removes leading Whitespace entries in place. An empty list or a non-Whitespace head leaves the list
    ''' unchanged.
    ''' </summary>
    Friend Shared Sub SkipWhitespace(ByRef lstLines As System.Collections.ArrayList)

        ' RemoveAt changes the ArrayList object that was passed in. ParseNextStatement passes its
        ' clone, so the caller's original list keeps its entries.
        While lstLines.Count > 0
            Dim oNextLine As PrintHelpers.OutlineEntry = CType(lstLines.Item(0), PrintHelpers.OutlineEntry)
            If oNextLine.Kind = PrintHelpers.RenderCode.Whitespace Then
                lstLines.RemoveAt(0)
            Else
                Exit While
            End If
        End While
    End Sub

    ''' <summary>
    ''' Removes each leading group that starts with a Punctuation GetString(46) entry, up to and
    ''' including the next Punctuation GetString(49) entry. With no closing entry, everything from the
    ''' opening on is removed. Whitespace entries between groups end the loop, so the caller runs
    ''' SkipWhitespace again afterwards.
    ''' </summary>
    Friend Shared Sub SkipQuotedName(ByRef lstLines As System.Collections.ArrayList)

        ' Example: [P46, a, b, P49, P46, c, P49, Whitespace, x], where P46 and P49 are the two
        ' Punctuation captions. Both groups are removed and the loop stops at the Whitespace
        ' entry.
        While lstLines.Count > 0
            Dim oNextLine As PrintHelpers.OutlineEntry = CType(lstLines.Item(0), PrintHelpers.OutlineEntry)
            If oNextLine.Kind = PrintHelpers.RenderCode.Punctuation _
                AndAlso oNextLine.Caption.Equals(EmbeddedStringTable.GetString(46)) Then
                lstLines.RemoveAt(0)

                ' The inner loop discards the group's contents. The closing entry is removed and
                ' then ends the inner loop, so the outer loop tests the next head for another
                ' group.
                While lstLines.Count > 0
                    oNextLine = CType(lstLines.Item(0), PrintHelpers.OutlineEntry)
                    If oNextLine.Kind = PrintHelpers.RenderCode.Punctuation _
                        AndAlso oNextLine.Caption.Equals(EmbeddedStringTable.GetString(49)) Then
                        lstLines.RemoveAt(0)
                        Exit While
                    End If
                    lstLines.RemoveAt(0)
                End While

            Else
                Exit While
            End If
        End While
    End Sub

    ''' <summary>
    ''' Matches an entry whose BodyLine or StartLine equals the line number, ignoring entries whose
    ''' Name is GetString(52). Under Option Compare Text that test ignores case.
    ''' </summary>
    Private Function ContainsLine(lstLines As System.Collections.ArrayList, _
                                         intPhysicalLineNo As Integer) As Boolean
        Dim oLine As ProcedureInfo
        Dim flgFound As Boolean = False
        ' The typed loop variable casts each item, so every entry in the list must be a
        ' ProcedureInfo. Or and And evaluate both sides of each test.
        For Each oLine In lstLines
            If (intPhysicalLineNo = oLine.BodyLine Or intPhysicalLineNo = oLine.StartLine) _
                And (oLine.Name <> EmbeddedStringTable.GetString(52)) Then
                flgFound = True
                Exit For
            End If
        Next oLine

        ContainsLine = flgFound
    End Function

    ''' <summary>
    ''' Matches on BodyLine or StartLine, as ContainsLine does, so it returns the entry that
    ''' ContainsLine found.
    ''' </summary>
    Private Function FindByLine(lstLines As System.Collections.ArrayList, _
                                       intPhysicalLineNo As Integer) As ProcedureInfo
        Dim oLine As ProcedureInfo = Nothing
        Dim flgFound As Boolean = False
        ' ParseNextStatement calls this only after ContainsLine returned True for the same list
        ' and line, so the loop exits on a matching entry.
        For Each oLine In lstLines
            If (intPhysicalLineNo = oLine.BodyLine Or intPhysicalLineNo = oLine.StartLine) _
                And (oLine.Name <> EmbeddedStringTable.GetString(52)) Then
                flgFound = True

                Exit For
            End If
        Next oLine
        FindByLine = oLine
    End Function


    Friend Function ParseNextStatement(ByRef lstExcludeLineTypes As System.Collections.ArrayList, _
                                       ByVal lngPhysicalLineNo As Integer, _
                                       ByVal strSeekLineType As String, _
                                       ByVal lstLines As System.Collections.ArrayList, _
                                       ByVal flgGotMatch As Boolean, _
                                       ByVal flgIdentifyLineAsDeclaration As Boolean, _
                                       ByVal flgDocumentInstructions As Boolean) As IndentInfo

        Dim flgMergeWithPrevious As Boolean
        Dim oProcLine As PrintHelpers.OutlineEntry
        Dim intLineNoCount As Integer
        Dim flgExcludeLineTypesIsEmpty As Boolean = False
        Dim strProcLineText As String
        Dim strLineText As String = ""
        Dim flgTouchStart As Boolean

        ' ArrayList.Clone is shallow. Removing leading entries never shortens the caller's list,
        ' but the entry objects themselves are shared.
        Dim lstLinesClone As System.Collections.ArrayList = CType(lstLines.Clone, System.Collections.ArrayList)
        Dim oLine As ProcedureInfo

        Try

            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(81), EmbeddedStringTable.GetString(124), "")

            ' flgMergeWithPrevious is never changed after this, so every PushToken call made from
            ' here skips PushToken's merge path.
            flgMergeWithPrevious = False
            intLineNoCount = 0
            flgTouchStart = True

            If Not lstExcludeLineTypes Is Nothing Then
                ' Despite its name, this is True when the exclude list has an entry for this
                ' physical line (by BodyLine or StartLine). It stays False when the list is Nothing.
                flgExcludeLineTypesIsEmpty = ContainsLine(lstExcludeLineTypes, lngPhysicalLineNo)
            End If

            ' Order matters here. Whitespace before a quoted-name group would stop SkipQuotedName,
            ' and whitespace after the group would hide the real head from the Comment and Keyword
            ' tests below.
            SkipWhitespace(lstLinesClone)
            SkipQuotedName(lstLinesClone)

            SkipWhitespace(lstLinesClone)
            If lstLinesClone.Count = 0 Then
                ' This early return skips the pop at the end, so the stack is left as it was.
                Return Nothing
            End If

            ' A Comment head returns Nothing without touching the stack. A head of any kind other
            ' than Comment or Keyword falls through to the pop at the end.
            If CType(lstLinesClone.Item(0), PrintHelpers.OutlineEntry).Kind = PrintHelpers.RenderCode.Comment Then
                Return Nothing
            ElseIf CType(lstLinesClone.Item(0), PrintHelpers.OutlineEntry).Kind = PrintHelpers.RenderCode.Keyword Then

                ' Whitespace and procedural keywords are dropped in any mix. For example,
                ' [procedural kw, ws, procedural kw, ws, X] leaves [X].
                While lstLinesClone.Count > 0
                    oProcLine = CType(lstLinesClone.Item(0), PrintHelpers.OutlineEntry)
                    If oProcLine.Kind = PrintHelpers.RenderCode.Whitespace Then
                        lstLinesClone.RemoveAt(0)
                    ElseIf mcolInstructionNames_Procedural.Contains(oProcLine.Caption.ToLower(PrintHelpers.Culture)) Then
                        lstLinesClone.RemoveAt(0)
                    Else
                        Exit While
                    End If
                End While

                If lstLinesClone.Count > 0 Then
                    oProcLine = CType(lstLinesClone.Item(0), PrintHelpers.OutlineEntry)

                    ' Only a word that State.IsInstruction accepts can lead to a token on either
                    ' path below.
                    If PrintHelpers.State.IsInstruction(oProcLine.Caption) Then

                        Dim strAlternativeType As String = ""

                        If mcolInstructionNames_DynamicModule.Contains(oProcLine.Caption.ToLower(PrintHelpers.Culture)) Then
                            strAlternativeType = oProcLine.Caption
                            ' While the flag is set, the word is still recognised, since
                            ' flgGotMatch becomes True below, but nothing is pushed.
                            If mflgIsFirstProcLine Then
                                ' Do nothing
                            Else
                                ' When this line has an exclude-list entry, the section kind and
                                ' line numbers of the matching ProcedureInfo decide whether the
                                ' word is pushed.
                                If flgExcludeLineTypesIsEmpty Then
                                    oLine = FindByLine(lstExcludeLineTypes, lngPhysicalLineNo)
                                    ' No token is pushed when the entry is SectionNone and its
                                    ' BodyLine has no entry of its own. For SectionOne to
                                    ' SectionThree, none is pushed either while EndLine is below
                                    ' BodyLine.
                                    If oLine.Kind = PrintHelpers.SectionKind.SectionNone _
                                        And Not ContainsLine(lstExcludeLineTypes, CInt(oLine.BodyLine)) Then
                                        ' Do nothing
                                    ElseIf Not ((oLine.Kind = PrintHelpers.SectionKind.SectionThree _
                                            Or oLine.Kind = PrintHelpers.SectionKind.SectionTwo _
                                            Or oLine.Kind = PrintHelpers.SectionKind.SectionOne) _
                                            And oLine.EndLine < oLine.BodyLine) Then

                                        Call PushToken(strAlternativeType, _
                                                       True, _
                                                       False, _
                                                       False, _
                                                       flgMergeWithPrevious, _
                                                       CInt(PrintHelpers.State.StartLineNo), _
                                                       CInt(PrintHelpers.State.EndLineNo))
                                        ' The comparison is exact-case, so only GetString(167)
                                        ' written exactly sets the flag, and any other word pushed
                                        ' here clears it.
                                        mflgIsFirstProcLine = strAlternativeType.Equals(EmbeddedStringTable.GetString(167))
                                    End If

                                ElseIf strAlternativeType.Equals(EmbeddedStringTable.GetString(186), StringComparison.CurrentCultureIgnoreCase) Then
                                    ' Do nothing
                                ElseIf PrintHelpers.State.IsProcedural _
                                    Or PrintHelpers.State.IsClass _
                                    Or PrintHelpers.State.IsForm Then

                                    Call PushToken(strAlternativeType, _
                                                   True, _
                                                   False, _
                                                   False, _
                                                   flgMergeWithPrevious, _
                                                   CInt(PrintHelpers.State.StartLineNo), _
                                                   CInt(PrintHelpers.State.EndLineNo))
                                End If
                            End If
                            ' flgGotMatch is ByVal, so this change lives only within this call. It
                            ' skips the general instruction path below, so a dynamic-module word
                            ' is never pushed twice for the same line.
                            flgGotMatch = True
                        End If

                        ' A caller passing flgGotMatch True skips this path entirely, which leaves
                        ' only dynamic-module words able to push.
                        If Not flgGotMatch Then
                            oProcLine = CType(lstLinesClone.Item(0), PrintHelpers.OutlineEntry)
                            ' Resetting to 0 makes both the look-ahead for GetString(203) and the
                            ' offset test for GetString(235) start at the deciding word itself.
                            intLineNoCount = 0
                            strProcLineText = oProcLine.Caption

                            If PrintHelpers.State.IsInstruction(strProcLineText) Then
                                If strProcLineText.Equals(EmbeddedStringTable.GetString(203), StringComparison.CurrentCultureIgnoreCase) Then

                                    ' This keyword is pushed only if the look-ahead finds a
                                    ' GetString(257) entry and then, past any Whitespace entries, an
                                    ' entry of a kind other than Comment, LineContinuation or EndOfLine.
                                    intLineNoCount = 0
                                    flgTouchStart = False

                                    ' The look-ahead runs when the line is not being identified as
                                    ' a declaration, or when it is and instructions are
                                    ' documented. Otherwise flgTouchStart stays False and nothing
                                    ' is pushed.
                                    If Not flgIdentifyLineAsDeclaration OrElse (flgIdentifyLineAsDeclaration And flgDocumentInstructions) Then

                                        ' On a match, intLineNoCount moves one past the
                                        ' GetString(257) entry. flgTouchStart becomes True, and
                                        ' the word is pushed, only when the entries that follow
                                        ' reach a Comment, LineContinuation or EndOfLine past any
                                        ' whitespace, or run out. Any other kind leaves it False.
                                        ' Example: [kw203, ws, kw257, ws, EndOfLine] pushes, while
                                        ' [kw203, ws, kw257, ws, name] does not.
                                        If CheckAdaptStartLine(lstLinesClone, intLineNoCount) Then
                                            intLineNoCount = intLineNoCount + 1
                                            If DetermineTouchStart(lstLinesClone, intLineNoCount) Then
                                                flgTouchStart = False
                                            Else
                                                flgTouchStart = True
                                            End If
                                        End If
                                    End If

                                ElseIf strProcLineText = EmbeddedStringTable.GetString(208) Then
                                    mflgIsFirstProcLine = False
                                End If
                            End If

                            ' The state flags are checked in the order procedural, class, form,
                            ' and the first true one decides the token. Procedural pushes an
                            ' opening token, class a continuing one and form a closing one. With
                            ' none set, nothing is pushed.
                            If flgTouchStart Then

                                If PrintHelpers.State.IsProcedural Then
                                    ' In procedural state, GetString(186) is skipped when this
                                    ' line has no exclude-list entry. Every other word except
                                    ' GetString(235) is pushed as an opening token.
                                    If strProcLineText = EmbeddedStringTable.GetString(186) And Not flgExcludeLineTypesIsEmpty Then
                                        ' Do nothing
                                    ElseIf strProcLineText = EmbeddedStringTable.GetString(235) Then
                                        ' intLineNoCount is 0 on this path, so the check reads
                                        ' Item(2). Example: with 3 entries, 2 < 3 allows the read.
                                        ' With 2 entries, nothing is pushed.
                                        If intLineNoCount + 2 < lstLinesClone.Count Then
                                            If CType(lstLinesClone.Item(intLineNoCount + 2), PrintHelpers.OutlineEntry).Caption = EmbeddedStringTable.GetString(248) Then
                                                Call PushToken(strProcLineText, _
                                                               True, _
                                                               False, _
                                                               False, _
                                                               flgMergeWithPrevious, _
                                                               CInt(PrintHelpers.State.StartLineNo), _
                                                               CInt(PrintHelpers.State.EndLineNo))
                                            End If
                                        End If
                                    Else
                                        Call PushToken(strProcLineText, _
                                                       True, _
                                                       False, _
                                                       False, _
                                                       flgMergeWithPrevious, _
                                                       CInt(PrintHelpers.State.StartLineNo), _
                                                       CInt(PrintHelpers.State.EndLineNo))
                                    End If
                                ElseIf PrintHelpers.State.IsClass Then
                                    Call PushToken(strProcLineText, _
                                                   False, _
                                                   True, _
                                                   False, _
                                                   flgMergeWithPrevious, _
                                                   CInt(PrintHelpers.State.StartLineNo), _
                                                   CInt(PrintHelpers.State.EndLineNo))
                                ElseIf PrintHelpers.State.IsForm Then
                                    Call PushToken(strProcLineText, _
                                                   False, _
                                                   False, _
                                                   True, _
                                                   flgMergeWithPrevious, _
                                                   CInt(PrintHelpers.State.StartLineNo), _
                                                   CInt(PrintHelpers.State.EndLineNo))
                                End If
                            End If
                        End If

                    End If
                End If
            End If

        Catch excError As Exception
            ' An exception is reported and the method still reaches the pop below, so a failure
            ' mid-parse can return a token pushed by an earlier call.
            Call PrintHelpers.ReportException(excError, strLineText)
        End Try

        ' Returns the token just pushed. If this line pushed nothing, it returns the newest token
        ' left from an earlier call, or Nothing when the stack is empty.
        Return PopConnection(-1)

    End Function

    ''' <summary>
    ''' Advances intLineNoCount past Whitespace entries. Returns True at the first entry of any other
    ''' kind except Comment, LineContinuation and EndOfLine, and False for those or when the list runs out.
    ''' </summary>
    Private Function DetermineTouchStart(lstLines As System.Collections.ArrayList, _
                                         ByRef intLineNoCount As Integer) As Boolean

        Dim oProcLine As PrintHelpers.OutlineEntry
        Dim flgTouchStart As Boolean = False

        ' intLineNoCount is ByRef, so the caller sees where the scan stopped. Starting past the
        ' last index returns False at once.
        Do Until intLineNoCount > lstLines.Count - 1
            oProcLine = CType(lstLines.Item(intLineNoCount), PrintHelpers.OutlineEntry)
            If oProcLine.Kind = PrintHelpers.RenderCode.Whitespace Then
                intLineNoCount = intLineNoCount + 1
            ElseIf oProcLine.Kind = PrintHelpers.RenderCode.Comment Then
                flgTouchStart = False
                Exit Do
            ElseIf oProcLine.Kind = PrintHelpers.RenderCode.LineContinuation Then
                Exit Do
            ElseIf oProcLine.Kind = PrintHelpers.RenderCode.EndOfLine Then
                Exit Do
            Else
                flgTouchStart = True
                Exit Do
            End If
        Loop

        Return flgTouchStart

    End Function

    ''' <summary>
    ''' Scans forward from intLineNoCount for a Keyword entry captioned GetString(257), ignoring
    ''' case, and leaves intLineNoCount on it. When none is found, intLineNoCount ends at
    ''' lstLines.Count and the result is False.
    ''' </summary>
    Private Function CheckAdaptStartLine(lstLines As System.Collections.ArrayList, _
                                         ByRef intLineNoCount As Integer) As Boolean

        Dim flgContinue As Boolean = True
        Dim oProcLine As PrintHelpers.OutlineEntry
        Dim flgAdapted As Boolean = False

        ' The loop ends at the list bound or at the Exit While on a match. ParseNextStatement
        ' starts at 0, so the deciding word itself is tested first.
        While flgContinue AndAlso Not (intLineNoCount > lstLines.Count - 1)
            oProcLine = CType(lstLines.Item(intLineNoCount), PrintHelpers.OutlineEntry)
            If oProcLine.Kind = PrintHelpers.RenderCode.Keyword _
                AndAlso oProcLine.Caption.Equals(EmbeddedStringTable.GetString(257), StringComparison.CurrentCultureIgnoreCase) Then
                flgAdapted = True
                Exit While
            End If
            intLineNoCount = intLineNoCount + 1
        End While

        Return flgAdapted

    End Function

    ''' <summary>
    ''' Text from GetString(266) on is cut off via PrintHelpers.TextBefore, and the rest is split on
    ''' single spaces. The first word in the dynamic-module list is returned through strKeyword, and
    ''' strKeyword is left unchanged when no word matches. The result is True only when nothing but
    ''' procedural-list keywords or empty words comes before that keyword. Example: when the keyword
    ''' is the first word, no words remain, String.Join gives an empty string and the result is
    ''' True.
    ''' </summary>
    Private Function IsDeclarationLine(ByVal strLineText As String, _
                                       ByRef strKeyword As String) As Boolean

        Dim astrWords() As String
        Dim strRemainder As String
        Dim flgFound As Boolean
        Dim intIndex As Integer

        If strLineText.Contains(EmbeddedStringTable.GetString(266)) Then
            strLineText = PrintHelpers.TextBefore(strLineText, EmbeddedStringTable.GetString(266))
        End If

        astrWords = strLineText.Split(" "c)
        For intIndex = 0 To astrWords.Length - 1
            If mcolInstructionNames_DynamicModule.Contains(astrWords(intIndex).ToLower(PrintHelpers.Culture)) Then
                flgFound = True
                strKeyword = astrWords(intIndex)
                If flgFound Then
                    Exit For
                End If
            End If
        Next

        If flgFound Then
            ' ReDim Preserve with intIndex - 1 keeps only the words before the keyword. When
            ' intIndex is 0, the upper bound -1 leaves an empty array.
            ReDim Preserve astrWords(intIndex - 1)
            For intIndex = 0 To astrWords.Length - 1
                If mcolInstructionNames_Procedural.Contains(astrWords(intIndex).ToLower(PrintHelpers.Culture)) Then
                    astrWords(intIndex) = ""
                End If
            Next
            strRemainder = String.Join(EmbeddedStringTable.GetString(269), astrWords).Trim
            If strRemainder.Equals("") Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Removes and returns a token. With -1, the default, it takes the last entry, which is the
    ''' top. Any other index takes that position, and an index at or past Count returns Nothing with
    ''' the stack unchanged. A negative index other than -1 makes the item access throw, which is
    ''' passed to ReportException, and Nothing is returned.
    ''' </summary>
    Friend Function PopConnection(Optional ByVal intIndex As Integer = -1) As IndentInfo

        Dim strLineText As String = ""
        Dim oConnection As IndentInfo = Nothing

        Try
            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(81), EmbeddedStringTable.GetString(272), "")

            If intIndex = -1 Then
                Dim intLastIndex As Integer = mcolConnectionsFromStartLine.Count - 1
                If Not intLastIndex < 0 Then
                    oConnection = CType(mcolConnectionsFromStartLine.Item(intLastIndex), IndentInfo)
                    mcolConnectionsFromStartLine.Item(intLastIndex) = Nothing
                    mcolConnectionsFromStartLine.RemoveAt(intLastIndex)
                End If
            Else
                If intIndex < mcolConnectionsFromStartLine.Count Then
                    oConnection = CType(mcolConnectionsFromStartLine.Item(intIndex), IndentInfo)
                    mcolConnectionsFromStartLine.Item(intIndex) = Nothing
                    mcolConnectionsFromStartLine.RemoveAt(intIndex)
                End If
            End If

        Catch excError As Exception
            Call PrintHelpers.ReportException(excError, strLineText)
        End Try

        Return oConnection

    End Function

    ''' <summary>
    ''' Fills the procedural list with sixteen entries and the dynamic-module list with eleven.
    ''' Calling it again appends duplicates, which Contains tolerates. If a lookup throws, a message
    ''' box is shown and the lists keep whatever was added before the failure.
    ''' </summary>
    Friend Sub LoadKeywords()

        Try
            With mcolInstructionNames_Procedural
                .Add(EmbeddedStringTable.GetString(293))
                .Add(EmbeddedStringTable.GetString(308))
                .Add(EmbeddedStringTable.GetString(321))
                .Add(EmbeddedStringTable.GetString(346))
                .Add(EmbeddedStringTable.GetString(375))
                .Add(EmbeddedStringTable.GetString(404))
                .Add(EmbeddedStringTable.GetString(423))
                .Add(EmbeddedStringTable.GetString(446))
                .Add(EmbeddedStringTable.GetString(465))
                .Add(EmbeddedStringTable.GetString(480))
                .Add(EmbeddedStringTable.GetString(495))
                .Add(EmbeddedStringTable.GetString(514))
                .Add(EmbeddedStringTable.GetString(527))
                .Add(EmbeddedStringTable.GetString(544))
                .Add(EmbeddedStringTable.GetString(559))
                .Add(EmbeddedStringTable.GetString(572))
            End With

            With mcolInstructionNames_DynamicModule
                .Add(EmbeddedStringTable.GetString(591))
                .Add(EmbeddedStringTable.GetString(602))
                ' GetString(186), 669 and 712 from this list are the three instructions that
                ' PushToken lets replace one another at the top of the stack.
                .Add(EmbeddedStringTable.GetString(186))
                .Add(EmbeddedStringTable.GetString(611))
                .Add(EmbeddedStringTable.GetString(618))
                .Add(EmbeddedStringTable.GetString(637))
                .Add(EmbeddedStringTable.GetString(650))
                .Add(EmbeddedStringTable.GetString(669))
                .Add(EmbeddedStringTable.GetString(686))
                .Add(EmbeddedStringTable.GetString(693))
                .Add(EmbeddedStringTable.GetString(712))
            End With

        Catch excError As Exception
            MsgBox(EmbeddedStringTable.GetString(719), MsgBoxStyle.OkOnly)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an IndentInfo from the arguments and appends it to the stack, with two exceptions. An
    ''' opening token for GetString(712), 186 or 669 first removes an opening top that is also one
    ''' of those three. A closing or continuing token with flgMergeWithPrevious set is not added and
    ''' instead pops an opening or continuing top. The three flags are ByRef but never assigned
    ''' here.
    ''' </summary>
    Friend Sub PushToken(ByVal strInstruction As String, _
                         ByRef flgOpens As Boolean, _
                         ByRef flgContinues As Boolean, _
                         ByRef flgCloses As Boolean, _
                         ByVal flgMergeWithPrevious As Boolean, _
                         ByVal intStartLineNo As Integer, _
                         ByVal intEndLineNo As Integer)

        Dim strLineText As String = ""

        Try
            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(81), EmbeddedStringTable.GetString(802), "")

            Dim oIndent As New IndentInfo
            Dim flgAdd As Boolean = True
            Dim oLastIndent As IndentInfo
            Dim intLastIndex As Integer

            With oIndent
                .IsClosed = False
                .Instruction = strInstruction
                .IsOpening = flgOpens
                .IsContinuing = flgContinues
                .IsClosing = flgCloses
                .StartLineNo = intStartLineNo
                .EndLineNo = intEndLineNo
            End With

            intLastIndex = mcolConnectionsFromStartLine.Count - 1
            If Not intLastIndex < 0 Then
                oLastIndent = CType(mcolConnectionsFromStartLine.Item(intLastIndex), IndentInfo)
                If flgOpens Then
                    ' And does not short-circuit here, and each = comparison ignores case.
                    ' Example: the top is an opening 669 token and the new token is opening 712.
                    ' The 669 token is popped and 712 is added, so the stack depth stays the same.
                    If oLastIndent.IsOpening _
                        And (oLastIndent.Instruction = EmbeddedStringTable.GetString(712) _
                            Or oLastIndent.Instruction = EmbeddedStringTable.GetString(186) _
                            Or oLastIndent.Instruction = EmbeddedStringTable.GetString(669)) _
                        And (oIndent.Instruction = EmbeddedStringTable.GetString(712) _
                            Or oIndent.Instruction = EmbeddedStringTable.GetString(186) _
                            Or oIndent.Instruction = EmbeddedStringTable.GetString(669)) Then

                        PopConnection(-1)
                        flgAdd = True
                    Else
                        ' This is reached only when flgOpens is also True. A token that both opens
                        ' and closes with instruction GetString(823) removes an opening top of the
                        ' three replaceable kinds before it is added.
                        If flgCloses And oIndent.Instruction = EmbeddedStringTable.GetString(823) Then
                            oLastIndent = CType(mcolConnectionsFromStartLine.Item(intLastIndex), IndentInfo)
                            If oLastIndent.IsOpening _
                                And (oLastIndent.Instruction = EmbeddedStringTable.GetString(712) _
                                    Or oLastIndent.Instruction = EmbeddedStringTable.GetString(186) _
                                    Or oLastIndent.Instruction = EmbeddedStringTable.GetString(669)) Then

                                PopConnection(-1)
                                flgAdd = True
                            End If
                        End If
                    End If
                End If
            End If

            ' flgAdd is True on every path that reaches this point, so this block always runs.
            If flgAdd Then
                intLastIndex = mcolConnectionsFromStartLine.Count - 1
                ' In the merge case, the new token is dropped and the top it would merge with is
                ' popped as well, so the stack shrinks by one.
                If (flgCloses Or flgContinues) And intLastIndex >= 0 Then
                    oLastIndent = CType(mcolConnectionsFromStartLine.Item(intLastIndex), IndentInfo)
                    If flgMergeWithPrevious And (oLastIndent.IsContinuing Or oLastIndent.IsOpening) Then
                        PopConnection(-1)
                        flgAdd = False
                    End If
                End If
                If flgAdd Then
                    mcolConnectionsFromStartLine.Add(oIndent)
                End If
            End If

        Catch excError As Exception
            ' An exception is reported. If it happened before the Add, the token is not added and
            ' the stack may still have lost its top.
            Call PrintHelpers.ReportException(excError, strLineText)
        End Try

    End Sub


#Region " IDisposable Support "

    ''' <summary>
    ''' Clears the stack and both keyword lists and releases them. Methods that read them afterwards
    ''' find Nothing, so the instance must not be used again.
    ''' </summary>
    Friend Sub Dispose() Implements IDisposable.Dispose
        ReleaseResources(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub ReleaseResources(ByVal blnDisposing As Boolean)
        ' Only the first call does any work. A call with blnDisposing False skips the clearing but
        ' still marks the instance as disposed.
        If Not Me.mflgDisposed Then
            If blnDisposing Then
                mcolConnectionsFromStartLine.Clear()
                mcolInstructionNames_Procedural.Clear()
                mcolInstructionNames_DynamicModule.Clear()
                mcolConnectionsFromStartLine = Nothing
                mcolInstructionNames_Procedural = Nothing
                mcolInstructionNames_DynamicModule = Nothing
            End If
        End If
        Me.mflgDisposed = True
    End Sub
#End Region

End Class
End Namespace
