' Runs a fixed table of permutation and combination checks against Permutate and reports each step
' through a caller-supplied PrintLine delegate. PerformTests calls PermutateTest or
' NonRepeatedValuePermutateTest once per case, and both funnel into the delegate-based
' PermutateTest. That runner logs the inputs and the expected output, asks for a count and for the
' generated sequences, and checks them against each other and against the expected list. Checks
' run in a set order, the first mismatch names the failure, and any exception becomes a failure
' too. Each test's Boolean is folded into one overall result printed at the end; the string
' helpers only format sequences for the log.
Namespace ConsoleSimplePermutateTest.SimplePermutate.Tests
    Partial Module PermutateTests

#Region " Misc Comparison Methods "

        ''' <summary>
        ''' Joins the inner sequences, each rendered by EnumerableToString, with ", " and starts a
        ''' new line once the current line passes 50 characters. For Char sequences each item such
        ''' as "aaa" with its quotes takes 5 characters, so after k items the text is 7k - 2 long.
        ''' Appending the separator before item 9 gives 56, which is over 50, so the first break
        ''' comes after eight items. An empty outer sequence returns an empty string.
        ''' </summary>
        Private Function EnumerableEnumerablesToString(Of T)(ByVal elements As System.Collections.Generic.IEnumerable(Of System.Collections.Generic.IEnumerable(Of T))) As String
            Dim result As New System.Text.StringBuilder
            Dim lineStart As Integer = 0

            For Each element In elements
                ' There is no separator before the first item, because result.Length is 0 only
                ' before anything has been appended.
                If result.Length > 0 Then
                    result.Append(", ")
                End If
                ' lineStart holds the length at the last break, so only the current line is measured.
                ' The separator is appended before this check, so it stays at the end of the
                ' previous line.
                If (result.Length - lineStart) > 50 Then
                    ' Only the first break inserts a line break at the very front, so a wrapped
                    ' list begins on its own line below its label while an unwrapped one stays on
                    ' the label's line.
                    If lineStart = 0 Then
                        ' lineStart is taken after both the insert and AppendLine, so the two
                        ' characters added at the front are already counted.
                        result.Insert(0, vbCrLf)
                    End If
                    ' AppendLine adds Environment.NewLine after the trailing separator, and
                    ' lineStart then marks where the new line begins.
                    result.AppendLine()
                    lineStart = result.Length
                End If
                result.Append(EnumerableToString(element))
            Next

            Return result.ToString
        End Function

        ''' <summary>
        ''' Wraps the items' ToString text in double quotes. Char items are run together, so a
        ''' string input such as "abc" reads back as "abc" inside quotes, while other types get ", "
        ''' between items, so {1, 2} gives "1, 2". An empty sequence gives just the two quotes.
        ''' </summary>
        Private Function EnumerableToString(Of T)(ByVal elements As System.Collections.Generic.IEnumerable(Of T)) As String
            Dim result As New System.Text.StringBuilder
            result.Append("""")

            For Each element In elements
                ' A length above 1 means at least one item already follows the opening quote, so
                ' the separator only ever goes between items.
                If result.Length > 1 AndAlso GetType(T) IsNot GetType(Char) Then
                    result.Append(", ")
                End If
                ' ToString is called on each item, so a Nothing item in a sequence of a reference
                ' type would throw; inside PermutateTest that surfaces as a failed test through
                ' its Catch.
                result.Append(element.ToString())
            Next

            result.Append("""")
            Return result.ToString()
        End Function

        ''' <summary>
        ''' Runs the shared test with lambdas that call Permutate.NonRepeatedValuePermutations
        ''' instead of Permutations. The True and False flags passed here only reach the printed
        ''' input line, because both lambdas ignore their parameters.
        ''' </summary>
        Private Function NonRepeatedValuePermutateTest(Of T)(ByVal name As String, _
                                                             ByVal lines As PrintLine, _
                                                             ByVal elements As System.Collections.Generic.IEnumerable(Of T), _
                                                             ByVal toSelect As Integer, _
                                                             ByVal expectedResults As System.Collections.Generic.IEnumerable(Of System.Collections.Generic.IEnumerable(Of T))) As Boolean

            Return PermutateTest(name, _
                                 lines, _
                                 elements, _
                                 True, _
                                 False, _
                                 toSelect, _
                                 expectedResults, _
                                 Function(elementsPassed, ignoreOrderPassed, repeatElementsPassed, toSelectPassed)
                                     ' A value of -1 picks the overload without a count, and any
                                     ' other value, 0 included, is passed on as the number to
                                     ' select. The lambda reads the captured elements and
                                     ' toSelect, which hold the same values that PermutateTest
                                     ' passes back in.
                                     If toSelect = -1 Then
                                         Return Permutate.NonRepeatedValuePermutations(elements)
                                     Else
                                         Return Permutate.NonRepeatedValuePermutations(elements, toSelect)
                                     End If
                                 End Function, _
                                 Function(elementsPassed, ignoreOrderPassed, repeatElementsPassed, toSelectPassed)
                                     ' The count step returns the expected count itself, so the
                                     ' count comparison in PermutateTest fails exactly when the
                                     ' enumerated count differs from the expected one.
                                     Return expectedResults.LongCount
                                 End Function)
        End Function

        ''' <summary>
        ''' Default path for the main cases. It binds Permutate.Permutations as the generator and
        ''' Permutate.CountPermutations as the counter and forwards the flags and toSelect
        ''' unchanged, so one test exercises both the counting code and the enumerating code on the
        ''' same inputs.
        ''' </summary>
        Private Function PermutateTest(Of T)(ByVal name As String, _
                                             ByVal lines As PrintLine, _
                                             ByVal elements As System.Collections.Generic.IEnumerable(Of T), _
                                             ByVal ignoreOrder As Boolean, _
                                             ByVal repeatElements As Boolean, _
                                             ByVal toSelect As Integer, _
                                             ByVal expectedResults As System.Collections.Generic.IEnumerable(Of System.Collections.Generic.IEnumerable(Of T))) As Boolean

            Return PermutateTest(name, _
                                 lines, _
                                 elements, _
                                 ignoreOrder, _
                                 repeatElements, _
                                 toSelect, _
                                 expectedResults, _
                                 Function(elementsPassed, ignoreOrderPassed, repeatElementsPassed, toSelectPassed) Permutate.Permutations(elements, ignoreOrderPassed, repeatElementsPassed, toSelectPassed), _
                                 Function(elementsPassed, ignoreOrderPassed, repeatElementsPassed, toSelectPassed) Permutate.CountPermutations(elements, ignoreOrderPassed, repeatElementsPassed, toSelectPassed))
        End Function

        ''' <summary>
        ''' Core runner. It logs the case, with the name at indent 0 marked Start and the details at
        ''' indent 1, then calls the count delegate before the generating delegate. It compares in
        ''' three steps: computed count against enumerated count, enumerated count against expected
        ''' count, then item by item against the expected list, and the first mismatch decides the
        ''' message passed to TestResults. The generated sequence is enumerated several times for
        ''' counting, printing and comparing, so it must yield the same items on every pass.
        ''' </summary>
        Private Function PermutateTest(Of T)(ByVal name As String, _
                                             ByVal lines As PrintLine, _
                                             ByVal elements As System.Collections.Generic.IEnumerable(Of T), _
                                             ByVal ignoreOrder As Boolean, _
                                             ByVal repeatElements As Boolean, _
                                             ByVal toSelect As Integer, _
                                             ByVal expectedResults As System.Collections.Generic.IEnumerable(Of System.Collections.Generic.IEnumerable(Of T)), _
                                             ByVal testAction As Func(Of System.Collections.Generic.IEnumerable(Of T), Boolean, Boolean, Integer, System.Collections.Generic.IEnumerable(Of System.Collections.Generic.IEnumerable(Of T))), _
                                             ByVal testCountAction As Func(Of System.Collections.Generic.IEnumerable(Of T), Boolean, Boolean, Integer, ULong)) As Boolean

            ' Everything sits inside the Try, including the lazy enumeration of the generated
            ' sequences and their formatting, so any exception is reported as a failure with its
            ' text rather than ending the whole run.
            Try
                ' Counting the expected list first lets its size be printed before anything is
                ' generated.
                Dim numExpectedResults As ULong = expectedResults.LongCount
                lines(String.Format("Testing {0}...", name), 0, LineStatus.Start)
                lines(String.Format("    Input values: {0}", EnumerableToString(elements)), 1, LineStatus.Neutral)
                ' A toSelect of -1 is shown as All, and every other value, 0 included, is printed
                ' as a number.
                lines(String.Format("Input properties: ignoreOrder:{0} repeatElements:{1}, toSelect:{2}", ignoreOrder, repeatElements, If(toSelect = -1, "All", toSelect.ToString)), 1, LineStatus.Neutral)
                lines(String.Format("  Expected count: {0}", numExpectedResults), 1, LineStatus.Neutral)
                lines(String.Format(" Expected values: {0}", EnumerableEnumerablesToString(expectedResults)), 1, LineStatus.Neutral)
                ' The empty line separates the expected block from the results that follow.
                lines(String.Format(""), 0, LineStatus.Neutral)
                ' The count comes from its own delegate rather than from the generated list, so
                ' the two can be checked against each other below.
                Dim numResults As ULong = testCountAction(elements, ignoreOrder, repeatElements, toSelect)
                Dim result = testAction(elements, ignoreOrder, repeatElements, toSelect)
                Dim numActualResults As ULong = result.LongCount
                lines(String.Format("    Count Result: {0}", numResults), 1, LineStatus.Neutral)
                lines(String.Format("   Result values: {0}", EnumerableEnumerablesToString(result)), 1, LineStatus.Neutral)
                lines(String.Format("    Result count: {0}", result.Count), 1, LineStatus.Neutral)
                ' For example, "abc" with ignoreOrder False, repeatElements True and toSelect 2
                ' expects 9 items, 3 choices for each of 2 places. If CountPermutations gave 9 but
                ' Permutations yielded 8, this branch reports the count mismatch before the
                ' expected count is looked at.
                If numResults <> numActualResults Then
                    Return TestResults(False, lines, "count result does not match result count")
                ElseIf numActualResults <> numExpectedResults Then
                    Return TestResults(False, lines, "result count does not match expected count")
                ElseIf Not CompareEnumerableEnumerables(expectedResults, result) Then
                    ' This is reached only when all three counts agree, so a failure here means
                    ' the items or their order differ.
                    Return TestResults(False, lines, "result set does not match expected result set")
                Else
                    Return TestResults(True, lines, Nothing)
                End If
            Catch ex As Exception
                ' ex.ToString carries the exception type, message and stack trace into the FAILED
                ' line.
                Return TestResults(False, lines, ex.ToString)
            End Try
        End Function

#End Region

#Region " Comparison And Result Methods "

        ''' <summary>
        ''' Compares two lists of sequences in order, where the n-th inner sequence of each must
        ''' match by CompareEnumerable. Order matters, so an expected list ordered differently from
        ''' the generator's output fails even if it holds the same items. Both enumerators advance
        ''' on every pass, so lists of different lengths give False at the step where only one runs
        ''' out, and two empty lists give True.
        ''' </summary>
        Private Function CompareEnumerableEnumerables(Of T)(ByVal first As System.Collections.Generic.IEnumerable(Of System.Collections.Generic.IEnumerable(Of T)), _
                                                           ByVal second As System.Collections.Generic.IEnumerable(Of System.Collections.Generic.IEnumerable(Of T))) As Boolean

            Dim firstEnum = first.GetEnumerator
            Dim secondEnum = second.GetEnumerator
            Do
                Dim firstReturn = firstEnum.MoveNext
                Dim secondReturn = secondEnum.MoveNext
                ' Both sides have a current item, so they are compared and the loop goes on only
                ' if they match.
                If firstReturn = secondReturn AndAlso secondReturn Then
                    If Not CompareEnumerable(firstEnum.Current, secondEnum.Current) Then
                        Return False
                    End If
                ElseIf firstReturn = secondReturn AndAlso Not secondReturn Then
                    ' Both ran out together after every pair matched.
                    Return True
                Else
                    ' Exactly one side ran out, so the lists differ in length.
                    Return False
                End If
            Loop

            Return False
        End Function

        ''' <summary>
        ''' Walks both inner sequences in step and compares each pair of items with Equals on the
        ''' first one's item. Returns True only when every pair is equal and both end at the same step.
        ''' </summary>
        Private Function CompareEnumerable(Of T)(ByVal first As System.Collections.Generic.IEnumerable(Of T), _
                                                 ByVal second As System.Collections.Generic.IEnumerable(Of T)) As Boolean

            Dim firstEnum = first.GetEnumerator
            Dim secondEnum = second.GetEnumerator
            Do
                Dim firstReturn = firstEnum.MoveNext
                ' MoveNext on the second enumerator runs inside the condition, so both sides
                ' advance exactly once per pass whatever the outcome.
                If firstReturn <> secondEnum.MoveNext Then
                    Return False
                ElseIf Not firstReturn Then
                    ' Both ended at the same step with every item equal; two empty sequences give
                    ' True on the first pass.
                    Return True
                ElseIf Not firstEnum.Current.Equals(secondEnum.Current) Then
                    Return False
                End If
            Loop
        End Function

        ''' <summary>
        ''' Prints the verdict at indent 0 as "Result: PASSED" or "Result: FAILED - reason" with
        ''' status Good or Bad, then a blank line that separates this test from the next. The reason
        ''' is appended only when the description is not Nothing, which is how the passing branch
        ''' leaves it off. Returns success unchanged so callers can return its value directly.
        ''' </summary>
        Private Function TestResults(ByVal success As Boolean, ByVal lines As PrintLine, ByVal description As String) As Boolean
            Dim line As String = ("Result: " & If(success, "PASSED", "FAILED"))
            If description IsNot Nothing Then
                line &= " - " & description
            End If
            lines(line, 0, If(success, LineStatus.Good, LineStatus.Bad))
            lines(String.Empty, 0, LineStatus.Neutral)
            Return success
        End Function

#End Region

        ''' <summary>
        ''' Runs every case and returns True only if all of them passed. Each step uses And, which
        ''' in Visual Basic evaluates both operands, so later tests still run and print after an
        ''' earlier failure where AndAlso would skip them. The expected lists take -1 as selecting
        ''' as many items as the input holds, so "abc" with -1 yields three-character results.
        ''' </summary>
        Public Function PerformTests(ByVal lines As PrintLine) As Boolean
            Dim result As Boolean = True

            ' With order ignored and repeats allowed, three letters taken three at a time give 10
            ' multisets, each listed with its letters in non-decreasing order.
            result = result And PermutateTest(Of Char)("Full Repeated Combinations", _
                                                       lines, _
                                                       "abc", _
                                                       True, _
                                                       True, _
                                                       -1, _
                                                       {"aaa", "aab", "aac", "abb", "abc", "acc", "bbb", "bbc", "bcc", "ccc"})

            result = result And PermutateTest(Of Char)("Partial Repeated Combinations", _
                                                       lines, _
                                                       "abc", _
                                                       True, _
                                                       True, _
                                                       2, _
                                                       {"aa", "ab", "ac", "bb", "bc", "cc"})

            ' Without repeats and with order ignored, taking all three letters leaves a single
            ' combination.
            result = result And PermutateTest(Of Char)("Full Non-Repeated Combinations", _
                                                       lines, _
                                                       "abc", _
                                                       True, _
                                                       False, _
                                                       -1, _
                                                       {"abc"})

            ' With order ignored and no repeats, 3 letters give 3 pairs: ab, ac and bc.
            result = result And PermutateTest(Of Char)("Partial Non-Repeated Combinations", _
                                                       lines, _
                                                       "abc", _
                                                       True, _
                                                       False, _
                                                       2, _
                                                       {"ab", "ac", "bc"})

            ' With order kept and repeats allowed, 3 choices for each of 3 places give 3 × 3 × 3 =
            ' 27 strings, listed in lexicographic order.
            result = result And PermutateTest(Of Char)("Full Repeated Permutations", _
                                                       lines, _
                                                       "abc", _
                                                       False, _
                                                       True, _
                                                       -1, _
                                                       {"aaa", _
                                                        "aab", _
                                                        "aac", _
                                                        "aba", _
                                                        "abb", _
                                                        "abc", _
                                                        "aca", _
                                                        "acb", _
                                                        "acc", _
                                                        "baa", _
                                                        "bab", _
                                                        "bac", _
                                                        "bba", _
                                                        "bbb", _
                                                        "bbc", _
                                                        "bca", _
                                                        "bcb", _
                                                        "bcc", _
                                                        "caa", _
                                                        "cab", _
                                                        "cac", _
                                                        "cba", _
                                                        "cbb", _
                                                        "cbc", _
                                                        "cca", _
                                                        "ccb", _
                                                        "ccc"})

            ' With order kept and repeats allowed, 3 choices for each of 2 places give 3 × 3 = 9
            ' strings.
            result = result And PermutateTest(Of Char)("Partial Repeated Permutations", _
                                                       lines, _
                                                       "abc", _
                                                       False, _
                                                       True, _
                                                       2, _
                                                       {"aa", _
                                                        "ab", _
                                                        "ac", _
                                                        "ba", _
                                                        "bb", _
                                                        "bc", _
                                                        "ca", _
                                                        "cb", _
                                                        "cc"})

            ' With order kept and no repeats, 3 × 2 × 1 = 6 orderings.
            result = result And PermutateTest(Of Char)("Full Non-Repeated Permutations", _
                                                       lines, _
                                                       "abc", _
                                                       False, _
                                                       False, _
                                                       -1, _
                                                       {"abc", _
                                                        "acb", _
                                                        "bac", _
                                                        "bca", _
                                                        "cab", _
                                                        "cba"})

            ' There are 3 × 2 = 6 ordered pairs. The expected list puts each pair next to its
            ' reverse, and since the comparison is ordered, the generator must produce them in
            ' exactly that sequence.
            result = result And PermutateTest(Of Char)("Partial Non-Repeated Permutations", _
                                                       lines, _
                                                       "abc", _
                                                       False, _
                                                       False, _
                                                       2, _
                                                       {"ab", _
                                                        "ba", _
                                                        "ac", _
                                                        "ca", _
                                                        "bc", _
                                                        "cb"})

            ' Empty input: selecting all (-1) or zero items expects exactly one empty result,
            ' while asking for 2 from nothing expects no results at all. The same three-way
            ' pattern repeats for each combination of flags.
            result = result And PermutateTest(Of Char)("Empty Full Repeated Combinations", _
                                                       lines, _
                                                       "", _
                                                       True, _
                                                       True, _
                                                       -1, _
                                                       {""})
            result = result And PermutateTest(Of Char)("Empty Full Repeated Combinations (Zero)", _
                                                       lines, _
                                                       "", _
                                                       True, _
                                                       True, _
                                                       0, _
                                                       {""})
            ' {} is an empty list, so both the count and the enumerated count must be 0; this
            ' differs from {""}, which holds one empty sequence.
            result = result And PermutateTest(Of Char)("Empty Partial Repeated Combinations", _
                                                       lines, _
                                                       "", _
                                                       True, _
                                                       True, _
                                                       2, _
                                                       {})

            result = result And PermutateTest(Of Char)("Empty Full Non-Repeated Combinations", _
                                                       lines, _
                                                       "", _
                                                       True, _
                                                       False, _
                                                       -1, _
                                                       {""})
            result = result And PermutateTest(Of Char)("Empty Full Non-Repeated Combinations (Zero)", _
                                                       lines, _
                                                       "", _
                                                       True, _
                                                       False, _
                                                       0, _
                                                       {""})
            result = result And PermutateTest(Of Char)("Empty Partial Non-Repeated Combinations", _
                                                       lines, _
                                                       "", _
                                                       True, _
                                                       False, _
                                                       2, _
                                                       {})

            result = result And PermutateTest(Of Char)("Empty Full Repeated Permutations", _
                                                       lines, _
                                                       "", _
                                                       False, _
                                                       True, _
                                                       -1, _
                                                       {""})
            result = result And PermutateTest(Of Char)("Empty Full Repeated Permutations (Zero)", _
                                                       lines, _
                                                       "", _
                                                       False, _
                                                       True, _
                                                       0, _
                                                       {""})
            result = result And PermutateTest(Of Char)("Empty Partial Repeated Permutations", _
                                                       lines, _
                                                       "", _
                                                       False, _
                                                       True, _
                                                       2, _
                                                       {})

            result = result And PermutateTest(Of Char)("Empty Full Non-Repeated Permutations", _
                                                       lines, _
                                                       "", _
                                                       False, _
                                                       False, _
                                                       -1, _
                                                       {""})
            result = result And PermutateTest(Of Char)("Empty Full Non-Repeated Permutations (Zero)", _
                                                       lines, _
                                                       "", _
                                                       False, _
                                                       False, _
                                                       0, _
                                                       {""})
            result = result And PermutateTest(Of Char)("Empty Partial Non-Repeated Permutations", _
                                                       lines, _
                                                       "", _
                                                       False, _
                                                       False, _
                                                       2, _
                                                       {})

            ' These four cases reuse the names of the zero-selection empty-input cases but pass
            ' "abc"; selecting zero items from a non-empty input still expects one empty result.
            ' The printed input values tell the runs apart in the log.
            result = result And PermutateTest(Of Char)("Empty Full Repeated Combinations (Zero)", _
                                                       lines, _
                                                       "abc", _
                                                       True, _
                                                       True, _
                                                       0, _
                                                       {""})

            result = result And PermutateTest(Of Char)("Empty Full Non-Repeated Combinations (Zero)", _
                                                       lines, _
                                                       "abc", _
                                                       True, _
                                                       False, _
                                                       0, _
                                                       {""})

            result = result And PermutateTest(Of Char)("Empty Full Repeated Permutations (Zero)", _
                                                       lines, _
                                                       "abc", _
                                                       False, _
                                                       True, _
                                                       0, _
                                                       {""})

            result = result And PermutateTest(Of Char)("Empty Full Non-Repeated Permutations (Zero)", _
                                                       lines, _
                                                       "abc", _
                                                       False, _
                                                       False, _
                                                       0, _
                                                       {""})

            ' Uses the NonRepeatedValuePermutations path with a repeated letter in the input; the
            ' expected list, duplicates included, is matched in order like every other case.
            result = result And NonRepeatedValuePermutateTest("Full Value Permutate (with dupe)", _
                                                       lines, _
                                                       "aba", _
                                                       -1, _
                                                       {"ab", _
                                                        "ba", _
                                                        "ba", _
                                                        "ab"})

            result = result And NonRepeatedValuePermutateTest("Full Value Permutate (without dupe)", _
                                                       lines, _
                                                       "abc", _
                                                       -1, _
                                                       {"abc", _
                                                        "acb", _
                                                        "bac", _
                                                        "bca", _
                                                        "cab", _
                                                        "cba"})

            ' A toSelect of 0 goes to the overload that takes a count and expects a single empty
            ' result, as the Permutations cases do.
            result = result And NonRepeatedValuePermutateTest("Full Value Permutate (Zero)", _
                                                       lines, _
                                                       "aba", _
                                                       0, _
                                                       {""})

            ' With toSelect 2 on input containing a repeated letter, the expected list holds six
            ' entries, some of them one character long; only the listed contents and their order
            ' decide the outcome.
            result = result And NonRepeatedValuePermutateTest("Partial Value Permutate (with dupe)", _
                                                       lines, _
                                                       "aba", _
                                                       2, _
                                                       {"ab", _
                                                        "ba", _
                                                        "a", _
                                                        "a", _
                                                        "ba", _
                                                        "ab"})

            result = result And NonRepeatedValuePermutateTest("Partial Value Permutate (without dupe)", _
                                                       lines, _
                                                       "abc", _
                                                       2, _
                                                       {"ab", _
                                                        "ba", _
                                                        "ac", _
                                                        "ca", _
                                                        "bc", _
                                                        "cb"})

            ' The final summary line uses indent 0 and the Good or Bad status, like each test's
            ' verdict line.
            lines(String.Format("OVERALL RESULT: {0}", If(result, "PASSED", "FAILED")), 0, If(result, LineStatus.Good, LineStatus.Bad))
            Return result
        End Function

        ''' <summary>
        ''' Status tags passed to PrintLine: Start marks a test's header, Neutral its detail and
        ''' blank lines, and Good and Bad its verdict and the overall result. How each is shown is
        ''' left to the target the delegate points at.
        ''' </summary>
        Public Enum LineStatus
            Neutral
            Start
            Good
            Bad
        End Enum

        ''' <summary>
        ''' Output sink supplied by the caller of PerformTests, through which every line in this
        ''' module goes. Here indent is 0 for headers, verdicts and blank lines and 1 for detail
        ''' lines.
        ''' </summary>
        Public Delegate Sub PrintLine(ByVal line As String, ByVal indent As Integer, ByVal status As LineStatus)

    End Module
End Namespace
