' Enumerates and counts selections drawn from a sequence. There are four kinds, set by whether
' order matters and whether an element may be picked more than once, and each can take all
' elements or a chosen number of them. The public Permutations and CountPermutations dispatchers
' pick one generator or counter from the two flags, and a size of -1 routes to the full-length
' overload. Generators are recursive LINQ queries that build each selection by adding one element
' to smaller selections, so nothing is produced until enumerated and the source is enumerated
' again at each level. Counters reduce the source to its Count and use closed formulas built on
' Factorial, Binomial and UPower.
Namespace ConsoleSimplePermutateTest.SimplePermutate
Friend Module Permutate
  ''' <summary>
  ''' Wraps one value as a single-item sequence, used to prefix or append an element and to return a
  ''' lone result.
  ''' </summary>
  Private Function AsEnumerable(Of T)(ByVal value As T) As IEnumerable(Of T)
    Return Enumerable.Repeat(value, 1)
  End Function

  ''' <summary>
  ''' An empty sequence; wrapped by the overload above, it stands for the one empty selection of
  ''' size zero.
  ''' </summary>
  Private Function AsEnumerable(Of T)() As IEnumerable(Of T)
    Return Enumerable.Empty(Of T)
  End Function

#Region "Basic functions"
  ''' <summary>
  ''' Product 2 * 3 * … * factor, so 0 and 1 both give 1; 20! is the largest factorial a ULong can
  ''' hold.
  ''' </summary>
  Private Function Factorial(ByVal factor As Integer) As ULong
    If factor < 0 Then Throw New ArgumentOutOfRangeException("factor")

    Dim ret As ULong = 1
    For i As UInteger = 2 To factor
      ret *= i
    Next

    Return ret
  End Function

  ''' <summary>
  ''' n! / (k! (n-k)!) a factor at a time: after step i it holds (n-k+i)! / (i! (n-k)!), so no step
  ''' passes the result, and it is exact whenever the result fits in a ULong.
  ''' </summary>
  Private Function Binomial(ByVal n As Integer, ByVal k As Integer) As ULong
    If k < 0 Then Throw New ArgumentOutOfRangeException("k")

    ' Decimal keeps the product ret * (n - k + i) exact before dividing; for n = 5, k = 2 the
    ' steps give 4, then 4 * 5 / 2 = 10, and k = 0 skips the loop and returns 1.
    Dim ret As Decimal = 1
    For i As Integer = 1 To k
      ret = ret * (n - k + i) / i
    Next

    Return ret
  End Function

  ''' <summary>
  ''' Raises baseVal to exp by squaring; an odd exponent is peeled off by one recursive step, so the
  ''' loop only sees even ones.
  ''' </summary>
  Private Function UPower(ByVal baseVal As ULong, ByVal exp As UInteger) As ULong
    ' Handle cases summarily:
    If exp = 0 Then Return 1UL
    ' For 3^5, exp 5 is odd, so this returns UPower(3, 4) * 3, which is 81 * 3 = 243.
    If exp Mod 2 = 1 Then Return UPower(baseVal, exp - 1) * baseVal

    Dim ret As ULong = 1UL
    Do While exp <> 0UL ' Do until exp is 0
      ' Does this bit = 1?
      If (exp And 1UL) = 1UL Then
        ret *= baseVal
      End If

      ' The base is squared only while a higher bit is left to use it.
      If exp > 1 Then baseVal *= baseVal
      ' Drops the bit just used; for exp = 4 the base goes 3, 9, 81 while exp goes 4, 2, 1, and
      ' the last bit multiplies 81 into ret.
      exp >>= 1 ' Think about it.
    Loop
    Return ret
  End Function
#End Region

