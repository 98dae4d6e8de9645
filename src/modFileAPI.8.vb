' Helpers that treat bits as ordered sequences where bit 0 is the most significant bit of the
' first byte, plus a case-aware substring counter. The BitArray routines and both classes share
' that order when they pack bits into bytes, unpack bytes into bits or render "0"/"1" text, so
' their outputs can be mixed. BitBoolArray keeps one Boolean per bit in an array larger than its
' logical Length and grows it by doubling. BitByteArray8 packs eight bits per byte and keeps one
' byte in a cache that GetBit and SetBit use. The cache is written back only when another byte is
' touched or when Append(BitByteArray8) or ToByteArray flush it.
Imports AFPExplorer.modCommonCode
Imports System.Text
Imports System.IO
Imports System.IO.Compression
Imports AFPExplorer.clsMarkedObjStorage
Imports System.Runtime.Serialization
Partial Module modFileAPI


#Region "[ BitArray Helper Functions ]"
    ''' <summary>
    ''' When bits is Nothing it becomes a new BitArray built from bitsToAdd. Otherwise the length
    ''' grows first and each added bit is set after the old end. Example: 3 bits plus 2 gives Length
    ''' 5, with the new bits at 3 and 4.
    ''' </summary>
    Public Sub BitArray_Append(ByRef bits As BitArray, ByRef bitsToAdd As BitArray)
        If IsNothing(bits) Then
            bits = New BitArray(bitsToAdd)
        Else
            Dim oldLen As Integer = bits.Length
            Dim addLen As Integer = bitsToAdd.Length
            ' Raising a BitArray's Length adds False bits at the end, so every new slot exists
            ' before the loop sets it.
            bits.Length = oldLen + addLen
            For i = 0 To addLen - 1
                bits.Set(CInt(oldLen + i), bitsToAdd(i))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Packs the first numBits bits into bytes, first bit in the high position. A numBits below 1
    ''' means all bits. Example: 10 bits gives arrLen 1, and 1.25 &gt; 1 raises it to 2. The second
    ''' byte holds bits 8 and 9 in its top two positions, and its other bits stay zero.
    ''' </summary>
    Public Sub BitArray_ConvertToByteArray(ByVal bits As BitArray, numBits As Integer, ByRef retBytes As Byte())
        If numBits < 1 Then numBits = bits.Length
        Dim curBit As Integer = 0

        Dim arrLen As Integer = numBits \ 8
        Dim exactByteCount As Double = numBits / 8
        If exactByteCount > arrLen Then arrLen += 1 'If NumBits lenGth Is Not evenly divisible by 8, add 1 To the byte lenGth
        ReDim retBytes(arrLen - 1)

        Dim idx As Integer, val As Integer
        Dim curArrayPos As Integer = 0
        For i = 0 To arrLen - 1
            val = 0
            For n = 0 To 7
                ' The last byte stops early when numBits runs out, so its low bits are left at
                ' zero.
                If (n + curArrayPos) < numBits Then
                    If bits.Get(n + curArrayPos) = True Then
                        ' Bit n of a group adds 2^(7-n). Example: bits 1,0,1 give 128 + 32 = 160.
                        val += CInt(2 ^ (7 - n))
                    End If
                Else
                    Exit For
                End If
            Next
            retBytes(i) = CByte(val)
            curArrayPos += 8
        Next
    End Sub
    ''' <summary>
    ''' Returns "" for Nothing. By default it reads from startIdx through inpBitsLen - 1. Any
    ''' numBitsToRead of 0 or more moves the end to startIdx + numBitsToRead - 1. Example: startIdx
    ''' 2 with numBitsToRead 3 renders indexes 2 to 4.
    ''' </summary>
    Public Function BitArray_ConvertToString(ByVal bits As BitArray, inpBitsLen As Integer,
                                             Optional startIdx As Integer = 0,
                                             Optional numBitsToRead As Integer = -1) As String
        If IsNothing(bits) Then Return ""
        Dim bitStr As New StringBuilder
        Dim endIdx As Integer = inpBitsLen - 1
        If numBitsToRead > -1 Then endIdx = startIdx + numBitsToRead - 1
        For idx As Integer = startIdx To endIdx
            If bits(idx) = True Then bitStr.Append("1") Else bitStr.Append("0")
        Next
        Return bitStr.ToString
    End Function
#End Region

#Region "[ String Helper Functions ]"
    ''' <summary>
    ''' InStr is 1-based and returns 0 when there is no match. Each search starts one character
    ''' after the previous match's start, so overlapping matches count: "aa" is found in "aaa"
    ''' twice. The default Text comparison ignores case.
    ''' </summary>
    Public Function String_CountOccurrences(inpString As String, findString As String, Optional compMethod As CompareMethod = CompareMethod.Text) As Integer
        Dim cnt As Integer = 0
        Dim idx As Integer = 0
        Do
            idx = InStr(idx + 1, inpString, findString, compMethod)
            If idx = 0 Then Exit Do
            cnt += 1
        Loop
        Return cnt
    End Function
#End Region

