''' <summary>
''' Converts between numbers and raw bytes in a caller's buffer, and reads or changes single bits of
''' integers. The Get methods copy bytes into a scratch array and put them in the machine's byte
''' order before decoding with BitConverter. Optional flags swap the two 16-bit words and the two
''' bytes inside each word, so data stored in another byte order can be read. The Set methods do the
''' reverse and return the index just past the written bytes, so writes can be chained. If an index
''' runs past the buffer, the exception is caught: reads give 0 and writes leave the buffer as it
''' was. All bit helpers take their masks from BitMask.
''' </summary>
Friend Class ParConverter
    ' get byte array from built-in type
    Public Function GetBytes(ByVal obj As Integer) As Byte()
        Return BitConverter.GetBytes(obj)
    End Function
    Public Function GetBytes(ByVal obj As Int16) As Byte()
        Return BitConverter.GetBytes(obj)
    End Function
    Public Function GetBytes(ByVal obj As Single) As Byte()
        Return BitConverter.GetBytes(obj)
    End Function


    ''' <summary>
    ''' BitConverter.ToInt16 reads only the first two bytes of the four. On a little-endian machine
    ''' these hold the low 16 bits, reinterpreted as signed. For example, 40000 (0x9C40) gives
    ''' -25536 and 65535 gives -1.
    ''' </summary>
    Public Function Signed16(ByVal n As Integer) As Int16
        Dim bTemp(3) As Byte

        bTemp = GetBytes(n)

        Return BitConverter.ToInt16(bTemp, 0)
    End Function

    ''' <summary>
    ''' With ReverseBytes set on a little-endian machine, bytes {&amp;H12, &amp;H34} become
    ''' {&amp;H34, &amp;H12} and decode to &amp;H1234 = 4660. An Index with fewer than two bytes
    ''' after it returns 0.
    ''' </summary>
    Public Function GetArrShort(ByVal bArr() As Byte, ByVal Index As Integer, ByVal ReverseBytes As Boolean) As Int16
        Dim bTemp(1) As Byte

        Try
            bTemp(0) = bArr(Index + 0)
            bTemp(1) = bArr(Index + 1)

            If ReverseBytes Then System.Array.Reverse(bTemp, 0, 2)

            Return BitConverter.ToInt16(bTemp, 0)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Words are swapped first, then the bytes inside each word. For source bytes A B C D with both
    ''' flags set, the word swap gives C D A B and the byte swap gives D C B A, which is a full
    ''' reversal. So a big-endian float reads correctly on a little-endian machine.
    ''' </summary>
    Public Function GetArrSingle(ByVal bArr() As Byte, ByVal Index As Integer, ByVal bReverseWords As Boolean, ByVal ReverseBytes As Boolean) As Single
        Dim Value As Single = 0
        Dim bTemp(3) As Byte

        Try

            'flip words?
            If bReverseWords Then
                bTemp(0) = bArr(Index + 2)
                bTemp(1) = bArr(Index + 3)
                bTemp(2) = bArr(Index + 0)
                bTemp(3) = bArr(Index + 1)
            Else
                bTemp(0) = bArr(Index + 0)
                bTemp(1) = bArr(Index + 1)
                bTemp(2) = bArr(Index + 2)
                bTemp(3) = bArr(Index + 3)
            End If

            'flip bytes within words?
            If ReverseBytes Then
                System.Array.Reverse(bTemp, 0, 2)
                System.Array.Reverse(bTemp, 2, 2)
            End If

            Value = BitConverter.ToSingle(bTemp, 0)

        Catch
            Value = 0
        End Try

        Return Value
    End Function

    ''' <summary>
    ''' Reorders bytes the same way as GetArrSingle but decodes to Int32. It undoes SetArr32 when
    ''' called with the same two flags.
    ''' </summary>
    Public Function GetArrInteger(ByVal bArr() As Byte, ByVal Index As Integer, ByVal bReverseWords As Boolean, ByVal ReverseBytes As Boolean) As Integer
        Dim Value As Integer = 0
        Dim bTemp(3) As Byte

        Try
            'flip words?
            If bReverseWords Then
                bTemp(0) = bArr(Index + 2)
                bTemp(1) = bArr(Index + 3)
                bTemp(2) = bArr(Index + 0)
                bTemp(3) = bArr(Index + 1)
            Else
                bTemp(0) = bArr(Index + 0)
                bTemp(1) = bArr(Index + 1)
                bTemp(2) = bArr(Index + 2)
                bTemp(3) = bArr(Index + 3)
            End If

            'flip bytes within words?
            If ReverseBytes Then
                System.Array.Reverse(bTemp, 0, 2)
                System.Array.Reverse(bTemp, 2, 2)
            End If

            Value = BitConverter.ToInt32(bTemp, 0)
        Catch
            Value = 0
        End Try

        Return Value
    End Function

    ''' <summary>
    ''' Returns Index + 2 whether or not the write landed, so a caller packing fields in sequence
    ''' can pass the result as the next Index.
    ''' </summary>
    Public Function SetArr16(ByVal sValue As Int16, ByVal bArr() As Byte, ByVal Index As Integer, ByVal ReverseBytes As Boolean) As Integer
        Dim bTemp() As Byte

        Try
            bTemp = BitConverter.GetBytes(sValue)

            If ReverseBytes Then System.Array.Reverse(bTemp, 0, 2)

            bArr(Index + 0) = bTemp(0)
            bArr(Index + 1) = bTemp(1)
        Catch
        End Try

        Return Index + 2
    End Function

    ''' <summary>
    ''' Bytes are swapped first and the words placed afterwards, the inverse of GetArrInteger's
    ''' order. For &amp;H11223344 on a little-endian machine, GetBytes gives 44 33 22 11.
    ''' ReverseBytes makes that 33 44 11 22, and bReverseWords writes 11 22 33 44 into the buffer,
    ''' which is big-endian.
    ''' </summary>
    Public Function SetArr32(ByVal sValue As Int32, ByVal bArr() As Byte, ByVal Index As Integer, ByVal bReverseWords As Boolean, ByVal ReverseBytes As Boolean) As Integer
        Dim bTemp() As Byte

        Try
            bTemp = BitConverter.GetBytes(sValue)

            'flip bytes inside words...then flip words if necessary
            If ReverseBytes Then

                Array.Reverse(bTemp, 0, 2)
                Array.Reverse(bTemp, 2, 2)
            End If

            If bReverseWords Then
                bArr(Index + 2) = bTemp(0)
                bArr(Index + 3) = bTemp(1)
                bArr(Index + 0) = bTemp(2)
                bArr(Index + 1) = bTemp(3)
            Else
                bArr(Index + 0) = bTemp(0)
                bArr(Index + 1) = bTemp(1)
                bArr(Index + 2) = bTemp(2)
                bArr(Index + 3) = bTemp(3)
            End If
        Catch
        End Try

        Return Index + 4
    End Function

    ''' <summary>
    ''' Single overload with the same reordering, so a float written here reads back through
    ''' GetArrSingle with the same flags.
    ''' </summary>
    Public Function SetArr32(ByVal sValue As Single, ByVal bArr() As Byte, ByVal Index As Integer, ByVal bReverseWords As Boolean, ByVal ReverseBytes As Boolean) As Integer
        Dim bTemp() As Byte

        Try
            bTemp = BitConverter.GetBytes(sValue)

            'flip bytes inside words...then flip words if necessary
            If ReverseBytes Then

                Array.Reverse(bTemp, 0, 2)
                Array.Reverse(bTemp, 2, 2)
            End If

            If bReverseWords Then
                bArr(Index + 2) = bTemp(0)
                bArr(Index + 3) = bTemp(1)
                bArr(Index + 0) = bTemp(2)
                bArr(Index + 1) = bTemp(3)
            Else
                bArr(Index + 0) = bTemp(0)
                bArr(Index + 1) = bTemp(1)
                bArr(Index + 2) = bTemp(2)
                bArr(Index + 3) = bTemp(3)
            End If
        Catch
        End Try

        Return Index + 4
    End Function

    ' get bit, 0=lsb
    Public Function GetBit(ByVal Value As Int32, ByVal BitNo As Integer) As Integer
        ' A BitNo outside 0 to 31 skips every Return and reaches End Function, so the result is
        ' the Integer default 0.
        If BitNo >= 0 And BitNo <= 31 Then
            If (Value And BitMask(BitNo, True)) <> 0 Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function

    Public Function GetBit(ByVal Value As Int16, ByVal BitNo As Integer) As Integer
        If BitNo >= 0 And BitNo <= 15 Then
            ' Asks BitMask for the short form, whose bit 15 mask is -32768. Comparing it with a
            ' negative Int16 still finds the sign bit set.
            If (Value And BitMask(BitNo, False)) <> 0 Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function

    Public Function GetBit(ByVal Value As Byte, ByVal BitNo As Integer) As Integer
        If BitNo >= 0 And BitNo <= 7 Then
            If (Value And BitMask(BitNo, False)) <> 0 Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function

    ' set bit
    Public Function SetBit(ByVal Value As Int32, ByVal BitNo As Integer, ByVal Status As Boolean) As Integer
        ' With a BitNo out of range the function ends without a Return and yields 0, not Value.
        If BitNo >= 0 And BitNo <= 31 Then
            If Status Then
                Return Value Or BitMask(BitNo, True)
            Else
                Return Value And Not BitMask(BitNo, True)
            End If
        End If
    End Function

    Public Function SetBit(ByVal Value As Int16, ByVal BitNo As Integer, ByVal Status As Boolean) As Int16
        If BitNo >= 0 And BitNo <= 15 Then
            If Status Then
                ' The mask for bit 15 must be -32768 here, because CShort(32768) would overflow
                ' Int16. -32768 has the same 16-bit pattern and converts cleanly.
                Return Value Or CShort(BitMask(BitNo, False))
            Else
                Return Value And Not CShort(BitMask(BitNo, False))
            End If
        End If
    End Function

    Public Function SetBit(ByVal Value As Byte, ByVal BitNo As Integer, ByVal Status As Boolean) As Byte
        If BitNo >= 0 And BitNo <= 7 Then
            If Status Then
                Return Value Or BitMask(BitNo, False)
            Else
                Return Value And Not BitMask(BitNo, False)
            End If
        End If
    End Function

    ' get bit mask for various bit numbers
    Private Function BitMask(ByVal BitNo As Integer, ByVal bLong As Boolean) As Long
        ' Returns 2 raised to BitNo, and 0 for any other BitNo. Bit 15 returns 32768 for the long
        ' form and -32768 for the short form. Bit 31 uses the Integer literal &H80000000, which is
        ' -2147483648, so the Long result is negative but keeps bit 31 as the only set bit among
        ' the low 32.
        Select Case BitNo
            Case 0
                Return 1
            Case 1
                Return 2
            Case 2
                Return 4
            Case 3
                Return 8
            Case 4
                Return 16
            Case 5
                Return 32
            Case 6
                Return 64
            Case 7
                Return 128
            Case 8
                Return 256
            Case 9
                Return 512
            Case 10
                Return 1024
            Case 11
                Return 2048
            Case 12
                Return 4096
            Case 13
                Return 8192
            Case 14
                Return 16384
            Case 15
                If bLong Then
                    Return 32768L
                Else
                    Return -32768
                End If
            Case 16
                Return 65536L
            Case 17
                Return 131072L
            Case 18
                Return 262144L
            Case 19
                Return 524288L
            Case 20
                Return 1048576L
            Case 21
                Return 2097152L
            Case 22
                Return 4194304L
            Case 23
                Return 8388608L
            Case 24
                Return 16777216L
            Case 25
                Return 33554432L
            Case 26
                Return 67108864L
            Case 27
                Return 134217728L
            Case 28
                Return 268435456L
            Case 29
                Return 536870912L
            Case 30
                Return 1073741824L
            Case 31
                Return &H80000000
        End Select
    End Function
End Class