#Region "Counting"
#Region "To count (ignore order)"
  ''' <summary>
  ''' Selects as many items as there are elements, with repetition: C(2n - 1, n), e.g. 10 for n = 3.
  ''' </summary>
  Private Function CountRepeatedCombinations(ByVal elements As Integer) As ULong
    Return CountRepeatedCombinations(elements, elements)
  End Function
  Private Function CountRepeatedCombinations(ByVal elements As Integer, ByVal toSelect As Integer) As ULong
    ' With no elements, only the empty selection exists.
    If elements = 0 Then Return CULng(If(toSelect > 0, 0, 1))

    ' Multiset count C(n + k - 1, k); 3 elements taken 2 at a time give Binomial(4, 2) = 6.
    Return Binomial(elements + toSelect - 1, toSelect)
  End Function

  ''' <summary>
  ''' Holds for zero elements too, where the one selection is empty.
  ''' </summary>
  Private Function CountNonRepeatedCombinations(ByVal elements As Integer) As ULong
    Return 1 ' Only 1 way to select all elements. 
  End Function
  Private Function CountNonRepeatedCombinations(ByVal elements As Integer, ByVal toSelect As Integer) As ULong
    ' Also keeps n-k from being negative.
    If elements < toSelect Then Return 0
    Return Binomial(elements, toSelect)
  End Function
#End Region

#Region "To count (count order)"
  Private Function CountRepeatedPermutations(ByVal elements As Integer) As ULong
    Return CountRepeatedPermutations(elements, elements)
  End Function
  Private Function CountRepeatedPermutations(ByVal elements As Integer, ByVal toSelect As Integer) As ULong
    If toSelect = 0 Then Return 1
    ' Each of toSelect positions takes any element independently, so 3 elements taken 2 at a time
    ' give 3^2 = 9.
    Return UPower(elements, toSelect)
  End Function

  Private Function CountNonRepeatedPermutations(ByVal elements As Integer) As ULong
    Return Factorial(elements)
  End Function
  Private Function CountNonRepeatedPermutations(ByVal elements As Integer, ByVal toSelect As Integer) As ULong
    If elements < toSelect Then Return 0
    ' Ordered picks n! / (n - k)!, formed as C(n, k) * k!; for n = 4, k = 2 this is 6 * 2 = 12.
    Return Binomial(elements, toSelect) * Factorial(toSelect)
  End Function
#End Region


#End Region

