Imports System.Globalization
Imports System.Threading

''' <summary>
''' Dates, units and formulas, SQL literals. The test command pins TZ=Europe/Paris.
''' </summary>
Public Class FormulaTests

    <Fact>
    Public Sub Dates_convert_between_local_stamps_and_timestamps()
        ' Dat2Ts takes a Paris time (UTC+1 in winter, UTC+2 in summer), Dat2TsTZ a UTC time.
        Assert.Equal(1768478400UL - 3600UL, Dat2Ts("202601151200"))
        Assert.Equal(1782901800UL, Dat2Ts("202607011230"))
        Assert.Equal(1768478400UL, Dat2TsTZ("202601151200"))
        Assert.Equal("202601151200", Ts2Dat(1768478400UL))
        Assert.Equal("202601151300", Ts2DatTZ(1768478400UL))
        For Each stamp In {"202601151200", "202607011230"}
            Assert.Equal(stamp, Ts2DatTZ(Dat2Ts(stamp)))
            Assert.Equal(Dat2Ts(stamp), Dat2TsTZ(Ts2Dat(Dat2Ts(stamp))))
        Next
        Assert.Equal(CShort(1), TimeZoneOffset(New Date(2026, 1, 15)))
        Assert.Equal(CShort(2), TimeZoneOffset(New Date(2026, 7, 15)))
    End Sub

    <Fact>
    Public Sub Units_and_formulas_give_the_standard_values()
        Assert.Equal(100.0F, F2C(212))
        Assert.Equal(1013.2, Hg2hPa(29921), 1)
        Assert.Equal(2.54, In2cm(1), 4)
        Assert.Equal(1012.048, Prel(1000, 100), 3)
        Assert.Equal(1000.0, Barom(1012.0482, 100), 3)
        Assert.Equal(3.0, Log10(1000), 9)
        ' Below 0 °C the frost point lies above the dew point; above it, it is capped at 0.
        Assert.Equal(-7.408, FrostPoint(-5, -8), 3)
        Assert.Equal(0.0F, FrostPoint(10, 6.7))
        ' The age lies within one lunation, grows a day a day and comes back after 29.53059 days.
        Dim age = Moon(1767434400UL)
        Assert.InRange(age, 0, 28.5)
        Assert.Equal(age + 1, Moon(1767434400UL + 86400UL), 3)
        Assert.Equal(age, Moon(1767434400UL + CULng(29.53059 * 86400)), 3)
    End Sub

    <Fact>
    Public Sub Sql_literals_keep_a_dot_under_a_comma_locale()
        Dim culture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("fr-FR")
        Try
            Assert.Equal("21.5", FormatDecimal1(21.46))
            Assert.Equal("3.14", FormatDecimal2(3.14159))
            Assert.Equal("1.225", FormatDecimal4(1.225049))
            Assert.Equal("0.123", FormatDecimal(0.12345, 3))
            Assert.Equal("1012,5", ToLocalDecimal("1012.5"))
            Assert.Equal("tstamp", Encode("tstamp"))
            Assert.Equal(2, Encode("é").Length)
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

End Class
