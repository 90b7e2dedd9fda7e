''' <summary>
''' Checks that HIWORD64 and MAKELONG work on raw bits, ignoring the sign of their inputs.
''' </summary>
Public Class WordTests

    <Fact>
    Public Sub HighWordOf64BitValueAndMakeLongWorkOnTheBitsAlone()
        ' HIWORD64 is expected to return bits 16 to 31, so the 1 above bit 31 is dropped.
        Assert.Equal(&H1234, HIWORD64(&H112345678L))
        Assert.Equal(&H8765, HIWORD64(&H187654321L))
        Assert.Equal(&HFFFF, MAKELONG(-1, 0))
        Assert.Equal(&H8000FFFF, MAKELONG(-1, -32768))
    End Sub

End Class