#Region "Counting from items"

  ''' <summary>
  ''' Routes to one of the four full-length generators; with ignoreOrder and no repeats, the only
  ''' result is the source itself.
  ''' </summary>
  Public Function Permutations(Of T)(ByVal elements As IEnumerable(Of T), ByVal ignoreOrder As Boolean, ByVal repeatElements As Boolean) As IEnumerable(Of IEnumerable(Of T))
    If ignoreOrder Then
      If repeatElements Then
        Return RepeatedCombinations(Of T)(elements)
      Else
        Return NonRepeatedCombinations(Of T)(elements)
      End If
    Else
      If repeatElements Then
        Return RepeatedPermutations(Of T)(elements)
      Else
        Return NonRepeatedPermutations(Of T)(elements)
      End If
    End If
  End Function
  Public Function Permutations(Of T)(ByVal elements As IEnumerable(Of T), ByVal ignoreOrder As Boolean, ByVal repeatElements As Boolean, ByVal toSelect As Integer) As IEnumerable(Of IEnumerable(Of T))
    ' -1 means take all elements and defers to the overload without a size.
    If toSelect = -1 Then Return Permutations(Of T)(elements, ignoreOrder, repeatElements)

    If ignoreOrder Then
      If repeatElements Then
        Return RepeatedCombinations(Of T)(elements, toSelect)
      Else
        Return NonRepeatedCombinations(Of T)(elements, toSelect)
      End If
    Else
      If repeatElements Then
        Return RepeatedPermutations(Of T)(elements, toSelect)
      Else
        Return NonRepeatedPermutations(Of T)(elements, toSelect)
      End If
    End If
  End Function

  ''' <summary>
  ''' Counting counterpart of Permutations, routed by the same flags to the matching counter.
  ''' </summary>
  Public Function CountPermutations(Of T)(ByVal elements As IEnumerable(Of T), ByVal ignoreOrder As Boolean, ByVal repeatElements As Boolean) As ULong
    If ignoreOrder Then
      If repeatElements Then
        Return CountRepeatedCombinations(Of T)(elements)
      Else
        Return CountNonRepeatedCombinations(Of T)(elements)
      End If
    Else
      If repeatElements Then
        Return CountRepeatedPermutations(Of T)(elements)
      Else
        Return CountNonRepeatedPermutations(Of T)(elements)
      End If
    End If
  End Function
  Public Function CountPermutations(Of T)(ByVal elements As IEnumerable(Of T), ByVal ignoreOrder As Boolean, ByVal repeatElements As Boolean, ByVal toSelect As Integer) As ULong
    If toSelect = -1 Then Return CountPermutations(Of T)(elements, ignoreOrder, repeatElements)

    If ignoreOrder Then
      If repeatElements Then
        Return CountRepeatedCombinations(Of T)(elements, toSelect)
      Else
        Return CountNonRepeatedCombinations(Of T)(elements, toSelect)
      End If
    Else
      If repeatElements Then
        Return CountRepeatedPermutations(Of T)(elements, toSelect)
      Else
        Return CountNonRepeatedPermutations(Of T)(elements, toSelect)
      End If
    End If
  End Function
#End Region

#Region "Combinations (ignore order)"
#Region "Repeating combinations"
  Public Function CountRepeatedCombinations(Of T)(ByVal elements As IEnumerable(Of T)) As ULong
    ' Resolves to the Integer overload, so only the source's Count is used.
    Return CountRepeatedCombinations(elements.Count)
  End Function
  Public Function RepeatedCombinations(Of T)(ByVal elements As IEnumerable(Of T)) As IEnumerable(Of IEnumerable(Of T))
    Return RepeatedCombinations(elements, elements.Count)
  End Function

  Public Function CountRepeatedCombinations(Of T)(ByVal elements As IEnumerable(Of T), ByVal toSelect As Integer) As ULong
    Return CountRepeatedCombinations(elements.Count, toSelect)
  End Function
  Public Function RepeatedCombinations(Of T)(ByVal elements As IEnumerable(Of T), ByVal toSelect As Integer) As IEnumerable(Of IEnumerable(Of T))
    ' Size zero yields exactly one selection, the empty one, which ends the recursion and lets
    ' each caller prefix its element.
    If toSelect = 0 Then Return AsEnumerable(Of IEnumerable(Of T))(AsEnumerable(Of T))

    Return elements.SelectMany(
      Function(element, index)
        ' Skip(index) keeps the current element available, so later picks never come before
        ' earlier ones and each multiset appears once: for [a, b] and 2 this yields aa, ab, bb.
        Return RepeatedCombinations(elements.Skip(index), toSelect - 1) _
          .Select(Function(c) AsEnumerable(element).Concat(c))
      End Function)
  End Function
#End Region

#Region "Non-repeating combinations"
  Public Function CountNonRepeatedCombinations(Of T)(ByVal elements As IEnumerable(Of T)) As ULong
    Return CountNonRepeatedCombinations(elements.Count)
  End Function
  Public Function NonRepeatedCombinations(Of T)(ByVal elements As IEnumerable(Of T)) As IEnumerable(Of IEnumerable(Of T))
    ' All elements, no repeats, order ignored has only one result: the source sequence itself.
    Return AsEnumerable(Of IEnumerable(Of T))(elements)
  End Function

  Public Function CountNonRepeatedCombinations(Of T)(ByVal elements As IEnumerable(Of T), ByVal toSelect As Integer) As ULong
    Return CountNonRepeatedCombinations(elements.Count, toSelect)
  End Function
  Public Function NonRepeatedCombinations(Of T)(ByVal elements As IEnumerable(Of T), ByVal toSelect As Integer) As IEnumerable(Of IEnumerable(Of T))
    If toSelect = 0 Then Return AsEnumerable(Of IEnumerable(Of T))(AsEnumerable(Of T))

    Return elements.SelectMany(
      Function(element, index)
        ' Skip(index + 1) allows only later elements, so each subset appears once in source order;
        ' [a, b, c] with 2 gives ab, ac, bc, and c adds nothing since no element follows it. A
        ' toSelect above the count thus yields no sequences.
        Return NonRepeatedCombinations(elements.Skip(index + 1), toSelect - 1) _
          .Select(Function(c) AsEnumerable(element).Concat(c))
      End Function)
  End Function
#End Region
#End Region

#Region "Permutations (count order)"
#Region "Repeating permutations"
  Public Function CountRepeatedPermutations(Of T)(ByVal elements As IEnumerable(Of T)) As ULong
    Return CountRepeatedPermutations(elements.Count)
  End Function
  Public Function RepeatedPermutations(Of T)(ByVal elements As IEnumerable(Of T)) As IEnumerable(Of IEnumerable(Of T))
    Return RepeatedPermutations(elements, elements.Count)
  End Function

  Public Function CountRepeatedPermutations(Of T)(ByVal elements As IEnumerable(Of T), ByVal toSelect As Integer) As ULong
    Return CountRepeatedPermutations(elements.Count, toSelect)
  End Function
  Public Function RepeatedPermutations(Of T)(ByVal elements As IEnumerable(Of T), ByVal toSelect As Integer) As IEnumerable(Of IEnumerable(Of T))
    If toSelect = 0 Then Return AsEnumerable(Of IEnumerable(Of T))(AsEnumerable(Of T))

    ' Extends every sequence one shorter by appending each element in turn, so [a, b] with 2
    ' yields aa, ab, ba, bb.
    Return RepeatedPermutations(elements, toSelect - 1) _
      .SelectMany(Function(ignore)
                    Return elements
                  End Function,
                  Function(item, element)
                    Return item.Concat(AsEnumerable(element))
                  End Function)
  End Function
#End Region
#Region "Non-repeating permutations"
  Public Function CountNonRepeatedPermutations(Of T)(ByVal elements As IEnumerable(Of T)) As ULong
    Return CountNonRepeatedPermutations(elements.Count)
  End Function
  Public Function NonRepeatedPermutations(Of T)(ByVal elements As IEnumerable(Of T)) As IEnumerable(Of IEnumerable(Of T))
    ' Zero or one element has a single ordering, the source itself; an empty source gives one
    ' empty permutation, matching 0! = 1.
    If elements.Count <= 1 Then Return AsEnumerable(Of IEnumerable(Of T))(elements)

    Return elements.SelectMany(
            Function(item, index)
              ' Removes the chosen item by position, not value, so equal values at different
              ' positions are treated as distinct items; [a, b, c] yields abc, acb, bac, bca, cab,
              ' cba.
              Return NonRepeatedPermutations(elements.Where(
                  Function(whereitem, whereindex)
                    Return whereindex <> index
                  End Function))
            End Function,
            Function(item, permutation)
              Return AsEnumerable(item).Concat(permutation)
            End Function)
  End Function
  Public Function CountNonRepeatedPermutations(Of T)(ByVal elements As IEnumerable(Of T), ByVal toSelect As Integer) As ULong
    Return CountNonRepeatedPermutations(elements.Count, toSelect)
  End Function
  Public Function NonRepeatedPermutations(Of T)(ByVal elements As IEnumerable(Of T), ByVal toSelect As Integer) As IEnumerable(Of IEnumerable(Of T))
    ' Picks each subset of size toSelect, then orders it, so output is grouped by subset: [a, b,
    ' c] with 2 gives ab, ba, ac, ca, bc, cb.
    Return NonRepeatedCombinations(Of T)(elements, toSelect) _
           .SelectMany(Function(item)
                         Return NonRepeatedPermutations(item)
                       End Function)
  End Function
#End Region
#End Region

#Region "Per value permutations (count order)"
  ''' <summary>
  ''' Same recursion as NonRepeatedPermutations, but the remainder drops every element that Equals
  ''' the chosen item, matching by value instead of position; with distinct values both give the
  ''' same sequences.
  ''' </summary>
  Public Function NonRepeatedValuePermutations(Of T)(ByVal elements As IEnumerable(Of T)) As IEnumerable(Of IEnumerable(Of T))
    If elements.Count <= 1 Then Return AsEnumerable(Of IEnumerable(Of T))(elements)

    Return elements.SelectMany(
            Function(item)
              Return NonRepeatedValuePermutations(elements.Where(
                  Function(whereitem)
                    Return Not whereitem.Equals(item)
                  End Function))
            End Function,
            Function(item, permutation)
              Return AsEnumerable(item).Concat(permutation)
            End Function)
  End Function

  Public Function NonRepeatedValuePermutations(Of T)(ByVal elements As IEnumerable(Of T), ByVal toSelect As Integer) As IEnumerable(Of IEnumerable(Of T))
    ' Subsets are chosen by position, then each is ordered by the value-based recursion above.
    Return NonRepeatedCombinations(Of T)(elements, toSelect) _
           .SelectMany(Function(item)
                         Return NonRepeatedValuePermutations(item)
                       End Function)
  End Function
#End Region

End Module
End Namespace