#Region "[ FileAPI callback struct needed by the IMDB database class ]"
    Private Structure FileAPI_MemFile
        Public fileBytes As Byte()
        Public fileName As String
        Public filePos As Long
        Public fileLength As Long
        Public fileActiveFlag As Integer
        Public fileWindowOffset As Long
    End Structure

    Public Structure StreamFilterTaskResult
        Public compressedBytes() As Byte
        Public compressedByteCount As Integer
        Public compressedSuccess As Boolean
    End Structure

#End Region

End Module

Friend Class modFileAPIException
    Inherits Exception

    Public Sub New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, inner As Exception)
        MyBase.New(message, inner)
    End Sub

    ' This constructor is needed for serialization.
    Public Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

''' <summary>
''' Bits live in prvBools with index equal to bit position. Only the first prvLength_Bits entries
''' are content. The rest is spare capacity, which SetBit and GetBit can still reach because they
''' check only the array bounds.
''' </summary>
Friend Class BitBoolArray
    ''' <summary>
    ''' Optimized "array of bits" type object. Given that the Framework BitArray and BitVector32 objects
    ''' are terribly inefficient, this class ONLY (!!!) provides the following:
    ''' (1) Resizable array
    ''' (2) Look ahead/forward of bit arrays (bit match/finds)
    ''' (3) Relatively high speed in bit manipulation
    ''' </summary>
    Private BitBoolArray_2powers() As Byte = {1, 2, 4, 8, 16, 32, 64, 128}
    ''' <summary>
    ''' Logical bit count; prvBools.Length is the capacity and is usually larger.
    ''' </summary>
    Private prvLength_Bits As Integer = 0

    Private prvBools(0) As Boolean

    ''' <summary>
    ''' Appends that pass capacity ReDim to about twice the needed length, so repeated appends
    ''' rarely reallocate. Example: reaching 10 bits gives ReDim Preserve(20), which is 21 entries.
    ''' </summary>
    Private Const arrayGrowthMultiplier As Integer = 2

    Private Const char0 As Char = "0"c
    Private Const char1 As Char = "1"c

#Region "[ Machine Independent Byte to UInt Library ]"
    'NOTE: All coversions assume STREAM of bytes (BIG ENDIAN) and will be converted to the approrpriate ENDIAN format for the machine
    Public Sub New(Optional initialLength As Integer = 0)
        ' With the default 0 this is ReDim prvBools(-1), an empty array. initialLength only
        ' reserves capacity, and Length stays 0.
        ReDim prvBools(initialLength - 1)
        prvLength_Bits = 0
    End Sub
    Public Sub New(ByRef boolArray() As Boolean, Optional inpStartIdx As Integer = 0, Optional numBools As Integer = -1)
        ' A count of -1 takes the whole source length as the count, whatever inpStartIdx is.
        If numBools = -1 Then numBools = boolArray.Length
        ReDim prvBools(numBools - 1)
        Array.Copy(boolArray, inpStartIdx, prvBools, 0, numBools)
        prvLength_Bits = numBools
    End Sub
    Public Sub New(ByRef inpImageBytes() As Byte, imgWidth As Integer, imgStrideBytesABS As Integer)
        ' Works on a copy, so whatever ArrayB_RemoveImageRowPadding does to the ByRef buffer never
        ' reaches the caller's array. The result is then appended as 8 bits per byte.
        Dim tmpBytes(inpImageBytes.Length - 1) As Byte
        Array.Copy(inpImageBytes, tmpBytes, inpImageBytes.Length)
        ArrayB_RemoveImageRowPadding(tmpBytes, 1, imgWidth, imgStrideBytesABS)
        prvLength_Bits = 0
        Me.Append(tmpBytes, 0, tmpBytes.Length)
    End Sub
#End Region

    Public Sub SetBit(bitIdx As Integer, bitValue As Boolean)
        prvBools(bitIdx) = bitValue
    End Sub
    Public Function GetBit(bitIdx As Integer) As Boolean
        Return prvBools(bitIdx)
    End Function
    ''' <summary>
    ''' Reuses retBits only when its length already equals numBitsToGet; otherwise it reallocates.
    ''' </summary>
    Public Sub GetBits(bitIdx As Integer, numBitsToGet As Integer, ByRef retBits() As Boolean)
        If Not retBits.Length = numBitsToGet Then ReDim retBits(numBitsToGet - 1)
        Array.Copy(prvBools, bitIdx, retBits, 0, retBits.Length)
    End Sub
    Public Sub GetBits(bitIdx As Integer, numBitsToGet As Integer, ByRef retBitBoolArray As BitBoolArray)
        Dim retBits(numBitsToGet - 1) As Boolean
        Array.Copy(prvBools, bitIdx, retBits, 0, retBits.Length)
        ' The result owns a fresh copy whose Length equals numBitsToGet.
        retBitBoolArray = New BitBoolArray(retBits)
    End Sub
    Public Sub GetBits(bitIdx As Integer, numBitsToGet As Integer, ByRef retBitStr As String)
        Dim strBits As New System.Text.StringBuilder
        For i As Integer = bitIdx To bitIdx + numBitsToGet - 1
            If prvBools(i) = True Then strBits.Append(BitBoolArray.char1) Else strBits.Append(BitBoolArray.char0)
        Next
        retBitStr = strBits.ToString
    End Sub
    Public Sub GetBits(bitIdx As Integer, numBitsToGet As Integer, ByRef retChars() As Char)
        ReDim retChars(numBitsToGet - 1)
        For i As Integer = 0 To numBitsToGet - 1
            If prvBools(bitIdx + i) = True Then retChars(i) = BitBoolArray.char1 Else retChars(i) = BitBoolArray.char0
        Next
    End Sub
    ''' <summary>
    ''' Flips bits in place without touching Length. Example: bitIdx 4 with count 3 flips bits 4, 5
    ''' and 6.
    ''' </summary>
    Public Sub InvertBits(ByVal bitIdx As Integer, ByVal numBitsToInvert As Integer)
        For i As Integer = bitIdx To bitIdx + numBitsToInvert - 1
            prvBools(i) = Not prvBools(i)
        Next
    End Sub

    Public Property Length As Integer
        Get
            Return prvLength_Bits
        End Get
        Set(value As Integer)
            ' Growing within capacity clears the old tail, because bits left beyond a shrunk
            ' Length still hold values. Example: Length 5, capacity 16, set 8 calls
            ' SetRangeToFalse(5, 4), which clears 5 to 8. Shrinking changes only the count.
            If value > prvLength_Bits Then
                If value < prvBools.Length Then
                    SetRangeToFalse(prvLength_Bits, value - prvLength_Bits + 1)
                Else
                    ' Beyond capacity the array doubles the request. Example: value 20 gives 40
                    ' entries, and the new entries start False.
                    Dim newArrLen As Integer = value * BitBoolArray.arrayGrowthMultiplier
                    ReDim Preserve prvBools(newArrLen - 1)
                End If
            End If
            prvLength_Bits = value
        End Set
    End Property

    Public Sub Append(ByVal bitsToAdd As BitBoolArray, Optional bitStartIdx As Integer = 0, Optional numBitsToAdd As Integer = -1)
        ' The default count is the source Length minus the start index, and the source's array is
        ' read directly.
        If numBitsToAdd = -1 Then numBitsToAdd = bitsToAdd.Length - bitStartIdx
        Me.Append(bitsToAdd.prvBools, bitStartIdx, numBitsToAdd)
    End Sub
    Public Sub Append(ByVal boolsToAdd As Boolean(), Optional bitStartIdx As Integer = 0, Optional numBitsToAdd As Integer = -1)
        If numBitsToAdd = -1 Then numBitsToAdd = boolsToAdd.Length - bitStartIdx
        Dim newLength As Integer = prvLength_Bits + numBitsToAdd
        ' ReDim to newLength * 2 gives newLength * 2 + 1 entries. Example: from Length 0 and
        ' capacity 1, appending 5 bits gives 11 entries.
        If prvBools.Length < newLength Then ReDim Preserve prvBools((newLength * BitBoolArray.arrayGrowthMultiplier))
        ' New bits go right after the current Length, which may overwrite stale values left from
        ' an earlier shrink.
        Array.Copy(boolsToAdd, bitStartIdx, prvBools, prvLength_Bits, numBitsToAdd)
        prvLength_Bits = newLength
    End Sub
    Public Sub Append(ByVal strBitsToAdd As String, Optional bitStartIdx As Integer = 0, Optional numBitsToAdd As Integer = -1)
        If numBitsToAdd = -1 Then numBitsToAdd = strBitsToAdd.Length - bitStartIdx
        Dim newLength As Integer = prvLength_Bits + numBitsToAdd
        If prvBools.Length < newLength Then ReDim Preserve prvBools((newLength * BitBoolArray.arrayGrowthMultiplier))
        For i As Integer = 0 To numBitsToAdd - 1
            ' Only '1' gives True; every other character, not just '0', gives False.
            prvBools(prvLength_Bits + i) = (strBitsToAdd(bitStartIdx + i) = BitBoolArray.char1)
        Next
        prvLength_Bits = newLength
    End Sub
    ''' <summary>
    ''' Each byte yields 8 bits, tested from mask 128 down to mask 1. Example: &amp;HA0 (160)
    ''' appends 1,0,1,0,0,0,0,0.
    ''' </summary>
    Public Sub Append(ByRef byteArray() As Byte, Optional byteStartIdx As Integer = 0, Optional numBytesToAdd As Integer = -1)
        If numBytesToAdd = -1 Then numBytesToAdd = byteArray.Length - byteStartIdx
        Dim bitsToAdd As Integer = numBytesToAdd * 8
        Dim bitStartIdx As Integer = prvLength_Bits
        Dim newLength As Integer = prvLength_Bits + bitsToAdd
        If prvBools.Length < newLength Then ReDim Preserve prvBools((newLength * BitBoolArray.arrayGrowthMultiplier))
        Dim r As Integer
        Dim j As Integer
        Dim boolIdx As Integer = bitStartIdx
        For i As Integer = byteStartIdx To byteStartIdx + numBytesToAdd - 1
            For j = 7 To 0 Step -1
                If (byteArray(i) And BitBoolArray_2powers(j)) = BitBoolArray_2powers(j) Then
                    prvBools(boolIdx) = True
                Else
                    prvBools(boolIdx) = False
                End If
                boolIdx += 1
            Next
        Next
        prvLength_Bits = newLength
    End Sub
    ''' <summary>
    ''' Drops back to a single-entry array, so later appends reallocate again.
    ''' </summary>
    Public Sub Clear()
        ReDim prvBools(0)
        prvLength_Bits = 0
    End Sub
    Public Sub SetRangeToFalse(ByVal startIdx As Integer, ByVal clearLen As Integer)
        ' Array.Clear sets the range to False; Length is left as it was.
        Array.Clear(prvBools, startIdx, clearLen)
    End Sub
    ''' <summary>
    ''' True only when every one of compareLen positions matches. A compareLen of 0 returns True.
    ''' </summary>
    Public Function CompareSection(ByVal startPos As Integer, ByVal bits2() As Boolean, bits2startIdx As Integer, ByVal compareLen As Integer) As Boolean
        For i As Integer = 0 To compareLen - 1
            If Not prvBools(startPos + i) = bits2(bits2startIdx + i) Then
                Return False
            End If
        Next
        Return True
    End Function
    Public Function CompareSection(ByVal startPos As Integer, ByVal bits2 As BitBoolArray, bits2startIdx As Integer, ByVal compareLen As Integer) As Boolean
        For i As Integer = 0 To compareLen - 1
            If Not prvBools(startPos + i) = bits2.prvBools(bits2startIdx + i) Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' A set bit must face '1' and a clear bit must face '0'; any other character returns False.
    ''' </summary>
    Public Function CompareSection(ByVal startPos As Integer, ByVal bits2 As String, bits2startIdx As Integer, ByVal compareLen As Integer) As Boolean
        For i As Integer = 0 To compareLen - 1
            If prvBools(startPos + i) = True Then
                If Not bits2(bits2startIdx + i) = BitBoolArray.char1 Then Return False
            Else
                If Not bits2(bits2startIdx + i) = BitBoolArray.char0 Then Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Returns the first index from startPos up to Length - 1 that holds valToFind, or -1. A
    ''' negative startPos is clamped to 0. With findTransition the previous bit must differ, and
    ''' index 0 counts as following a False. Example: bits 1,1,0,1 from startPos 1, looking for
    ''' True, skip index 1 and return 3.
    ''' </summary>
    Public Function FindValue(ByVal startPos As Integer, ByVal valToFind As Boolean, Optional findTransition As Boolean = False) As Integer
        If startPos < 0 Then startPos = 0
        Dim lastBitIdx As Integer = prvLength_Bits
        Dim lastVal As Boolean = False
        For i As Integer = startPos To lastBitIdx - 1
            If prvBools(i) = valToFind Then
                If findTransition = False Then Return i
                'If findTransition = True then Return the first bit pos of the value
                If i > 0 Then lastVal = prvBools(i - 1) Else lastVal = False
                If lastVal <> valToFind Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function
    Public Sub SetBits(ByRef bitsToAdd As BitBoolArray, outStartIdx As Integer, Optional numBitsToWrite As Integer = -1)
        ' A count below 1 writes the whole source Length, read from source index 0.
        If numBitsToWrite < 1 Then
            numBitsToWrite = bitsToAdd.Length
        End If
        ' Length is raised only when the write passes capacity. A write inside capacity but past
        ' Length leaves Length unchanged.
        If prvBools.Length < outStartIdx + numBitsToWrite Then
            Me.Length = outStartIdx + numBitsToWrite
        End If
        For i As Integer = 0 To numBitsToWrite - 1
            prvBools(outStartIdx + i) = bitsToAdd.prvBools(i)
        Next
    End Sub
    Public Sub SetBits(ByRef bitsToAdd As Boolean(), outStartIdx As Integer, Optional numBitsToWrite As Integer = -1)
        If numBitsToWrite < 1 Then
            numBitsToWrite = bitsToAdd.Length
        End If
        If prvBools.Length < outStartIdx + numBitsToWrite Then
            Me.Length = outStartIdx + numBitsToWrite
        End If
        For i As Integer = 0 To numBitsToWrite - 1
            prvBools(outStartIdx + i) = bitsToAdd(i)
        Next
    End Sub
    Public Sub SetBits(ByVal bitsToAdd As String, outStartIdx As Integer, Optional numBitsToWrite As Integer = -1)
        If numBitsToWrite < 1 Then
            numBitsToWrite = bitsToAdd.Length
        End If
        If prvBools.Length < outStartIdx + numBitsToWrite Then
            Me.Length = outStartIdx + numBitsToWrite
        End If
        For i As Integer = 0 To numBitsToWrite - 1
            ' Characters other than '1' store False.
            prvBools(outStartIdx + i) = (bitsToAdd(i) = BitBoolArray.char1)
        Next
    End Sub
    Public Function ToBitString(Optional startIdx As Integer = 0, Optional numBitsToRead As Integer = -1) As String
        If IsNothing(prvBools) Then Return ""
        Dim bitStr As New StringBuilder
        Dim endIdx As Integer = prvLength_Bits - 1
        ' Any numBitsToRead of 0 or more overrides the default end of Length - 1.
        If numBitsToRead > -1 Then endIdx = startIdx + numBitsToRead - 1
        For idx As Integer = startIdx To endIdx
            If prvBools(idx) = True Then bitStr.Append(BitBoolArray.char1) Else bitStr.Append(BitBoolArray.char0)
        Next
        Return bitStr.ToString
    End Function
    Public Function ToBitArray() As BitArray
        ' Built from the whole backing array, so the result's length is the capacity, not Length.
        Return New BitArray(prvBools)
    End Function
    Public Function ToBoolArray() As Boolean()
        ' Copies only the first Length entries; Length 0 gives an empty array.
        Dim retBools(prvLength_Bits - 1) As Boolean
        Array.Copy(prvBools, 0, retBools, 0, retBools.Length)
        Return retBools
    End Function
    ''' <summary>
    ''' Uses the same packing as BitArray_ConvertToByteArray. Example: bits 1,1,0 give one byte, 128
    ''' Or 64 = 192.
    ''' </summary>
    Public Sub ToByteArray(ByVal numBits As Integer, ByRef retBytes() As Byte)
        If numBits < 1 Then
            numBits = prvLength_Bits
        End If
        Dim curBit As Integer = 0

        Dim arrLen As Integer = numBits \ 8
        Dim exactByteCount As Double = numBits / 8
        If exactByteCount > arrLen Then arrLen += 1 'If NumBits lenGth Is Not evenly divisible by 8, add 1 To the byte lenGth
        ReDim retBytes(arrLen - 1)

        Dim idx As Integer, val As Byte
        Dim curArrayPos As Integer = 0
        For i = 0 To arrLen - 1
            val = 0
            For n = 0 To 7
                If (n + curArrayPos) < numBits Then
                    If prvBools(n + curArrayPos) = True Then
                        val = CType((val Or BitBoolArray_2powers(7 - n)), Byte)
                    End If
                Else
                    Exit For
                End If
            Next
            retBytes(i) = val
            curArrayPos += 8
        Next
    End Sub
End Class

' ### DEPRECATED, BitArray Class has been deemed unacceptably slow just recently ... ###

''' <summary>
''' Optimized "array of bits" type object. Given that the Framework BitVector32 object
''' is terribly inefficient, this class provides the following:
''' (1) Resizable array
''' (2) Look ahead/forward of bit arrays (bit match/finds)
''' (3) Relatively high speed in bit manipulation
''' </summary>
Friend Class BitByteArray8
    ''' <summary>
    ''' Forward and backward single-bit masks; Append starts each source byte at
    ''' BitByteArray_2powersBkwd(0), which is 128.
    ''' </summary>
    Private BitByteArray_2powers() As Byte = {1, 2, 4, 8, 16, 32, 64, 128}
    Private BitByteArray_2powersBkwd() As Byte = {128, 64, 32, 16, 8, 4, 2, 1}
    Private BitLongArray_2powers() As Long

    Private prvLength_Bits As Integer = 0
    Private Const prvBitsPerArrayEntry As Integer = 8
    Private Const prvBitsPerArrayEntry_minus1 As Integer = prvBitsPerArrayEntry - 1

    ''' <summary>
    ''' Bit i lives in byte i \ 8 under mask 128 &gt;&gt; (i Mod 8). The byte held in the cache can
    ''' be newer than its copy here.
    ''' </summary>
    Public prvBytes(0) As Byte

    Private Const arrayGrowthMultiplier As Integer = 2

    Private Const char0 As Char = "0"c
    Private Const char1 As Char = "1"c

    ''' <summary>
    ''' Cache of one byte: the value, its index in prvBytes, and the first and last bit indexes it
    ''' covers. An index of -1 means nothing is cached yet.
    ''' </summary>
    Private prvCachedNumericVal As Byte = 0
    Private prvCachedNumericIdx As Integer = -1
    Private prvCachedFirstBitIdx As Integer = -1
    Private prvCachedLastBitIdx As Integer = -1

