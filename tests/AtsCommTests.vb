Imports System.Globalization
Imports System.Threading
Imports atscomm
Imports Xunit

Public Class AtsCommTests

    <Fact>
    Public Sub AJoinASplitNestLevels()
        ' Level 0 joins fields and level 1 joins joined items, so splitting the outer string at
        ' level 1 returns both inner strings intact, spaces and the trailing empty field included.
        Dim inner1 As String = mStrings.AJoin(0, "key", "name with spaces", "")
        Dim inner2 As String = mStrings.AJoin(0, "k2", "n2")
        Dim outer As String = mStrings.AJoin(1, inner1, inner2)
        Dim items() As String = mStrings.ASplit(1, outer)
        Assert.Equal(2, items.Length)
        Assert.Equal({"key", "name with spaces", ""}, mStrings.ASplit(0, items(0)))
        Assert.Equal({"k2", "n2"}, mStrings.ASplit(0, items(1)))
        Assert.Empty(mStrings.ASplit(0, ""))
    End Sub

    <Fact>
    Public Sub ConvertRoundTripsWhateverTheCulture()
        Dim saved As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' German culture writes a decimal comma, so the expected 1234.5 shows cConvert writes and
        ' reads numbers, dates and booleans independently of the thread's culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            Dim moment As New Date(2024, 2, 29, 23, 59, 58, 123)
            Assert.Equal(moment, cConvert.ToDate(cConvert.ToString(moment)))
            Assert.Equal("1234.5", cConvert.ToString(1234.5))
            Assert.Equal(0.1 + 0.2, cConvert.ToDouble(cConvert.ToString(0.1 + 0.2)))
            Assert.True(cConvert.ToBool(cConvert.ToString(True)))
            Assert.False(cConvert.ToBool(cConvert.ToString(False)))
            Assert.Equal("110", cConvert.ToString(atscommon.DeviceSource.Encoder_MotionDetected))
            Assert.Equal(0, cConvert.ToInteger(""))
            Assert.Equal(0, cConvert.ToInteger(DBNull.Value))
            ' A Long above Int32.MaxValue passed as Object converts to the same UInteger value.
            Assert.Equal(2147483648UI, cConvert.ToUInteger(CObj(2147483648L)))
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

End Class
