Imports System.IO
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

Module CommonUtils
    ''' <summary>
    ''' One generator is shared by NextRandom and, through it, by every unseeded random helper
    ''' below. System.Random instance methods are not thread-safe, so callers on several threads
    ''' must synchronise around these helpers.
    ''' </summary>
    Private sharedRandom As New System.Random

    ' kernel32のRtlMoveMemoryの代わり(Monoには無い): 同じ呼び出し形のまま、p1からp0へp2バイトを写す(cpblk)
    Public Delegate Sub MoveMemoryHandler(ByRef p0 As Byte, ByRef p1 As Byte, ByVal p2 As Integer)
    ''' <summary>
    ''' Built once, when the module is first used; each call then runs the emitted method directly.
    ''' Because the arguments are ByRef Byte, passing array elements such as buffer(0) and data(i)
    ''' hands over positions inside those arrays. cpblk does no bounds check, so the count must fit
    ''' in both arrays from those elements onward.
    ''' </summary>
    Public ReadOnly MoveMemory As MoveMemoryHandler = CreateMoveMemory()
    ''' <summary>
    ''' Emits a method taking (destination ref, source ref, count). The three Ldarg ops push them in
    ''' that order, which is the operand order cpblk expects, and Ret ends it. Attaching the method
    ''' to this module's Module gives it that module's access. The delegate signature must match the
    ''' three parameter types given here, or CreateDelegate fails.
    ''' </summary>
    Private Function CreateMoveMemory() As MoveMemoryHandler
        Dim byteRef As Type = GetType(Byte).MakeByRefType()
        Dim dm As New System.Reflection.Emit.DynamicMethod("MoveMemory", Nothing, {byteRef, byteRef, GetType(Integer)}, GetType(CommonUtils).Module)
        Dim il As System.Reflection.Emit.ILGenerator = dm.GetILGenerator()
        For Each op As System.Reflection.Emit.OpCode In {System.Reflection.Emit.OpCodes.Ldarg_0, System.Reflection.Emit.OpCodes.Ldarg_1, System.Reflection.Emit.OpCodes.Ldarg_2, System.Reflection.Emit.OpCodes.Cpblk, System.Reflection.Emit.OpCodes.Ret}
            il.Emit(op)
        Next
        Return CType(dm.CreateDelegate(GetType(MoveMemoryHandler)), MoveMemoryHandler)
    End Function

    ''' <summary>
    ''' Returns a new bitmap with both resolutions set to the fixed value below, so images made here
    ''' share one DPI when other helpers copy resolutions between bitmaps.
    ''' </summary>
    Public Function CreateBitmap(width As Integer, height As Integer) As Bitmap
        Dim bmp As New Bitmap(width, height)
        bmp.SetResolution(96.012F, 96.012F)
        Return bmp
    End Function

    ''' <summary>
    ''' Sorts the list in place with a RowComparer built from the caller's sort state. The ByRef
    ''' parameter is never reassigned, so the same list object is reordered.
    ''' </summary>
    Public Sub SortArrayList(ByRef list As ArrayList, state As ColumnSortState)
        Dim comparer As New RowComparer(state)
        list.Sort(comparer)
    End Sub

    ''' <summary>
    ''' Builds a fresh ColumnSortState for one column. ToggleSortColumn is called once, and a second
    ''' time when descending is True; the comparer follows whatever state those calls leave.
    ''' </summary>
    Public Sub SortArrayListByKey(ByRef list As ArrayList, column As Integer, Optional descending As Boolean = False)
        Dim comparer As RowComparer
        Dim state As New ColumnSortState
        state.ToggleSortColumn(column)
        If descending Then
            state.ToggleSortColumn(column)
        End If
        comparer = New RowComparer(state)
        list.Sort(comparer)
    End Sub

    ''' <summary>
    ''' Produces " index = value" pairs, each preceded by a space. For example, {7, 9} gives " 0 = 7
    ''' 1 = 9", and an empty array yields "".
    ''' </summary>
    Public Function DescribeArray(values As Integer()) As String
        Dim text As String = ""
        Dim first As Integer = 0
        Dim i As Integer
        Dim last As Integer = values.Count - 1
        For i = first To last
            text = text & " " & i & " = " & values(i)
        Next
        Return text
    End Function

    ''' <summary>
    ''' Works in two steps. First, in place on the caller's array, the bytes at startIndex+4 through
    ''' startIndex+7 are reduced by 4, 5, 6 and 7, wrapping below zero modulo 256. Then the
    ''' inclusive range startIndex..endIndex is copied out with MoveMemory. Because data is changed
    ''' in place, calling this twice on one array subtracts twice, and data must reach index
    ''' startIndex+7.
    ''' </summary>
    Public Function ExtractAdjustedBytes(ByRef data As Byte(), startIndex As Integer, endIndex As Integer) As Byte()
        Dim result As Byte()
        Dim length As Integer
        Dim offset As Integer = 4
        Do
            ' Byte minus Integer is evaluated as Integer, so a negative difference is caught here.
            ' For example, byte 2 at offset 4 gives -2 and is stored as 256 - (4 - 2) = 254.
            If (data(startIndex + offset) - offset) < 0 Then
                data(startIndex + offset) = CByte(256 - (offset - data(startIndex + offset)))
            Else
                data(startIndex + offset) = CByte(data(startIndex + offset) - offset)
            End If
            offset += 1
        Loop While offset <= 7
        ' The bounds are inclusive, so startIndex 10 and endIndex 25 copy 16 bytes.
        length = endIndex - startIndex + 1
        Dim buffer(length - 1) As Byte
        ' buffer(0) and data(startIndex) are passed by reference, so MoveMemory copies length
        ' bytes from that source position into the new buffer.
        MoveMemory(buffer(0), data(startIndex), length)
        result = buffer
        Return result
    End Function

    ''' <summary>
    ''' Returns a value in the closed range minValue..maxValue by passing maxValue + 1 as
    ''' Random.Next's exclusive upper bound, so (1, 6) yields 1 to 6. maxValue must be below
    ''' Integer.MaxValue, or the addition overflows.
    ''' </summary>
    Public Function NextRandom(minValue As Integer, maxValue As Integer) As Integer
        Dim value As Integer
        value = sharedRandom.Next(minValue, maxValue + 1)
        Return value
    End Function

    ''' <summary>
    ''' Returns resultCount distinct values from first..last in random order; count 0 means the
    ''' whole range. The order comes from sorting by a fresh Guid per element, so results cannot be
    ''' repeated. count must not exceed last - first + 1, or reading shuffled(i) runs past the end.
    ''' </summary>
    Public Function ShuffledRange(first As Integer, last As Integer, Optional count As Integer = 0) As Integer()
        Dim result As Integer()
        Dim resultCount As Integer
        If count = 0 Then
            resultCount = last - first + 1
        Else
            resultCount = count
        End If
        ' values holds last - first + 1 elements, one per integer in the range, each stored at
        ' index i - first.
        Dim values(last - first) As Integer
        Dim i As Integer
        For i = first To last
            values(i - first) = i
        Next
        Dim shuffled As Integer() = values.OrderBy(Function(v As Integer) Guid.NewGuid).ToArray
        Dim picked(resultCount - 1) As Integer
        For i = 0 To resultCount - 1
            picked(i) = shuffled(i)
        Next
        result = picked
        Return result
    End Function

    ''' <summary>
    ''' The range is inclusive: CreateRange(3, 5) gives {3, 4, 5}, and when last equals first - 1
    ''' the array is empty.
    ''' </summary>
    Public Function CreateRange(first As Integer, last As Integer) As Integer()
        Dim values(last - first) As Integer
        Dim i As Integer
        For i = 0 To values.Length - 1
            values(i) = first + i
        Next
        Return values
    End Function

    ''' <summary>
    ''' A new generator is seeded on each call, so the same seed and bounds always give the same
    ''' value. Bounds are inclusive, as in NextRandom.
    ''' </summary>
    Public Function NextSeededRandom(minValue As Integer, maxValue As Integer, seed As Integer) As Integer
        Dim value As Integer
        Dim generator As New System.Random(seed)
        value = generator.Next(minValue, maxValue + 1)
        Return value
    End Function

    ''' <summary>
    ''' Values may repeat. Every element comes from one generator, so a non-zero seed reproduces the
    ''' whole array. With seed 0 the seed itself is drawn from 1..100 by the shared generator, so
    ''' for given bounds and count, unseeded calls can only produce those 100 sequences.
    ''' </summary>
    Public Function CreateRandomArray(count As Integer, minValue As Integer, maxValue As Integer, Optional seed As Integer = 0) As Integer()
        Dim result As Integer()
        Dim generator As System.Random
        Dim actualSeed As Integer
        Dim values(count - 1) As Integer
        actualSeed = seed
        If seed = 0 Then
            actualSeed = NextRandom(1, 100)
        End If
        generator = New System.Random(actualSeed)
        Dim i As Integer
        For i = 0 To count - 1
            values(i) = generator.Next(minValue, maxValue + 1)
        Next
        result = values
        Return result
    End Function

    ''' <summary>
    ''' Chooses between two cases by whether the range can supply count distinct values. If it can,
    ''' the range is shuffled once and the first count entries are taken, so no value repeats. If
    ''' not, values come from a series of full shuffled passes, so each value appears once per pass
    ''' before any repeats. For example, range 1..3 with count 5 takes all three from one shuffle
    ''' and two more from a second.
    ''' </summary>
    Public Function CreateRandomSample(count As Integer, minValue As Integer, maxValue As Integer, Optional seed As Integer = 0) As Integer()
        Dim result() As Integer
        Dim shuffled() As Integer
        Dim picked() As Integer
        Dim i As Integer
        Dim position As Integer
        If count <= (maxValue - minValue + 1) Then
            ' With seed 0, ShuffleInts uses its Guid ordering, so this branch can be repeated only
            ' with a non-zero seed.
            shuffled = ShuffleInts(CreateRange(minValue, maxValue), seed)
            ReDim picked(count - 1)
            For i = 0 To count - 1
                picked(i) = shuffled(i)
            Next
            result = picked
        Else
            Dim values(count - 1) As Integer
            Dim actualSeed As Integer = seed
            Dim n As Integer
            If seed = 0 Then
                actualSeed = NextRandom(1, 100)
            End If
            ' One seeded generator supplies the seed of every pass, so a non-zero seed repeats the
            ' same sequence of passes.
            Dim generator As New System.Random(actualSeed)
            Dim pool() As Integer
            pool = ShuffleInts(CreateRange(minValue, maxValue), generator.Next)
            position = 0
            For n = 0 To count - 1
                values(n) = pool(position)
                position += 1
                ' When a pass is used up, position restarts at 0 and a fresh permutation of the
                ' range replaces the pool.
                If position = (maxValue - minValue + 1) Then
                    position = 0
                    pool = ShuffleInts(CreateRange(minValue, maxValue), generator.Next)
                End If
            Next
            result = values
        End If
        Return result
    End Function

    ''' <summary>
    ''' With seed 0, one element is chosen by the shared generator. Otherwise a copy is shuffled
    ''' with a seeded Fisher-Yates pass and its first element is returned, so the same seed and
    ''' array always pick the same element. The caller's array is not changed, and it must not be
    ''' empty.
    ''' </summary>
    Public Function PickRandomElement(values As Integer(), Optional seed As Integer = 0) As Integer
        Dim picked As Integer
        If seed = 0 Then
            picked = values(NextRandom(0, values.Count - 1))
        Else
            Dim remaining As Integer
            Dim copy(values.Length - 1) As Integer
            Dim generator As New System.Random(seed)
            remaining = values.Length
            Dim i As Integer
            Dim swapIndex As Integer
            Dim temp As Integer
            For i = 0 To values.Length - 1
                copy(i) = values(i)
            Next
            ' Runs Fisher-Yates from the end: each step swaps position remaining with a random
            ' index in 0..remaining, so every permutation is equally likely for a given generator
            ' stream.
            While remaining > 1
                remaining -= 1
                swapIndex = generator.Next(remaining + 1)
                temp = copy(swapIndex)
                copy(swapIndex) = copy(remaining)
                copy(remaining) = temp
            End While
            picked = copy(0)
        End If
        Return picked
    End Function

    ''' <summary>
    ''' Returns a new array in random order and leaves the input untouched. Seed 0 orders by a fresh
    ''' Guid per element and cannot be repeated. Any other seed drives a Fisher-Yates shuffle, so
    ''' the same seed and input always give the same order; CreateRandomSample relies on this for
    ''' its seeded results.
    ''' </summary>
    Public Function ShuffleInts(values As Integer(), Optional seed As Integer = 0) As Integer()
        Dim shuffled() As Integer
        Dim result() As Integer
        If seed = 0 Then
            shuffled = values.OrderBy(Function(v As Integer) Guid.NewGuid).ToArray
        Else
            Dim generator As New System.Random(seed)
            Dim remaining As Integer = values.Length
            ReDim shuffled(values.Length - 1)
            Dim i As Integer
            For i = 0 To values.Length - 1
                shuffled(i) = values(i)
            Next
            Dim swapIndex As Integer
            Dim temp As Integer
            ' Uses the same swap loop as PickRandomElement: remaining counts down from Length - 1
            ' to 1, and each position is swapped with an index drawn from 0..remaining.
            While remaining > 1
                remaining -= 1
                swapIndex = generator.Next(remaining + 1)
                temp = shuffled(swapIndex)
                shuffled(swapIndex) = shuffled(remaining)
                shuffled(remaining) = temp
            End While
        End If
        result = shuffled
        Return result
    End Function

    ''' <summary>
    ''' String version of ShuffleInts with the same two modes. Seed 0 gives a Guid-based order that
    ''' cannot be repeated; a non-zero seed gives a repeatable Fisher-Yates order. Only references
    ''' move, and the input array keeps its order.
    ''' </summary>
    Public Function ShuffleStrings(values As String(), Optional seed As Integer = 0) As String()
        Dim shuffled() As String
        Dim result() As String
        If seed = 0 Then
            shuffled = values.OrderBy(Function(v As String) Guid.NewGuid).ToArray
        Else
            Dim generator As New System.Random(seed)
            Dim remaining As Integer = values.Length
            ReDim shuffled(values.Length - 1)
            Dim i As Integer
            For i = 0 To values.Length - 1
                shuffled(i) = values(i)
            Next
            Dim swapIndex As Integer
            Dim temp As String
            While remaining > 1
                remaining -= 1
                swapIndex = generator.Next(remaining + 1)
                temp = shuffled(swapIndex)
                shuffled(swapIndex) = shuffled(remaining)
                shuffled(remaining) = temp
            End While
        End If
        result = shuffled
        Return result
    End Function

    ''' <summary>
    ''' With onesCount above 0, returns a length-element array holding onesCount ones and zeros
    ''' elsewhere, at random positions. For example, length 5 and onesCount 2 could give {0, 1, 0,
    ''' 0, 1}; onesCount must not exceed length. With onesCount 0 or less, it returns a random
    ''' permutation of 0..length-1 instead.
    ''' </summary>
    Public Function CreateShuffledMask(length As Integer, onesCount As Integer) As Integer()
        Dim values(length - 1) As Integer
        Dim result() As Integer
        Dim shuffled() As Integer
        Dim i As Integer
        Dim permutation() As Integer
        Dim j As Integer
        Dim k As Integer
        If onesCount > 0 Then
            For i = 0 To onesCount - 1
                values(i) = 1
            Next
            shuffled = values.OrderBy(Function(v As Integer) Guid.NewGuid).ToArray
        Else
            ' Permutation branch: the array is filled with its own indices, reordered by Guid,
            ' then copied element by element into shuffled.
            ReDim shuffled(length - 1)
            For j = 0 To length - 1
                values(j) = j
            Next
            permutation = values.OrderBy(Function(v As Integer) Guid.NewGuid).ToArray
            For k = 0 To length - 1
                shuffled(k) = permutation(k)
            Next
        End If
        result = shuffled
        Return result
    End Function

    ''' <summary>
    ''' Takes percent of value, truncated toward zero, then uses limit as a floor when mode is 0 and
    ''' as a ceiling otherwise. For example, value 250 and percent 10 give 25. With limit 30, mode 0
    ''' returns 30 and any other mode returns 25. With limit 20, mode 0 returns 25 and other modes
    ''' return 20.
    ''' </summary>
    Public Function ComputePercentClamp(value As Integer, percent As Integer, limit As Integer, Optional mode As Integer = 0) As Integer
        Dim result As Integer
        Dim scaled As Integer
        ' value / 100 is floating-point division, so 250 / 100 * 10 is 25.0 before Fix. Fix drops
        ' the fraction, so 33 at 10 percent gives 3.3 and becomes 3.
        scaled = CInt(Fix(value / 100 * percent))
        If mode = 0 Then
            If scaled > limit Then
                result = scaled
            Else
                result = limit
            End If
        Else
            If scaled > limit Then
                result = limit
            Else
                result = scaled
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Drops the final character. "" or Nothing returns String.Empty rather than failing on
    ''' Substring, because VB's &lt;&gt; treats Nothing as empty.
    ''' </summary>
    Public Function TrimLastChar(text As String) As String
        Dim result As String
        result = String.Empty
        If text <> "" Then
            result = text.Substring(0, text.Length - 1)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Appends line on a new line of text; an empty text gives line alone.
    ''' </summary>
    Public Function AppendLine(text As String, line As String) As String
        Dim result As String
        ' VB's = treats Nothing as "", so a Nothing text also returns line alone.
        If text = "" Then
            result = line
        Else
            result = text & vbCrLf & line
        End If
        Return result
    End Function

    ''' <summary>
    ''' Integer division rounded up, for positive operands. For example, 7 and 2 give 7 \ 2 = 3 with
    ''' remainder 1, so 4; 8 and 2 give 4. A divisor of 0 throws DivideByZeroException.
    ''' </summary>
    Public Function CeilingDivide(dividend As Integer, divisor As Integer) As Integer
        Dim quotient As Integer
        quotient = dividend \ divisor
        If dividend Mod divisor <> 0 Then
            quotient = quotient + 1
        End If
        Return quotient
    End Function

    ''' <summary>
    ''' Returns True when no character of first occurs in second; if either string is empty or
    ''' Nothing, it returns True. Characters are compared one at a time with VB's =, which follows
    ''' the project's Option Compare setting. Neither string is changed despite ByRef.
    ''' </summary>
    Public Function HasNoCommonChars(ByRef first As String, ByRef second As String) As Boolean
        Dim noCommon As Boolean = True
        Dim i As Integer
        Dim j As Integer
        If first <> "" Then
            If second <> "" Then
                For i = 0 To first.Length - 1
                    For j = 0 To second.Length - 1
                        If first.Substring(i, 1) = second.Substring(j, 1) Then
                            noCommon = False
                            Exit For
                        End If
                    Next
                    ' Exit For in the inner loop only leaves that loop, so this second check is
                    ' what stops the outer scan after the first match.
                    If noCommon = False Then
                        Exit For
                    End If
                Next
            End If
        End If
        Return noCommon
    End Function

    ''' <summary>
    ''' Returns twice as many bytes as the input. Each input byte at index i becomes the pair (salt,
    ''' (byte + i mod 256 + key byte + salt) mod 256). The salt is fresh from the shared generator,
    ''' so the same input and key encrypt differently on each call; DecryptBytes reverses it with
    ''' the same key. Example: byte 10 at index 0, key byte 5 and salt 250 give a sum of 265, stored
    ''' as the pair (250, 9).
    ''' </summary>
    Public Function EncryptBytes(ByRef data As Byte(), key As String) As Byte()
        Dim keyBytes() As Byte
        Dim result() As Byte
        Dim i As Integer
        Dim sum As Integer
        Dim offset As Integer
        Dim keyLast As Integer
        Dim salt As Integer
        Dim keyIndex As Integer
        ' An empty key is replaced by a fixed built-in byte sequence, the same one DecryptBytes
        ' builds, so the two methods stay symmetric.
        If key = "" Then
            ReDim keyBytes(10)
            keyIndex = 9
            For i = 0 To 9
                keyBytes(i) = CByte(keyIndex)
                keyIndex -= 1
            Next
        Else
            ' A non-empty key is used as its UTF-16 little-endian bytes, two per character, cycled
            ' one key byte per data byte.
            keyBytes = System.Text.Encoding.Unicode.GetBytes(key)
        End If
        keyLast = keyBytes.Length - 1
        ' UBound(data) * 2 + 1 is the last index of a 2n-byte array for n input bytes.
        ReDim result((UBound(data) * 2) + 1)
        keyIndex = 0
        For i = 0 To UBound(data)
            offset = i Mod 256
            salt = NextRandom(0, 255)
            sum = data(i) + offset + keyBytes(keyIndex) + salt
            result(i * 2) = CByte(salt)
            ' Each of the four terms is at most 255, so sum is below 1024, and one of these
            ' branches always reduces it modulo 256.
            If sum < 256 Then
                result((i * 2) + 1) = CByte(sum)
            ElseIf sum < 512 Then
                result((i * 2) + 1) = CByte(sum - 256)
            ElseIf sum < 768 Then
                result((i * 2) + 1) = CByte(sum - 512)
            ElseIf sum < 1024 Then
                result((i * 2) + 1) = CByte(sum - 768)
            End If
            keyIndex += 1
            If keyIndex > keyLast Then
                keyIndex = 0
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Reverses EncryptBytes. The input is read as (salt, value) pairs, and each byte is recovered
    ''' as value - (index mod 256) - key byte - salt, wrapped back into 0..255. For the pair (250,
    ''' 9) with key byte 5 at index 0, this gives 9 - 0 - 5 - 250 = -246, plus 256 = 10. The key
    ''' must be the one used to encrypt, and the key index advances once per pair, in step with
    ''' encryption.
    ''' </summary>
    Public Function DecryptBytes(ByRef data As Byte(), key As String) As Byte()
        Dim keyBytes() As Byte
        Dim result() As Byte
        Dim i As Integer
        Dim value As Integer
        Dim offset As Integer
        Dim keyLast As Integer
        Dim keyIndex As Integer
        If key = "" Then
            ReDim keyBytes(10)
            keyIndex = 9
            For i = 0 To 9
                keyBytes(i) = CByte(keyIndex)
                keyIndex = keyIndex - 1
            Next
        Else
            keyBytes = System.Text.Encoding.Unicode.GetBytes(key)
        End If
        keyLast = keyBytes.Length - 1
        ' For 2n input bytes UBound is 2n - 1, and (2n - 1) \ 2 + 1 gives n output bytes.
        ReDim result(UBound(data) \ 2)
        keyIndex = 0
        For i = 0 To UBound(data) - 1 Step 2
            ' i steps over even indices, so i \ 2 is the original byte index and matches the
            ' offset EncryptBytes used.
            offset = (i \ 2) Mod 256
            value = data(i + 1) - offset - keyBytes(keyIndex) - data(i)
            ' value lies between 0 - 3 * 255 = -765 and 255, so these branches cover every case by
            ' adding a multiple of 256.
            If value >= 0 Then
                result(i \ 2) = CByte(value)
            ElseIf value >= -256 Then
                result(i \ 2) = CByte(value + 256)
            ElseIf value >= -512 Then
                result(i \ 2) = CByte(value + 512)
            ElseIf value >= -768 Then
                result(i \ 2) = CByte(value + 768)
            End If
            keyIndex += 1
            If keyIndex > keyLast Then
                keyIndex = 0
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Bits are numbered from 1: bit 1 tests value 1 and bit 3 tests 4, so IsBitSet(5, 3) is True.
    ''' Only bits 1 to 31 are addressed; any other bit number returns False without testing.
    ''' </summary>
    Public Function IsBitSet(value As Integer, bit As Integer) As Boolean
        Dim isSet As Boolean = False
        If bit > 0 AndAlso bit <= 31 Then
            Dim masked As Integer
            masked = CInt(value And CLng(Math.Pow(2, bit - 1)))
            If masked <> 0 Then
                isSet = True
            End If
        End If
        Return isSet
    End Function

    ''' <summary>
    ''' Sets bit number bit, counting from 1, so SetBit(4, 1) gives 5. A bit number outside 1..31
    ''' returns 0 rather than value.
    ''' </summary>
    Public Function SetBit(value As Integer, bit As Integer) As Integer
        If bit <= 0 Then
            Return 0
        End If
        If bit > 31 Then
            Return 0
        End If
        Dim result As Integer = CInt(value Or CLng(Math.Pow(2, bit - 1)))
        Return result
    End Function

    ''' <summary>
    ''' Clears bit number bit, counting from 1; ClearBit(7, 2) gives 7 And (Integer.MaxValue Xor 2)
    ''' = 5. The mask is built from Integer.MaxValue, so the sign bit is cleared too and a negative
    ''' value comes back non-negative. Out-of-range bit numbers return 0.
    ''' </summary>
    Public Function ClearBit(value As Integer, bit As Integer) As Integer
        If bit <= 0 Then
            Return 0
        End If
        If bit > 31 Then
            Return 0
        End If
        Dim result As Integer = CInt(value And (Integer.MaxValue Xor CLng(Math.Pow(2, bit - 1))))
        Return result
    End Function

    ''' <summary>
    ''' Mixes the extent-sized region of source, starting at position, pixel by pixel with tint, and
    ''' writes the result to target starting at (0, 0). ratio = (100 - strength) / 100 weights the
    ''' source, so strength 25 with source red 200 and tint red 0 gives 200 * 0.75 = 150. Every
    ''' written pixel is opaque, because RGB carries no alpha.
    ''' </summary>
    Public Sub BlendImageWithColor(ByRef source As Image, ByRef target As Bitmap, ByRef position As Point, ByRef extent As Size, ByRef tint As Color, ByRef strength As Integer)
        Dim blended As Color
        Dim sourceRect As Rectangle
        Dim targetRect As Rectangle
        Dim sourceBitmap As Bitmap
        Dim ratio As Single
        sourceRect = New Rectangle(position.X, position.Y, extent.Width, extent.Height)
        targetRect = New Rectangle(0, 0, extent.Width, extent.Height)
        ' The CType cast fails at run time if the Image is not a Bitmap; GetPixel needs the Bitmap
        ' type.
        sourceBitmap = CType(source, Bitmap)
        ratio = CSng((100 - strength) / 100)
        blended = New Color
        Dim x As Integer
        For x = 0 To extent.Width - 1
            Dim y As Integer
            For y = 0 To extent.Height - 1
                ' Each channel is truncated with Fix. For strength in 0..100 the channel stays
                ' within 0..255, and target must be at least extent in size.
                blended = ColorTranslator.FromOle(RGB(CInt(Fix(sourceBitmap.GetPixel(position.X + x, position.Y + y).R * ratio + tint.R * (1 - ratio))), CInt(Fix(sourceBitmap.GetPixel(position.X + x, position.Y + y).G * ratio + tint.G * (1 - ratio))), CInt(Fix(sourceBitmap.GetPixel(position.X + x, position.Y + y).B * ratio + tint.B * (1 - ratio)))))
                target.SetPixel(x, y, blended)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Draws a semi-transparent rectangle of tint over target at position. Strength 0..100 becomes
    ''' an alpha of 0..255, so 50 gives 127 after truncation. A separate overlay bitmap is filled
    ''' with that colour and composed onto target, so the existing pixels show through. Strength
    ''' above 100 gives an alpha over 255, which Color.FromArgb rejects.
    ''' </summary>
    Public Sub OverlayColorRectangle(ByRef target As Bitmap, position As Point, extent As Size, tint As Color, strength As Integer)
        Dim overlay As Bitmap
        Dim overlayColor As Color
        Dim brush As SolidBrush
        Dim alphaValue As Integer
        overlay = New Bitmap(extent.Width, extent.Height)
        ' Mono の New Bitmap は解像度が0のままで、0を渡すと SetResolution が例外になる
        If target.HorizontalResolution > 0 Then overlay.SetResolution(target.HorizontalResolution, target.VerticalResolution)
        alphaValue = CInt(Fix(strength / 100 * 255))
        overlayColor = New Color
        overlayColor = Color.FromArgb(alphaValue, tint.R, tint.G, tint.B)
        brush = New SolidBrush(overlayColor)
        Using overlayGraphics As Graphics = Graphics.FromImage(overlay)
            overlayGraphics.FillRectangle(brush, New Rectangle(0, 0, extent.Width, extent.Height))
        End Using
        brush.Dispose()
        ' DrawImage with a pixel source rectangle scales by the two images' resolutions, which is
        ' why the overlay took target's resolution above.
        Using targetGraphics As Graphics = Graphics.FromImage(target)
            targetGraphics.DrawImage(overlay, position.X, position.Y, New Rectangle(0, 0, overlay.Width, overlay.Height), GraphicsUnit.Pixel)
        End Using
        overlay.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the same tinted overlay as OverlayColorRectangle, but through a Graphics the caller
    ''' owns and must dispose. The overlay bitmap keeps its default resolution here.
    ''' </summary>
    Public Sub OverlayColorOnGraphics(ByRef canvas As Graphics, position As Point, extent As Size, tint As Color, strength As Integer)
        Dim overlay As Bitmap
        Dim overlayColor As Color
        Dim brush As SolidBrush
        Dim alphaValue As Integer
        overlay = New Bitmap(extent.Width, extent.Height)
        alphaValue = CInt(Fix(strength / 100 * 255))
        overlayColor = New Color
        overlayColor = Color.FromArgb(alphaValue, tint.R, tint.G, tint.B)
        brush = New SolidBrush(overlayColor)
        Using overlayGraphics As Graphics = Graphics.FromImage(overlay)
            overlayGraphics.FillRectangle(brush, New Rectangle(0, 0, extent.Width, extent.Height))
        End Using
        brush.Dispose()
        canvas.DrawImage(overlay, position.X, position.Y, New Rectangle(0, 0, overlay.Width, overlay.Height), GraphicsUnit.Pixel)
        overlay.Dispose()
    End Sub

    ''' <summary>
    ''' Copies the extent-sized region of source at position to the top-left of target, then draws a
    ''' tint overlay with alpha from strength on top. For the draw, source's resolution is switched
    ''' to target's and put back at the end, so the copy is pixel for pixel. The source object is
    ''' therefore modified while this runs, and source must be a Bitmap.
    ''' </summary>
    Public Sub BlendImageLegacy(ByRef source As Image, ByRef target As Bitmap, ByRef position As Point, ByRef extent As Size, ByRef tint As Color, ByRef strength As Integer)
        Dim overlay As Bitmap
        Dim brush As SolidBrush
        Dim overlayColor As Color
        Dim savedHorizontal As Single
        Dim savedVertical As Single
        Dim sourceRect As Rectangle
        Dim overlayRect As Rectangle
        Dim sourceBitmap As Bitmap
        sourceRect = New Rectangle(position.X, position.Y, extent.Width, extent.Height)
        overlayRect = New Rectangle(0, 0, extent.Width, extent.Height)
        sourceBitmap = CType(source, Bitmap)
        Dim alphaValue As Integer = CInt(Fix(strength / 100 * 255))
        overlayColor = New Color
        overlay = New Bitmap(extent.Width, extent.Height)
        ' Saved before SetResolution so the source's original resolution can be restored at the
        ' end.
        savedHorizontal = source.HorizontalResolution
        savedVertical = source.VerticalResolution
        If target.HorizontalResolution > 0 Then sourceBitmap.SetResolution(target.HorizontalResolution, target.VerticalResolution)
        overlayColor = Color.FromArgb(alphaValue, tint.R, tint.G, tint.B)
        brush = New SolidBrush(overlayColor)
        Using overlayGraphics As Graphics = Graphics.FromImage(overlay)
            overlayGraphics.FillRectangle(brush, overlayRect)
        End Using
        brush.Dispose()
        Using targetGraphics As Graphics = Graphics.FromImage(target)
            targetGraphics.DrawImage(source, 0, 0, sourceRect, GraphicsUnit.Pixel)
            targetGraphics.DrawImage(overlay, 0, 0, overlayRect, GraphicsUnit.Pixel)
        End Using
        overlay.Dispose()
        ' Restored only when the saved value is positive, since SetResolution rejects 0, as noted
        ' in OverlayColorRectangle.
        If savedHorizontal > 0 Then sourceBitmap.SetResolution(savedHorizontal, savedVertical)
    End Sub

    ''' <summary>
    ''' Produces the same result shape as BlendImageLegacy: the source region copied to target at
    ''' (0, 0), then tint on top at strength percent opacity. On a 32-bit operating system it hands
    ''' off to BlendImageLegacy and returns. Otherwise the overlay is filled with the fully opaque
    ''' tint, and a ColorMatrix scales its alpha during drawing.
    ''' </summary>
    Public Sub BlendImageWithMatrix(ByRef source As Image, ByRef target As Bitmap, ByRef position As Point, ByRef extent As Size, ByRef tint As Color, ByRef strength As Integer)
        If Environment.Is64BitOperatingSystem = False Then
            BlendImageLegacy(source, target, position, extent, tint, strength)
            Exit Sub
        End If
        Dim overlay As Bitmap
        Dim brush As SolidBrush
        Dim matrix As New System.Drawing.Imaging.ColorMatrix
        Dim targetGraphics As Graphics
        Dim overlayGraphics As Graphics
        Dim attributes As System.Drawing.Imaging.ImageAttributes
        Dim sourceCopy As Bitmap
        Dim sourceRect As Rectangle
        Dim overlayRect As Rectangle
        ' Identity matrix except Matrix33, which multiplies alpha by strength / 100, so strength
        ' 40 draws the opaque tint at 40 percent opacity. Matrix44 stays 1 for the homogeneous
        ' row.
        With matrix
            .Matrix00 = 1
            .Matrix11 = 1
            .Matrix22 = 1
            .Matrix33 = CSng(strength / 100)
            .Matrix44 = 1
        End With
        attributes = New System.Drawing.Imaging.ImageAttributes
        attributes.SetColorMatrix(matrix)
        sourceRect = New Rectangle(position.X, position.Y, extent.Width, extent.Height)
        overlayRect = New Rectangle(0, 0, extent.Width, extent.Height)
        overlay = New Bitmap(extent.Width, extent.Height)
        overlayGraphics = Graphics.FromImage(overlay)
        brush = New SolidBrush(tint)
        overlayGraphics.FillRectangle(brush, overlayRect)
        brush.Dispose()
        overlayGraphics.Dispose()
        targetGraphics = Graphics.FromImage(target)
        ' The copy is drawn instead of source itself, so source's resolution is never touched,
        ' unlike in BlendImageLegacy.
        sourceCopy = New Bitmap(source)
        targetGraphics.DrawImage(sourceCopy, 0, 0, sourceRect, GraphicsUnit.Pixel)
        targetGraphics.DrawImage(overlay, overlayRect, 0, 0, extent.Width, extent.Height, GraphicsUnit.Pixel, attributes)
        attributes.Dispose()
        targetGraphics.Dispose()
        overlay.Dispose()
        sourceCopy.Dispose()
    End Sub

    ''' <summary>
    ''' Covers all of target with fillColor at strength percent opacity, using the same
    ''' alpha-scaling ColorMatrix as BlendImageWithMatrix. ColorAdjustType.Bitmap restricts the
    ''' matrix to bitmap drawing.
    ''' </summary>
    Public Sub FillWithAlpha(ByRef target As Bitmap, fillColor As Color, strength As Integer)
        Dim overlay As Bitmap
        Dim brush As SolidBrush
        Dim matrix As New System.Drawing.Imaging.ColorMatrix
        Dim attributes As System.Drawing.Imaging.ImageAttributes
        Dim overlayGraphics As Graphics
        Dim targetGraphics As Graphics
        With matrix
            .Matrix00 = 1
            .Matrix11 = 1
            .Matrix22 = 1
            .Matrix33 = CSng(strength / 100)
            .Matrix44 = 1
        End With
        attributes = New System.Drawing.Imaging.ImageAttributes
        attributes.SetColorMatrix(matrix, System.Drawing.Imaging.ColorMatrixFlag.Default, System.Drawing.Imaging.ColorAdjustType.Bitmap)
        overlay = New Bitmap(target.Width, target.Height)
        brush = New SolidBrush(fillColor)
        overlayGraphics = Graphics.FromImage(overlay)
        overlayGraphics.FillRectangle(brush, New Rectangle(0, 0, overlay.Width, overlay.Height))
        overlayGraphics.Dispose()
        brush.Dispose()
        targetGraphics = Graphics.FromImage(target)
        targetGraphics.DrawImage(overlay, New Rectangle(0, 0, overlay.Width, overlay.Height), 0, 0, overlay.Width, overlay.Height, GraphicsUnit.Pixel, attributes)
        attributes.Dispose()
        targetGraphics.Dispose()
        overlay.Dispose()
    End Sub

    ''' <summary>
    ''' Makes every pixel that matches the top-left pixel's colour fully transparent. The pixels are
    ''' locked, copied to a managed array, edited and copied back. Only blue, green and red are
    ''' compared, so alpha is ignored when matching; matched pixels become all zero, that is,
    ''' transparent black. The bitmap must have at least one pixel.
    ''' </summary>
    Public Sub MakeColorTransparent(ByRef target As Bitmap)
        Dim data As System.Drawing.Imaging.BitmapData
        Dim pixels() As Byte
        Dim height As Integer
        Dim index As Integer
        Dim keyBlue As Byte
        Dim keyGreen As Byte
        Dim keyRed As Byte
        Dim width As Integer
        Dim row As Integer
        width = target.Width
        height = target.Height
        ' Sized at 4 bytes per pixel with no row padding, so the code relies on rows of exactly
        ' width * 4 bytes.
        ReDim pixels(target.Width * target.Height * 4 - 1)
        ' Locking as Format32bppArgb gives this 4-byte layout whatever the bitmap's own pixel
        ' format.
        data = target.LockBits(New Rectangle(0, 0, target.Width, target.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)
        ' A Format32bppArgb pixel is stored in memory as blue, green, red, alpha, so bytes 0..2
        ' hold the key pixel's blue, green and red.
        keyRed = pixels(2)
        keyGreen = pixels(1)
        keyBlue = pixels(0)
        index = 0
        For row = 0 To height - 1
            Dim column As Integer
            For column = 0 To width - 1
                index = ((row * width) + column) * 4
                Try
                    If pixels(index) = keyBlue AndAlso pixels(index + 1) = keyGreen AndAlso pixels(index + 2) = keyRed Then
                        pixels(index + 3) = 0
                        pixels(index) = 0
                        pixels(index + 1) = 0
                        pixels(index + 2) = 0
                    End If
                Catch
                    Exit For
                End Try
            Next
        Next
        Marshal.Copy(pixels, 0, data.Scan0, pixels.Length)
        ' UnlockBits commits the edited buffer to the bitmap, so it must come after the
        ' Marshal.Copy back.
        target.UnlockBits(data)
    End Sub

    ''' <summary>
    ''' Returns a new bitmap holding the width x height region of source at (x, y). Each pixel with
    ''' non-zero alpha is mixed toward tint by the same ratio as BlendImageWithColor; fully
    ''' transparent pixels are copied unchanged. source is only read and is unlocked before the new
    ''' bitmap is built, and the caller owns the result.
    ''' </summary>
    Public Function CropAndTint(ByRef source As Bitmap, x As Integer, y As Integer, width As Integer, height As Integer, tint As Color, strength As Integer) As Bitmap
        Dim cropped As Bitmap
        Dim data As System.Drawing.Imaging.BitmapData
        Dim pixels() As Byte
        Dim result As Bitmap
        Dim index As Integer
        Dim ratio As Single
        ratio = CSng((100 - strength) / 100)
        ReDim pixels(width * height * 4 - 1)
        data = source.LockBits(New Rectangle(x, y, width, height), System.Drawing.Imaging.ImageLockMode.[ReadOnly], System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)
        source.UnlockBits(data)
        index = 0
        Dim row As Integer
        For row = 0 To height - 1
            Dim column As Integer
            For column = 0 To width - 1
                index = row * width * 4 + column * 4
                ' Alpha is at offset 3 within each pixel, and offsets 0, 1 and 2 are blue, green
                ' and red, which is why tint.B is applied first.
                If pixels(index + 3) <> 0 Then
                    pixels(index) = CByte(Fix(pixels(index) * ratio + tint.B * (1 - ratio)))
                    pixels(index + 1) = CByte(Fix(pixels(index + 1) * ratio + tint.G * (1 - ratio)))
                    pixels(index + 2) = CByte(Fix(pixels(index + 2) * ratio + tint.R * (1 - ratio)))
                End If
            Next
        Next
        cropped = New Bitmap(width, height)
        ' The new bitmap is locked WriteOnly, and the tinted bytes replace its contents.
        data = cropped.LockBits(New Rectangle(0, 0, width, height), System.Drawing.Imaging.ImageLockMode.WriteOnly, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Marshal.Copy(pixels, 0, data.Scan0, pixels.Length)
        cropped.UnlockBits(data)
        result = cropped
        Return result
    End Function

    ''' <summary>
    ''' Draws a horizontal gauge as two lines at y: backPen across the full width, then barPen from
    ''' x for value / maximum of width. For example, value 30, maximum 120 and width 200 give 50.
    ''' The bar is capped at width, and value 0 or below draws no bar. maximum must be positive, or
    ''' the division gives infinity and CInt throws.
    ''' </summary>
    Public Sub DrawProgressBar(ByRef canvas As Graphics, x As Integer, y As Integer, width As Integer, value As Integer, maximum As Integer, backPen As Pen, barPen As Pen)
        canvas.DrawLine(backPen, x, y, x + width, y)
        If value > 0 Then
            Dim filled As Integer
            filled = CInt(Fix(value / maximum * width))
            If filled > width Then
                filled = width
            End If
            canvas.DrawLine(barPen, x, y, x + filled, y)
        End If
    End Sub

    ''' <summary>
    ''' Draws a rectangle outline with a pen thickness wide, starting at (0, 0), with the width and
    ''' height passed to DrawRectangle reduced by thickness. Thickness 0 draws nothing and creates
    ''' no pen.
    ''' </summary>
    Public Sub DrawBorder(ByRef canvas As Graphics, width As Integer, height As Integer, thickness As Integer, borderColor As Color)
        Dim borderPen As Pen
        If thickness = 0 Then
            Exit Sub
        End If
        borderPen = New Pen(borderColor, CSng(thickness))
        canvas.DrawRectangle(borderPen, 0, 0, width - thickness, height - thickness)
        borderPen.Dispose()
    End Sub

    ''' <summary>
    ''' Rectangle overload: applies the same reduction by thickness, offset to the top-left corner
    ''' of bounds.
    ''' </summary>
    Public Sub DrawBorder(ByRef canvas As Graphics, bounds As Rectangle, thickness As Integer, borderColor As Color)
        Dim borderPen As Pen
        If thickness = 0 Then
            Exit Sub
        End If
        borderPen = New Pen(borderColor, CSng(thickness))
        canvas.DrawRectangle(borderPen, bounds.Left, bounds.Top, bounds.Width - thickness, bounds.Height - thickness)
        borderPen.Dispose()
    End Sub

    ''' <summary>
    ''' Corner overload: the size is bottomRight minus topLeft, with no reduction by thickness.
    ''' </summary>
    Public Sub DrawBorder(ByRef canvas As Graphics, topLeft As Point, bottomRight As Point, thickness As Integer, borderColor As Color)
        Dim borderPen As Pen
        If thickness = 0 Then
            Exit Sub
        End If
        borderPen = New Pen(borderColor, CSng(thickness))
        canvas.DrawRectangle(borderPen, topLeft.X, topLeft.Y, bottomRight.X - topLeft.X, bottomRight.Y - topLeft.Y)
        borderPen.Dispose()
    End Sub

    ''' <summary>
    ''' Position-and-size overload: extent is passed unchanged, without the thickness reduction the
    ''' first two overloads apply.
    ''' </summary>
    Public Sub DrawBorder(ByRef canvas As Graphics, position As Point, extent As Size, thickness As Integer, borderColor As Color)
        Dim borderPen As Pen
        If thickness = 0 Then
            Exit Sub
        End If
        borderPen = New Pen(borderColor, CSng(thickness))
        canvas.DrawRectangle(borderPen, position.X, position.Y, extent.Width, extent.Height)
        borderPen.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the same reduced outline as DrawBorder, through a Graphics created on target and
    ''' disposed here.
    ''' </summary>
    Public Sub DrawBitmapBorder(ByRef target As Bitmap, position As Point, extent As Size, borderColor As Color, thickness As Integer)
        Dim borderPen As Pen
        If thickness = 0 Then
            Exit Sub
        End If
        borderPen = New Pen(borderColor, CSng(thickness))
        Using targetGraphics As Graphics = Graphics.FromImage(target)
            targetGraphics.DrawRectangle(borderPen, position.X, position.Y, extent.Width - thickness, extent.Height - thickness)
        End Using
        borderPen.Dispose()
    End Sub

    ''' <summary>
    ''' Paints every pixel of target with fillColor. The colour's alpha is used as given, so a
    ''' colour that is not opaque blends over the existing pixels.
    ''' </summary>
    Public Sub FillBitmap(ByRef target As Bitmap, fillColor As Color)
        Dim brush As SolidBrush
        Using targetGraphics As Graphics = Graphics.FromImage(target)
            brush = New SolidBrush(fillColor)
            targetGraphics.FillRectangle(brush, New Rectangle(0, 0, target.Width, target.Height))
            brush.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Returns a screenshot of the area the control covers on screen, so anything overlapping it on
    ''' screen is captured too. Bounds is relative to the parent, so it is converted with the
    ''' parent's RectangleToScreen; without a parent, as for a top-level form, Bounds is already in
    ''' screen coordinates. The caller owns and must dispose the result.
    ''' </summary>
    Public Function CaptureControl(ByRef control As Control) As Bitmap
        Dim captureGraphics As Graphics
        Dim capture As Bitmap
        Dim screenRect As Rectangle
        If control.Parent IsNot Nothing Then
            screenRect = control.Parent.RectangleToScreen(control.Bounds)
        Else
            screenRect = control.Bounds
        End If
        capture = New Bitmap(screenRect.Width, screenRect.Height)
        captureGraphics = Graphics.FromImage(capture)
        captureGraphics.CopyFromScreen(screenRect.X, screenRect.Y, 0, 0, screenRect.Size, CopyPixelOperation.SourceCopy)
        captureGraphics.Dispose()
        Return capture
    End Function

    ''' <summary>
    ''' Draws text as a GraphicsPath, filled with fillColor and then outlined with a 1-pixel
    ''' outlineColor pen; drawing the outline after the fill keeps it on top. The font family is
    ''' fixed by name, style 0 is regular, and fontSize is the em size in the canvas's world units.
    ''' The text stays on one line and is not clipped to bounds. The FontFamily constructor throws
    ''' if that family is not installed.
    ''' </summary>
    Public Sub DrawOutlinedText(ByRef canvas As Graphics, text As String, fontSize As Integer, bounds As RectangleF, ByRef fillColor As Color, ByRef outlineColor As Color, Optional alignment As StringAlignment = StringAlignment.[Near], Optional lineAlignment As StringAlignment = StringAlignment.Center)
        Dim fillBrush As SolidBrush
        Dim family As FontFamily
        Dim path As Drawing2D.GraphicsPath
        Dim outlinePen As Pen
        Dim textFormat As New StringFormat
        textFormat.Alignment = alignment
        textFormat.LineAlignment = lineAlignment
        textFormat.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
        'フォントファミリーを作る
        family = New FontFamily("MS UI Gothic")
        'パスの作成
        path = New Drawing2D.GraphicsPath
        path.AddString(text, family, 0, fontSize, bounds, textFormat)
        'パスの塗りつぶし
        fillBrush = New SolidBrush(fillColor)
        canvas.FillPath(fillBrush, path)
        outlinePen = New Pen(outlineColor, 1)
        canvas.DrawPath(outlinePen, path)
        family.Dispose()
        textFormat.Dispose()
        path.Dispose()
        fillBrush.Dispose()
        outlinePen.Dispose()
    End Sub

    ''' <summary>
    ''' Draws text in bounds with the given alignments. By default it wraps inside bounds; with
    ''' noWrap it stays on one line and may run past bounds unclipped. The brush and format are
    ''' created and disposed on each call.
    ''' </summary>
    Public Sub DrawText(ByRef canvas As Graphics, ByRef text As String, ByRef font As Font, bounds As RectangleF, ByRef textColor As Color, Optional alignment As StringAlignment = StringAlignment.[Near], Optional lineAlignment As StringAlignment = StringAlignment.Center, Optional noWrap As Boolean = False)
        Dim brush As SolidBrush
        Dim textFormat As StringFormat
        ' .NET Framework の DrawString は空の文字列なら何も描かずに戻る(フォントを見る前に)。Mono は先にフォントを見るので、ここで同じにする
        If String.IsNullOrEmpty(text) Then Exit Sub
        brush = New SolidBrush(textColor)
        textFormat = New StringFormat
        textFormat.Alignment = alignment
        textFormat.LineAlignment = lineAlignment
        If noWrap = True Then
            textFormat.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
        End If
        canvas.DrawString(text, font, brush, bounds, textFormat)
        brush.Dispose()
        textFormat.Dispose()
    End Sub

    ''' <summary>
    ''' Splits text into a Collection of FieldDescriptor parts in document order. Plain text runs
    ''' carry only Label; each recognised tag carries its name in Kind, its attributes in Data and
    ''' its enclosed text in Label. A first pass finds the tags, and a second pass walks the text
    ''' again to insert the plain runs between them. Nested tags are not parsed, and text with no
    ''' tag comes back as one plain part.
    ''' </summary>
    Public Function ParseHtmlTags(text As String) As Collection
        Dim tags As New Collection
        Dim searching As Boolean
        Dim parts As New Collection
        Dim position As Integer = 0
        Dim tagStart As Integer
        searching = True
        Dim tagEnd As Integer
        Dim tagText As String
        Dim attributes As String
        Dim selfClosing As FieldDescriptor
        Dim content As String
        Dim tagAttributes As String
        Dim closeIndex As Integer
        Dim inner As String
        Dim element As FieldDescriptor
        Dim tag As FieldDescriptor
        Dim leading As String
        Dim leadingPart As FieldDescriptor
        Dim trailing As String
        Dim trailingPart As FieldDescriptor
        Dim wholePart As FieldDescriptor
        ' First pass: position moves past each recognised tag, and a "<" without a later ">" ends
        ' the scan.
        Do
            If text.IndexOf("<", position) >= 0 Then
                tagStart = text.IndexOf("<", position)
                tagEnd = text.IndexOf(">", tagStart)
                If tagEnd >= 0 Then
                    tagText = text.Substring(tagStart + 1, tagEnd - tagStart - 1)
                    ' A tag ending in "/" is self-closing. For example, "<img src=a/>" gives Kind
                    ' "img", Data "src=a" and an empty Label; the -2 in the length drops the
                    ' trailing "/".
                    If tagText.EndsWith("/") Then
                        'タグの名前と属性を抽出
                        attributes = ""
                        If tagText.IndexOf(" ", 0) >= 0 Then
                            attributes = tagText.Substring(tagText.IndexOf(" ") + 1, tagText.Count - tagText.IndexOf(" ") - 2)
                            tagText = tagText.Substring(0, tagText.IndexOf(" "))
                        End If
                        content = ""
                        selfClosing = New FieldDescriptor
                        With selfClosing
                            .Kind = tagText
                            .Data = attributes
                            .Label = content
                        End With
                        tags.Add(selfClosing)
                        position = tagEnd + 1
                    Else
                        tagAttributes = ""
                        ' For the tag text "b x=1", Data becomes "x=1" and Kind becomes "b".
                        If tagText.IndexOf(" ", 0) >= 0 Then
                            tagAttributes = tagText.Substring(tagText.IndexOf(" ") + 1, tagText.Count - tagText.IndexOf(" ") - 1)
                            tagText = tagText.Substring(0, tagText.IndexOf(" "))
                        End If
                        inner = ""
                        ' Looks for the exact close tag "</name>" after the opening tag. An
                        ' opening tag without one is skipped, and its text ends up inside a plain
                        ' run in the second pass.
                        closeIndex = text.IndexOf("</" + tagText + ">", tagEnd)
                        If closeIndex >= 0 Then
                            'マークアップの最後のキャラクターが発見された場合
                            'マークアップの値
                            inner = text.Substring(tagEnd + 1, closeIndex - tagEnd - 1)
                            ' closeIndex + 1 points inside the close tag, so the next "<" search
                            ' starts past it, and any tags within the enclosed text are never
                            ' looked at.
                            position = closeIndex + 1
                            element = New FieldDescriptor
                            With element
                                .Kind = tagText
                                .Data = tagAttributes
                                .Label = inner
                            End With
                            tags.Add(element)
                        Else
                            position = tagEnd + 1
                        End If
                    End If
                Else
                    searching = False
                End If
            Else
                searching = False
            End If
        Loop While searching = True
        ' Second pass, traced for "a<b x=1>c</b>d". "<b" is found at 1, beyond position 0, so "a"
        ' becomes a plain part. The character before the tag's ">" is not "/", so position moves
        ' to the "</b" at 9, plus 1 + 3, giving 13. After the tag is added, the text from 13, "d",
        ' becomes the trailing plain part.
        If tags.Count > 0 Then
            position = 0
            For Each tag In tags
                With tag
                    ' The test is strictly greater, so a tag starting exactly at position produces
                    ' no empty plain part.
                    If text.IndexOf("<" + .Kind, position) > position Then
                        leading = text.Substring(position, text.IndexOf("<" + .Kind, position) - position)
                        leadingPart = New FieldDescriptor
                        leadingPart.Label = leading
                        parts.Add(leadingPart)
                    End If
                    If text.Chars(text.IndexOf(">", text.IndexOf("<" + .Kind, position)) - 1) <> "/"c Then
                        ' Kind.Count + 3 skips "</", the name and ">", landing just past the close
                        ' tag.
                        position = text.IndexOf("</" + .Kind, position) + .Kind.Count + 3
                    Else
                        ' A self-closing tag ends at the next "/>", so position lands just after
                        ' it.
                        position = text.IndexOf("/>", position) + 2
                    End If
                    parts.Add(tag)
                End With
            Next
            If position < text.Count Then
                trailing = text.Substring(position, text.Count - position)
                trailingPart = New FieldDescriptor
                trailingPart.Label = trailing
                parts.Add(trailingPart)
            End If
        Else
            wholePart = New FieldDescriptor
            With wholePart
                .Label = text
            End With
            parts.Add(wholePart)
        End If
        Return parts
    End Function

    ''' <summary>
    ''' Draws text line by line, rendering "&lt;color=#code&gt;...&lt;/color&gt;" spans in the
    ''' colour parsed from code and everything else in textColor. Lines are split on CRLF, and line
    ''' n is placed at y = originY + n * (font.Height + 2). Within a line, segments are drawn left
    ''' to right, and x advances by each segment's measured width plus 1. Colour tags are not
    ''' nested.
    ''' </summary>
    Public Sub DrawColoredText(ByRef canvas As Graphics, ByRef text As String, ByRef font As Font, textColor As Color, Optional originX As Integer = 2, Optional originY As Integer = 2)
        ' CRLF is first replaced by a single NUL character so Split can break on one character.
        Dim lines() As String = text.Replace(vbCrLf, vbNullChar).Split(vbNullChar)
        Dim segmentStart As Integer
        Dim tagStart As Integer
        Dim area As RectangleF = New RectangleF
        Dim openTag As String = "<color=#"
        Dim closeTag As String = "</color>"
        Dim lineIndex As Integer
        Dim tagEnd As Integer
        Dim colorCode As String
        Dim closeStart As Integer
        Dim segment As String
        Dim segmentColor As Color
        Dim plainLine As String
        segmentStart = 0
        tagStart = 0
        Dim measureFormat As New StringFormat
        measureFormat.Alignment = StringAlignment.[Near]
        measureFormat.LineAlignment = StringAlignment.Center
        For lineIndex = 0 To UBound(lines)
            area.Location = New PointF(originX, originY + 2 * lineIndex + lineIndex * font.Height)
            segmentStart = 0
            tagStart = 0
            tagStart = lines(lineIndex).IndexOf(openTag)
            If tagStart >= 0 Then
                'タグマーク
                Do While tagStart >= 0
                    ' colorCode is the text between "#" and the next ">", for example "ff0000" for
                    ' "<color=#ff0000>". FromHtml later receives it with the "#" restored.
                    tagEnd = lines(lineIndex).IndexOf(">", tagStart)
                    colorCode = ""
                    If tagEnd >= 0 Then
                        colorCode = lines(lineIndex).Substring(tagStart + openTag.Length, tagEnd - (tagStart + openTag.Length))
                    End If
                    closeStart = lines(lineIndex).IndexOf(closeTag, tagStart)
                    ' Plain text between the end of the previous span, or the line start, and this
                    ' tag is drawn first in textColor.
                    If segmentStart < tagStart Then
                        'タグマークの外側
                        segment = lines(lineIndex).Substring(segmentStart, tagStart - segmentStart)
                        ' The layout box is the measured size, with a 1000-pixel width limit,
                        ' widened by 2 pixels before DrawText lays the segment out.
                        area.Size = New SizeF(canvas.MeasureString(segment, font, 1000, measureFormat))
                        area.Size = New Size(CInt(area.Size.Width + 2), CInt(area.Size.Height))
                        DrawText(canvas, segment, font, area, textColor, , , False)
                        ' The next segment starts at the width given by MeasureTextWidth, which
                        ' measures only the characters, plus 1 pixel.
                        area.Location = New PointF(area.Left + MeasureTextWidth(canvas, font, segment) + 1, area.Top)
                    End If
                    'ここに文字列描写
                    If tagEnd >= closeStart OrElse closeStart >= lines(lineIndex).Length Then
                        Exit Do
                    End If
                    'タグマークの内側
                    segment = lines(lineIndex).Substring(tagEnd + 1, closeStart - tagEnd - 1)
                    segmentColor = System.Drawing.ColorTranslator.FromHtml("#" + colorCode)
                    area.Size = New SizeF(canvas.MeasureString(segment, font, 1000, measureFormat))
                    area.Size = New Size(CInt(area.Size.Width + 2), CInt(area.Size.Height))
                    DrawText(canvas, segment, font, area, segmentColor, , , False)
                    area.Location = New PointF(area.Left + MeasureTextWidth(canvas, font, segment) + 1, area.Top)
                    ' Drawing moves on to the next opening tag after this span, and segmentStart
                    ' moves past "</color>".
                    tagStart = lines(lineIndex).IndexOf(openTag, closeStart)
                    segmentStart = closeStart + closeTag.Length
                    ' Once no further tag follows, the rest of the line after the last span is
                    ' drawn in textColor; tagStart is -1, so the loop then ends.
                    If tagStart = -1 AndAlso segmentStart < lines(lineIndex).Length Then
                        'タグマークの外側
                        segment = lines(lineIndex).Substring(segmentStart, lines(lineIndex).Length - segmentStart)
                        area.Size = New SizeF(canvas.MeasureString(segment, font, 1000, measureFormat))
                        area.Size = New Size(CInt(area.Size.Width + 2), CInt(area.Size.Height))
                        DrawText(canvas, segment, font, area, textColor, , , False)
                        area.Location = New PointF(area.Left + MeasureTextWidth(canvas, font, segment) + 1, area.Top)
                    End If
                Loop
            Else
                'タグマークでない場合
                plainLine = lines(lineIndex)
                ' A line without tags is drawn in one piece. An empty line draws nothing, since
                ' DrawText returns on empty text, but it still takes its line slot.
                area.Size = New SizeF(canvas.MeasureString(plainLine, font, 1000, measureFormat))
                area.Size = New Size(CInt(area.Size.Width + 1), CInt(area.Size.Height))
                DrawText(canvas, plainLine, font, area, textColor, , , False)
            End If
        Next
        measureFormat.Dispose()
    End Sub

    ''' <summary>
    ''' Decodes image bytes in any format GDI+ reads into a bitmap that does not depend on the
    ''' stream. A Bitmap loaded from a stream needs that stream for its whole lifetime, so it is
    ''' copied into a new Bitmap before the stream is closed. The copy is then given the loaded
    ''' image's resolution, so the DPI carries over. Invalid data makes the Bitmap constructor throw
    ''' ArgumentException.
    ''' </summary>
    Public Function BitmapFromBytes(ByRef data As Byte()) As Bitmap
        Dim bmp As Bitmap
        Dim stream As New IO.MemoryStream(data)
        Using loaded As New Bitmap(stream)
            bmp = New Bitmap(loaded)
            bmp.SetResolution(loaded.HorizontalResolution, loaded.VerticalResolution)
        End Using
        stream.Close()
        stream.Dispose()
        Return bmp
    End Function

    ''' <summary>
    ''' Returns the width of text as GDI+ measures one character range covering all of it, which
    ''' leaves out the extra padding MeasureString adds. The layout is a 500 x 100 box, so text
    ''' wider than 500 units wraps, and the width reported is that of the wrapped block.
    ''' </summary>
    Public Function MeasureTextWidth(ByRef canvas As Graphics, ByRef font As Font, ByVal text As String) As Single
        Dim width As Single
        Dim layout As RectangleF
        Dim bounds As RectangleF
        Dim measureFormat As StringFormat
        Dim regions As Region()
        Dim ranges(0) As Drawing.CharacterRange
        ranges(0) = New Drawing.CharacterRange(0, text.Length)
        measureFormat = New StringFormat()
        measureFormat.SetMeasurableCharacterRanges(ranges)
        layout = New RectangleF(0, 0, 500, 100)
        regions = canvas.MeasureCharacterRanges(text, font, layout, measureFormat)
        bounds = regions(0).GetBounds(canvas)
        width = bounds.Width
        ' Every Region from MeasureCharacterRanges is disposed; only the first is read, because a
        ' single range was set.
        For Each textRegion As Region In regions
            textRegion.Dispose()
        Next
        measureFormat.Dispose()
        Return width
    End Function

    ''' <summary>
    ''' Formats "h:m:s" as hours and minutes with fixed Japanese unit labels; the seconds part is
    ''' ignored. With padMinutes, a single-digit minute gets a leading zero, so "1:5:00" gives hours
    ''' 1 and minutes "05". Text that does not split into exactly three parts returns a fixed
    ''' Japanese message instead.
    ''' </summary>
    Public Function FormatHoursMinutes(text As String, Optional padMinutes As Boolean = True) As String
        Dim formatted As String, source As String = text
        Dim parts As String()
        parts = source.Split(":"c)
        If UBound(parts) = 2 Then
            If padMinutes = False Then
                formatted = parts(0) + "時間" + parts(1) + "分"
            Else
                If parts(1).Length = 1 Then
                    formatted = parts(0) + "時間0" + parts(1) + "分"
                Else
                    formatted = parts(0) + "時間" + parts(1) + "分"
                End If
            End If
        Else
            formatted = "無効なデータ"
        End If
        Return formatted
    End Function

    ''' <summary>
    ''' Returns the 32-byte SHA-256 digest of the file's whole contents, read through a read-only
    ''' FileStream. The stream and hasher are released in Finally even if hashing fails. The file is
    ''' opened before the Try, so a missing file throws before there is anything to close.
    ''' </summary>
    Public Function ComputeFileHash(path As String) As Byte()
        Dim stream As FileStream, hash As Byte()
        stream = New FileStream(path, FileMode.Open, FileAccess.Read)
        Dim hasher As SHA256CryptoServiceProvider, result() As Byte
        hasher = New SHA256CryptoServiceProvider
        Try
            hash = hasher.ComputeHash(stream)
        Finally
            stream.Close()
            hasher.Dispose()
        End Try
        result = hash
        Return result
    End Function

    ''' <summary>
    ''' Joins each item's GetValue result with separator between items and none at the end, so three
    ''' items with ";" give "a;b;c". An empty array gives "".
    ''' </summary>
    Public Function JoinItems(items As ProtectedLong(), Optional separator As String = ";") As String
        Dim result As String
        result = ""
        Dim i As Integer
        For i = 0 To items.Count - 1
            result &= items(i).GetValue
            If i < items.Count - 1 Then
                result &= separator
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' StackFrame(1) is the frame of the method that called TraceCaller.
    ''' </summary>
    Public Sub TraceCaller(Optional message As String = "", Optional category As String = "", Optional detail As String = "")
        Dim caller As New StackFrame(1)
        If message <> "" Then
        End If
        If category <> "" Then
        End If
        If detail <> "" Then
        End If
    End Sub

End Module
