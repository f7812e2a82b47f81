''' <summary>Line cap sizes, camera frames and export colour text used while drawing, playing and exporting.</summary>
Public Class DrawingDataTests
    <Theory>
    <InlineData(CapType.OpenArrow, 4.0, 10.0, 1.0, 8.0)>
    <InlineData(CapType.StealthArrow, 2.0, 4.0, 1.0, 3.0)>
    <InlineData(CapType.HalfCircle, 3.0, 3.0, 0.0, 3.0)>
    <InlineData(CapType.None, 5.0, 0.0, 0.0, 0.0)>
    Public Sub CapMetricsScaleWithTheLineThickness(cap As CapType, thickness As Double, outLength As Double, inLength As Double, side As Double)
        ' The metrics scale with thickness, but the inner length doesn't follow it here: OpenArrow
        ' at 4 gives out 10, in 1 and side 8, and StealthArrow at 2 gives 4, 1 and 3. None gives
        ' all zeros.
        Dim m = CapsManager.GetCapMetrics(cap, thickness)
        Assert.Equal({outLength, inLength, side}, {m.OutLength, m.InLength, m.SideLength})
    End Sub

    <Fact>
    Public Sub FramesAreEqualOnlyWhenAllFourPartsMatch()
        Dim a As New AnimationFrame(2, 30, 10, 20)
        Assert.True(a = New AnimationFrame(2, 30, 10, 20))
        ' Each of these frames differs from a in just one of its four values, so = and <> must
        ' look at every part.
        Dim others = {New AnimationFrame(3, 30, 10, 20), New AnimationFrame(2, 31, 10, 20),
                      New AnimationFrame(2, 30, 11, 20), New AnimationFrame(2, 30, 10, 21)}
        For Each b In others
            Assert.False(a = b)
            Assert.True(a <> b)
        Next
    End Sub

    <Fact>
    Public Sub ColourBytesBecomeTwoUpperCaseHexDigits()
        ' Values below 16 are padded to two digits, so 10 becomes "0A".
        Assert.Equal("0A", Utility.ByteToHex(10))
        Assert.Equal("FF", Utility.ByteToHex(255))
        Assert.Equal("00", Utility.ByteToHex(0))
    End Sub

    <Fact>
    Public Sub MatrixTextKeepsDecimalPointsUnderACommaCulture()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' The de-DE culture writes decimals with a comma, and the matrix text must still use
        ' points.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("matrix(1.5,0,0,1,2.25,0)", Utility.GetMatrixString(New Windows.Media.Matrix(1.5, 0, 0, 1, 2.25, 0)))
        Finally
            ' The thread's culture is put back even if the assert fails, so later tests on this
            ' thread aren't affected.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub
End Class
