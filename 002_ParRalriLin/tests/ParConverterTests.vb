''' <summary>
''' Checks ParConverter's byte-order, bit and range behaviour through its public calls. The theory
''' writes &amp;H1020304 at offset 1 of a six-byte array under all four word and byte settings,
''' compares the four bytes with the expected layout and reads the value back with the same flags.
''' It then round-trips a Single in the same way at offset 2. The facts pin down three behaviours:
''' 16-bit truncation, bits 15 and 31 acting as sign bits, and a result of zero for bit indexes out
''' of range or reads that run past the array's end.
''' </summary>
Public Class ParConverterTests
    Private ReadOnly m_Conv As New ParConverter()

    <Theory>
    <InlineData(False, False, New Byte() {4, 3, 2, 1})>
    <InlineData(False, True, New Byte() {3, 4, 1, 2})>
    <InlineData(True, False, New Byte() {2, 1, 4, 3})>
    <InlineData(True, True, New Byte() {1, 2, 3, 4})>
    Public Sub SetArr32LaysOutWordsAndBytesAndGetReadsBack(ByVal words As Boolean, ByVal bytes As Boolean, ByVal layout As Byte())
        Dim arr(5) As Byte

        ' SetArr32 returns the index after the last byte written, so offset 1 plus 4 bytes gives
        ' 5.
        Assert.Equal(5, m_Conv.SetArr32(&H1020304, arr, 1, words, bytes))
        Assert.Equal(layout, arr.Skip(1).Take(4).ToArray())
        Assert.Equal(&H1020304, m_Conv.GetArrInteger(arr, 1, words, bytes))

        m_Conv.SetArr32(-2.5F, arr, 2, words, bytes)
        Assert.Equal(-2.5F, m_Conv.GetArrSingle(arr, 2, words, bytes))
    End Sub

    <Fact>
    Public Sub Signed16KeepsTheLowTwoBytes()
        Assert.Equal(CShort(-1), m_Conv.Signed16(65535))
        ' Only the low two bytes are kept, so 40000 becomes 40000 - 65536 = -25536.
        Assert.Equal(CShort(-25536), m_Conv.Signed16(40000))
    End Sub

    <Fact>
    Public Sub BitsAtTheSignBitsAndOutOfRange()
        Assert.Equal(1, m_Conv.GetBit(Short.MinValue, 15))
        Assert.Equal(0, m_Conv.GetBit(Short.MaxValue, 15))
        Assert.Equal(1, m_Conv.GetBit(Integer.MinValue, 31))
        Assert.Equal(0, m_Conv.GetBit(Integer.MaxValue, 31))
        Assert.Equal(Short.MinValue, m_Conv.SetBit(0S, 15, True))
        Assert.Equal(Short.MaxValue, m_Conv.SetBit(-1S, 15, False))
        Assert.Equal(Integer.MinValue, m_Conv.SetBit(0, 31, True))
        Assert.Equal(Integer.MaxValue, m_Conv.SetBit(-1, 31, False))

        Assert.Equal(0, m_Conv.GetBit(-1S, 16))
        Assert.Equal(0, m_Conv.GetBit(-1, 32))
        Assert.Equal(0, m_Conv.GetBit(-1, -1))
        Assert.Equal(0, m_Conv.SetBit(5, 32, True))
    End Sub

    <Fact>
    Public Sub ReadingPastTheEndGivesZero()
        Dim arr() As Byte = {1, 2, 3, 4}

        ' Offset 1 needs indexes 1 to 4, but the array ends at index 3, so the read gives 0.
        Assert.Equal(0, m_Conv.GetArrInteger(arr, 1, False, False))
        Assert.Equal(0.0F, m_Conv.GetArrSingle(arr, 2, True, True))
        Assert.Equal(0S, m_Conv.GetArrShort(arr, 3, False))
    End Sub
End Class