#Region "[ Machine Independent Byte to UInt Library ]"
    'NOTE: All coversions assume STREAM of bytes (BIG ENDIAN) and will be converted To the appropriate ENDIAN format for the machine
    Public Sub New(Optional initialLength As Integer = 0)

        Dim initialArrayLen As Integer = (initialLength + 8) \ 8
        ' Reserves initialLength bytes; Length still starts at 0.
        ReDim prvBytes(initialLength - 1)
        prvLength_Bits = 0

        ReDim BitLongArray_2powers(63)
        For i = 0 To BitLongArray_2powers.Length - 1
            BitLongArray_2powers(i) = CLng(2 ^ i)
        Next

    End Sub
#End Region

    ''' <summary>
    ''' For a bit in the cached byte, only the cached copy changes. Otherwise the byte is changed in
    ''' prvBytes, the old cache is written back, and this byte becomes the cache. Clearing uses Xor
    ''' only when the bit is set, which has the same effect as And Not mask. Example: bitIdx 13 is
    ''' byte 1 with mask 4, and the cache then covers bits 8 to 15.
    ''' </summary>
    Public Sub SetBit(bitIdx As Integer, bitValue As Boolean)
        Dim arrayIdx As Integer
        Dim idxInByte As Integer
        Dim bitInByteMask As Byte
        Dim retByte As Byte

        ' Before the first access both bounds are -1, so every non-negative index takes the
        ' uncached branch.
        If bitIdx >= prvCachedFirstBitIdx AndAlso Not bitIdx > prvCachedLastBitIdx Then
            'bit is already in the cache (from a previous operation)
            GetMask(bitIdx, 0, bitInByteMask)
            If bitValue = True Then
                prvCachedNumericVal = prvCachedNumericVal Or bitInByteMask
            Else
                If (prvCachedNumericVal And bitInByteMask) = bitInByteMask Then
                    prvCachedNumericVal = prvCachedNumericVal Xor bitInByteMask
                Else
                    'No change
                End If
            End If
        Else
            'Bit is not yet in the cache (needs to be operated on immediately)
            GetByteAndIndexAndMask(bitIdx, arrayIdx, idxInByte, bitInByteMask)
            retByte = prvBytes(arrayIdx)

            If bitValue = True Then
                retByte = retByte Or bitInByteMask
                prvBytes(arrayIdx) = retByte
            Else
                If (retByte And bitInByteMask) = bitInByteMask Then
                    retByte = retByte Xor bitInByteMask
                    prvBytes(arrayIdx) = retByte
                Else
                    'No change
                End If
            End If

            'Update the cache (after making the requested change)
            If prvCachedNumericIdx >= 0 Then prvBytes(prvCachedNumericIdx) = prvCachedNumericVal 'Write back to memory before updating
            ' This runs after the old byte is written back; overwriting these fields first would
            ' drop edits held only in the cache.
            prvCachedNumericVal = retByte
            prvCachedNumericIdx = arrayIdx
            prvCachedFirstBitIdx = arrayIdx * prvBitsPerArrayEntry
            prvCachedLastBitIdx = prvCachedFirstBitIdx + prvBitsPerArrayEntry_minus1
        End If

    End Sub
    ''' <summary>
    ''' Both sides are read through GetBit, so comparing moves each array's cache.
    ''' </summary>
    Public Function CompareSection(ByVal bits1startPos As Integer, ByVal bits2 As BitByteArray8, bits2startPos As Integer, ByVal compareLen As Integer) As Boolean
        For i As Integer = 0 To compareLen - 1
            If GetBit(bits1startPos + i) = bits2.GetBit(bits2startPos + i) Then
                'OK
            Else
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' The string length sets the span. A '1' needs a set bit, and any other character needs a
    ''' clear bit. An empty string returns True.
    ''' </summary>
    Public Function CompareToString(ByVal bitsStartPos As Integer, ByVal compareToStr As String) As Boolean
        Dim strLen As Integer = Len(compareToStr)
        Dim val As Boolean
        For i As Integer = 0 To strLen - 1
            val = GetBit(bitsStartPos + i)
            If compareToStr(i) = "1"c Then
                If Not val = True Then Return False
            Else
                If Not val = False Then Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' lastVal starts False and follows each bit examined, so the bit before startPos is ignored.
    ''' Example: bits 1,1 searched from 1 with findTransition return 1.
    ''' </summary>
    Public Function FindValue(ByVal startPos As Integer, ByVal valToFind As Boolean, Optional findTransition As Boolean = False) As Integer
        If startPos < 0 Then startPos = 0
        Dim lastBitIdx As Integer = prvLength_Bits
        Dim lastVal As Boolean = False
        Dim curVal As Boolean
        For i As Integer = startPos To lastBitIdx - 1
            curVal = GetBit(i)
            If curVal = valToFind Then
                If findTransition = False Then Return i
                'If findTransition = True Then Return the first bit pos of the value
                If lastVal <> valToFind Then
                    Return i
                End If
            End If
            lastVal = curVal
        Next
        Return -1
    End Function
    Public Function GetBit(bitIdx As Integer) As Boolean
        Dim arrayIdx As Integer
        Dim idxInByte As Integer
        Dim bitMask As Byte
        Dim retByte As Byte

        ' A read from another byte also moves the cache and writes the old cached byte back.
        If bitIdx >= prvCachedFirstBitIdx AndAlso Not bitIdx > prvCachedLastBitIdx Then
            'bit is already in the cache (from a previous operation)
            GetMask(bitIdx, 0, bitMask)
            If (prvCachedNumericVal And (bitMask)) = bitMask Then
                Return True
            Else
                Return False
            End If
        Else
            'Bit is not yet in the cache (Update the cache with the requested byte)
            GetByteAndIndexAndMask(bitIdx, arrayIdx, idxInByte, bitMask)
            retByte = prvBytes(arrayIdx)

            'Update the cache
            If prvCachedNumericIdx >= 0 Then prvBytes(prvCachedNumericIdx) = prvCachedNumericVal 'Write back to memory before updating
            prvCachedNumericVal = retByte
            prvCachedNumericIdx = arrayIdx
            prvCachedFirstBitIdx = arrayIdx * prvBitsPerArrayEntry
            prvCachedLastBitIdx = prvCachedFirstBitIdx + prvBitsPerArrayEntry_minus1
            Return (retByte And bitMask) = bitMask

        End If

    End Function

    ''' <summary>
    ''' Example: bit 19 gives byte 2, position 3, mask 16. retIdxInByte is never assigned.
    ''' </summary>
    Private Sub GetByteAndIndexAndMask(ByVal inpBitIdx As Integer,
                                       ByRef retByteIdx As Integer,
                                       ByRef retIdxInByte As Integer,
                                       ByRef retBitMask As Byte)
        Dim bitInByte As Integer = inpBitIdx Mod prvBitsPerArrayEntry
        retByteIdx = (inpBitIdx - bitInByte) \ prvBitsPerArrayEntry
        GetMask(bitInByte, retBitMask)
    End Sub
    ''' <summary>
    ''' Reduces the index mod 8 before the mask lookup; retIdxInByte is never assigned.
    ''' </summary>
    Private Sub GetMask(ByVal inpBitIdx As Integer, ByRef retIdxInByte As Integer, ByRef retBitMask As Byte)
        Dim IdxBit As Integer
        IdxBit = inpBitIdx Mod prvBitsPerArrayEntry
        GetMask(IdxBit, retBitMask)
    End Sub
    ''' <summary>
    ''' Positions 0 to 7 map to masks 128 to 1, first bit high. Other values leave retBitMask
    ''' unchanged.
    ''' </summary>
    Public Sub GetMask(ByVal ByteIdxMod8 As Integer, ByRef retBitMask As Byte)
        Select Case ByteIdxMod8
            Case 0
                retBitMask = 128
            Case 1
                retBitMask = 64
            Case 2
                retBitMask = 32
            Case 3
                retBitMask = 16
            Case 4
                retBitMask = 8
            Case 5
                retBitMask = 4
            Case 6
                retBitMask = 2
            Case 7
                retBitMask = 1
        End Select
    End Sub

    Public Property Length As Integer
        Get
            Return prvLength_Bits
        End Get
        Set(value As Integer)
            ' The array grows only when value exceeds Length and (value + 8) \ 8 exceeds the byte
            ' count. That size has a spare byte whenever value is a multiple of 8. Example: 16
            ' gives 3 bytes, and 20 also gives 3. Shrinking changes only the count.
            If Not (value <= prvLength_Bits OrElse (value + 8) \ 8 <= prvBytes.Length) Then
                'Set value to length AND grow array (if needed)
                Dim requiredByteArrayLen As Integer = (value + 8) \ 8
                ReDim Preserve prvBytes(requiredByteArrayLen - 1)
            End If
            prvLength_Bits = value
        End Set
    End Property

    Public Sub Append(ByVal bitsToAdd As BitByteArray8, Optional bitStartIdx As Integer = 0, Optional numBitsToAdd As Integer = -1)
        If numBitsToAdd = -1 Then numBitsToAdd = bitsToAdd.Length - bitStartIdx
        ' The source's cached byte is flushed first, since the next call reads its prvBytes
        ' directly.
        If bitsToAdd.prvCachedNumericIdx >= 0 Then bitsToAdd.prvBytes(bitsToAdd.prvCachedNumericIdx) = bitsToAdd.prvCachedNumericVal
        Me.Append(bitsToAdd.prvBytes, bitStartIdx, numBitsToAdd)
    End Sub
    ''' <summary>
    ''' Reads bits first-bit-high from bitStartIdx, moving the mask right and stepping to the next
    ''' byte when it shifts to 0. Example: bitStartIdx 6 starts at byte 0 with mask 2, then mask 1,
    ''' then mask 128 of byte 1.
    ''' </summary>
    Public Sub Append(ByVal bytesToAdd As Byte(), Optional bitStartIdx As Integer = 0, Optional numBitsToAdd As Integer = -1)
        If numBitsToAdd = -1 Then numBitsToAdd = bytesToAdd.Length * 8 - bitStartIdx
        Dim i As Integer
        Dim initMask As Byte = BitByteArray_2powersBkwd(0)
        Dim byteIdx As Integer, idxInByte As Integer
        Dim bitMask As Byte

        GetByteAndIndexAndMask(bitStartIdx, byteIdx, idxInByte, bitMask)

        Dim val As Boolean
        Dim srcByte As Byte

        Dim destIdx As Integer = Me.Length
        ' Length grows before the loop so every SetBit target has backing bytes.
        Me.Length = Me.Length + numBitsToAdd
        For i = 0 To numBitsToAdd - 1
            srcByte = bytesToAdd(byteIdx)
            val = (srcByte And bitMask) = bitMask
            Me.SetBit(destIdx + i, val)
            bitMask >>= 1
            If bitMask = 0 Then 'Overflow
                bitMask = initMask
                byteIdx += 1
            End If
            bitStartIdx += 1
        Next

    End Sub
    Public Sub Append(ByVal strBitsToAdd As String, Optional bitStartIdx As Integer = 0, Optional numBitsToAdd As Integer = -1)
        ' numBitsToAdd only sets how far Length grows. The loop writes every character, with '1'
        ' as set and others as clear.
        If numBitsToAdd = -1 Then numBitsToAdd = strBitsToAdd.Length
        Dim startIdx As Integer = Me.Length
        'Increasse length (value single bit available for edit)
        Me.Length = Me.Length + numBitsToAdd
        For i As Integer = 0 To strBitsToAdd.Length - 1
            Me.SetBit(startIdx + i, strBitsToAdd(i) = "1"c)
        Next
    End Sub
    Public Sub Append(ByRef bitsToAdd As Boolean(), Optional bitStartIdx As Integer = 0, Optional numBitsToAdd As Integer = -1)
        ' numBitsToAdd only sets how far Length grows; the loop writes every element of bitsToAdd.
        If numBitsToAdd = -1 Then numBitsToAdd = bitsToAdd.Length
        Dim startIdx As Integer = Me.Length
        'Increasse length (value single bit available for edit)
        Me.Length = Me.Length + numBitsToAdd
        For i As Integer = 0 To bitsToAdd.Length - 1
            Me.SetBit(startIdx + i, bitsToAdd(i))
        Next
    End Sub
    Public Sub GetBits(ByVal startIdx As Integer, ByVal numBitsToRead As Integer, ByRef retBits As Boolean())
        ' Returns an empty array when Length is below 1; otherwise every bit is read through
        ' GetBit.
        If IsNothing(prvBytes) OrElse prvLength_Bits < 1 Then
            retBits = {}
        Else
            Dim ToIdx As Integer = startIdx + numBitsToRead - 1
            ReDim retBits(numBitsToRead - 1)
            For i As Integer = 0 To numBitsToRead - 1
                retBits(i) = Me.GetBit(startIdx + i)
            Next
        End If
    End Sub
    Public Sub GetBits(ByVal startIdx As Integer, ByVal numBitsToRead As Integer, ByRef retBits As String)
        If IsNothing(prvBytes) OrElse prvLength_Bits < 1 Then
            retBits = ""
        Else
            Dim strBits As New System.Text.StringBuilder

            ' A numBitsToRead of -1 reaches the StringBuilder overload's read-to-end default.
            Me.GetBits(startIdx, numBitsToRead, strBits)

            retBits = strBits.ToString
        End If
    End Sub
    Public Sub GetBits(ByVal startIdx As Integer, ByVal numBitsToRead As Integer, ByRef retBits As System.Text.StringBuilder)
        retBits = New System.Text.StringBuilder

        ' The builder is always replaced, and it stays empty when there are no bits. A negative
        ' numBitsToRead reads through Length - 1.
        If IsNothing(prvBytes) OrElse prvLength_Bits < 1 Then Exit Sub
        Dim ToIdx As Integer = prvLength_Bits - 1
        If numBitsToRead > -1 Then ToIdx = startIdx + numBitsToRead - 1

        For i As Integer = startIdx To ToIdx
            If Me.GetBit(i) = True Then retBits.Append("1"c) Else retBits.Append("0"c)
        Next
    End Sub
    Public Function ToByteArray() As Byte()
        'Add cache update
        If prvCachedNumericIdx >= 0 Then prvBytes(prvCachedNumericIdx) = prvCachedNumericVal

        ' The size rounds Length up to whole bytes. Example: 13 bits gives 1.625 > 1, so arrLen
        ' becomes 2.
        Dim exactByteCount As Double = prvLength_Bits / 8
        Dim arrLen As Integer = prvLength_Bits \ 8
        If exactByteCount > arrLen Then arrLen += 1 'If NumBits lenGth Is Not evenly divisible by 8, add 1 To the byte lenGth
        Dim retBytes(arrLen - 1) As Byte
        Return retBytes

    End Function
    ''' <summary>
    ''' Returns the internal array, which can be longer than numBytesUsed (Length rounded up to
    ''' bytes). The cached byte is not flushed here, so edits still held in the cache are not in the
    ''' returned array.
    ''' </summary>
    Public Function GetInternalNumericArray(ByRef numBytesUsed As Integer) As Byte()
        Dim exactByteCount As Double = prvLength_Bits / 8
        Dim arrLen As Integer = prvLength_Bits \ 8
        If exactByteCount > arrLen Then arrLen += 1 'If NumBits lenGth Is Not evenly divisible by 8, add 1 To the byte lenGth
        numBytesUsed = arrLen
        Return prvBytes
    End Function

End Class
