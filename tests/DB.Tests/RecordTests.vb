''' <summary>
''' Start-up, derived values, storing a record, the day row, its restore, the archive
''' queries. Records are 2026-01-15 local times unless a test says otherwise.
''' </summary>
Public Class RecordTests

    ''' <summary>
    ''' Outside readings at 0 °C with 80 % humidity from Record, wind 20, indoors 26 °C and rain
    ''' 0.2. The derived values asserted in the tests follow from these.
    ''' </summary>
    Private Shared Function Cold(recdate As String) As _DATARECORD
        Dim rec = Record(recdate)
        rec.outsideTemp = 0
        rec.windSpeed = 20
        rec.insideTemp = 26
        rec.rain = 0.2
        Return rec
    End Function

    <Fact>
    Public Sub Calcul_standards_derives_the_standard_values()
        Fresh(PostgreSQL, "vp2")
        ' A record stored five minutes earlier gives the hour of history and the previous totals
        ' that this record adds to.
        Store(Cold("202601151155"))
        DataRecord = Cold("202601151200")
        ' Prel(1000, 100) is 1012.048, so the stored record's sea-level pressure is about 1012.05.
        ' This record's is 1013.05, and the difference of about 1.0 is the barometer3h asserted
        ' below.
        DataRecord.barometer = 1001
        DataRecordLive = DataRecord.packedTime
        Calcul_standards()
        With DataRecord
            Assert.Equal(1013.05, .sealevelpressure, 2)
            Assert.Equal(-3.0, .prose, 2)
            Assert.Equal(-3.0, .frostpoint, 2)
            Assert.Equal(4.9, .vaporpressure, 2)
            Assert.Equal(1.2815, .airdensity, 4)
            Assert.Equal(0.5, .virtualtemperature, 2)
            ' The temperature of 0 °C lies 3 degrees above the -3 °C dew point, and 3 times 125
            ' gives the 375 cloud base.
            Assert.Equal(375.0F, .cloudbase)
            Assert.Equal(-5.2, .windchill, 2)
            Assert.Equal(0.0F, .outheatindex)
            Assert.Equal(102.4, .pressaltitude, 1)
            Assert.Equal(1.0, .barometer3h, 1)
            Assert.Equal(Moon(.packedTime), .moonphase, 4)
            ' One 5-minute record at 0 °C against a base of 18 counts 18 degrees for 5/1440 of a
            ' day, that is 18/12/24.
            Assert.Equal(18 / 12 / 24, .degdaysheating, 5)
            Assert.Equal(0.0F, .degdayscooling)
            ' One stored record in the last hour makes nbRecPerHour 1: run and rain rate divide and multiply by it.
            Assert.Equal(20.0F, .windrun)
            Assert.Equal(0.2F, .hiRainRate)
            ' The first record had no history and counted 12 records per hour, as an empty hour
            ' does in the last test, so its run was 20/12 = 1.6667. Adding this record's 20 gives
            ' 21.6667, and rain 0.2 + 0.2 gives 0.4.
            Assert.Equal(21.6667, .windrundaily, 3)
            Assert.Equal(0.4, .rain_daily, 4)
            Assert.Equal(0.4, .rain_total, 4)
            Assert.Equal(0.4, .rain_1hour, 4)
            Assert.Equal(0.4, .last24hrrain, 4)
        End With
    End Sub

    ''' <summary>
    ''' Every previous total is 1 and the new record brings rain 1. Record's wind 12, over the 12
    ''' records per hour of an empty table, is a run of 1. A total that keeps its period therefore
    ''' becomes 2, and one that restarts becomes 1.
    ''' </summary>
    <Theory>
    <InlineData("202601151000", "202601151200", 2, 2, 2)>
    <InlineData("202601141200", "202601151200", 1, 2, 2)>
    <InlineData("202601311200", "202602011200", 1, 1, 2)>
    <InlineData("202512311200", "202601011200", 1, 1, 1)>
    Public Sub Daily_monthly_and_yearly_sums_restart_with_their_period(before As String, now As String, daily As Single, monthly As Single, yearly As Single)
        Fresh(PostgreSQL, "vp2")
        ' recdateTZ holds the stamp as a yyyyMMddHHmm number, the form the recdatetz column
        ' stores. The day, month and year are compared on it.
        Old_datarecord.recdateTZ = CULng(before)
        Old_datarecord.windrundaily = 1 : Old_datarecord.windrunmonthly = 1 : Old_datarecord.windrunyearly = 1
        Old_datarecord.rain_daily = 1 : Old_datarecord.rain_monthly = 1 : Old_datarecord.rain_yearly = 1
        Old_datarecord.rain_total = 1
        DataRecord = Record(now)
        DataRecord.rain = 1
        Calcul_standards()
        ' rain_total never restarts, so it is 2 in every case, even across a new year.
        Assert.Equal({daily, monthly, yearly, 2}, {DataRecord.windrundaily, DataRecord.windrunmonthly, DataRecord.windrunyearly, DataRecord.rain_total})
        Assert.Equal({daily, monthly, yearly}, {DataRecord.rain_daily, DataRecord.rain_monthly, DataRecord.rain_yearly})
    End Sub

    <Fact>
    Public Sub Station_pressure_comes_from_sea_level_and_readings_below_minus_100_are_replaced()
        Fresh(PostgreSQL, "vp2")
        Store(Record("202601151155"))
        DataRecord = Record("202601151200")
        ' A barometer of 0 makes the station pressure come from the given sea-level pressure:
        ' Barom(1012.0482, 100) is 1000.
        DataRecord.barometer = 0
        DataRecord.sealevelpressure = 1012.0482
        ' -200 is replaced by the last stored outdoor temperature, 10 here, in the current, low
        ' and high fields.
        DataRecord.outsideTemp = -200
        DataRecord.outsideHum = 60
        Calcul_standards()
        Assert.Equal(1000.0, DataRecord.barometer, 3)
        Assert.Equal({10.0F, 10.0F, 10.0F}, {DataRecord.outsideTemp, DataRecord.lowOutsideTemp, DataRecord.hiOutsideTemp})
        ' Humidex only above 25 °C and 40 %.
        Assert.Equal(20.0F, DataRecord.inheatindex)
        ' At 30 °C and 60 % outdoors, the humidex applies and gives 38.8.
        DataRecord.outsideTemp = 30
        Calcul_standards()
        Assert.Equal(38.8, DataRecord.outheatindex, 2)
    End Sub

    <Fact>
    Public Sub Scharge_DB_stores_the_record_and_hands_it_on()
        Fresh(PostgreSQL, "vp2")
        Dim rec = Cold("202601151200")
        Assert.True(Store(rec))
        Dim row = Assert.Single(Rows("select * from vp2"))
        Assert.Equal(CLng(rec.packedTime), row("tstamp"))
        Assert.Equal(202601151200L, row("recdatetz"))
        ' Cold's 0 °C at 80 % gives a dew point of -3. Its barometer of 1000 at an altitude of 100
        ' gives a sea-level pressure of 1012.
        Assert.Equal(-3.0F, row("dewpoint"))
        Assert.Equal(29.8F, row("indoorheatindex"))
        Assert.Equal(1012.0F, row("sealevelpressure"))
        Assert.Equal(0.2F, row("rain_daily"))
        Assert.Single(Rows("select tstamp from MiniMaxivp2"))
        ' A stored record is handed to Old_datarecord, DataRecord is left empty and the connection
        ' is closed.
        Assert.Equal(rec.packedTime, Old_datarecord.packedTime)
        Assert.Equal(0UL, DataRecord.packedTime)
        Assert.Equal(ConnectionState.Closed, Connection.State)
    End Sub

    <Theory>
    <InlineData("stored", 10, 80)>
    <InlineData("", Single.NaN, 80)>
    <InlineData("", 10, -1)>
    Public Sub Scharge_DB_skips_a_stored_record_a_NaN_temperature_and_a_negative_humidity(stored As String, temperature As Single, humidity As Integer)
        Fresh(PostgreSQL, "vp2")
        Dim rec = Record("202601151200")
        rec.outsideTemp = temperature
        rec.outsideHum = humidity
        If stored <> "" Then LastDBTstamp = rec.packedTime
        Assert.False(Store(rec))
        Assert.Empty(Rows("select tstamp from vp2"))
        Assert.Empty(Rows("select tstamp from MiniMaxivp2"))
        ' A skipped record stays in DataRecord and the connection stays open, unlike after a
        ' store.
        Assert.Equal(rec.packedTime, DataRecord.packedTime)
        Assert.Equal(ConnectionState.Open, Connection.State)
    End Sub

    <Fact>
    Public Sub Recup_jour_keeps_the_day_row_alone()
        Fresh(PostgreSQL, "vp2")
        ' With Recup_jour set, no archive row is written, yet the day row is, with Cold's 0 °C as
        ' its minimum.
        Recup_jour = True
        Store(Cold("202601151200"))
        Assert.Empty(Rows("select tstamp from vp2"))
        Assert.Equal(0.0F, Assert.Single(Rows("select t_out_mini from MiniMaxivp2"))("t_out_mini"))
    End Sub

    <Fact>
    Public Sub The_day_row_holds_the_extremes_and_the_archive_totals_of_the_day()
        Fresh(PostgreSQL, "vp2")
        ' Outdoor temperatures of 10, 8 and 12 give a minimum of 8 at 12:05, a maximum of 12 and a
        ' mean of 10. THSW lows and highs give 2 and 6.
        For Each r In {("1200", 10.0F, 3.0F, 5.0F, 150.0F), ("1205", 8.0F, 2.0F, 6.0F, 90.0F), ("1210", 12.0F, 2.5F, 4.0F, 120.0F)}
            Dim rec = Record("20260115" & r.Item1)
            rec.outsideTemp = r.Item2
            rec.lowTHSW = r.Item3
            rec.hiTHSW = r.Item4
            rec.hisolarRad = r.Item5
            rec.solarRad = 100
            rec.soil1temperature = 5 : rec.soil2temperature = 6 : rec.soil3temperature = 7
            rec.soil1moisture = 30 : rec.soil2moisture = 40 : rec.soil3moisture = 50
            rec.rain = 0.2 : rec.ET = 0.01 : rec.UV = 2
            Store(rec)
        Next
        Dim day = Assert.Single(Rows("select * from MiniMaxivp2"))
        Dim last = Rows("select * from vp2 order by tstamp desc")(0)
        ' The day row's tstamp is that of the day's first record.
        Assert.Equal(CLng(Dat2Ts("202601151200")), day("tstamp"))
        Assert.Equal({8.0F, 12.0F, 10.0F}, {day("t_out_mini"), day("t_out_maxi"), day("t_out_moy")})
        Assert.Equal(CLng(Dat2Ts("202601151205")), day("tstamp_t_out_mini"))
        Assert.Equal({2.0F, 6.0F}, {day("lowthsw"), day("hithsw")})
        ' SolarRad_maxi is the day's highest hisolarRad, here that of its first record.
        Assert.Equal(150.0F, day("solarrad_maxi"))
        ' Soil readings are the same in every record, so each minimum and maximum equals its
        ' reading.
        Assert.Equal({5.0F, 6.0F, 7.0F}, {day("soil1temperature_mini"), day("soil2temperature_mini"), day("soil3temperature_maxi")})
        Assert.Equal({30.0F, 40.0F, 50.0F}, {day("soil1moisture_mini"), day("soil2moisture_maxi"), day("soil3moisture_mini")})
        ' Each day total must match the daily total of the last archive row, at the precision its
        ' column keeps.
        Assert.Equal(CSng(last("rain_daily")), CSng(day("rain_jour")), 4)
        Assert.Equal(CSng(last("windrundaily")), CSng(day("windrun_jour")), 1)
        Assert.Equal(CSng(last("degdaysheatingdaily")), CSng(day("degdayheat_jour")), 2)
        Assert.Equal(CSng(last("daily_et")), CSng(day("et_jour")), 4)
        Assert.Equal(CSng(last("daily_uv")), CSng(day("uv_dose_jour")), 1)
    End Sub

    <Fact>
    Public Sub A_new_day_starts_a_new_day_row()
        Fresh(PostgreSQL, "vp2")
        ' This 10:00 record at 10 °C sets the first day's maximum. The 23:30 record sets its
        ' minimum of 4.
        Store(Record("202601151000"))
        ' Local 23:30 and 00:30: the day rolls over at local midnight.
        Dim rec = Record("202601152330")
        rec.outsideTemp = 4
        rec.rain = 0.2
        Store(rec)
        rec = Record("202601160030")
        rec.outsideTemp = 6
        rec.rain = 0.4
        Store(rec)
        Dim days = Rows("select t_out_mini, t_out_maxi from MiniMaxivp2 order by tstamp")
        Assert.Equal(2, days.Count)
        Assert.Equal({4.0F, 10.0F}, {days(0)("t_out_mini"), days(0)("t_out_maxi")})
        Assert.Equal({6.0F, 6.0F}, {days(1)("t_out_mini"), days(1)("t_out_maxi")})
        ' rain_daily restarted at midnight, so 0.4 is only the 00:30 rain, without the 0.2
        ' recorded at 23:30.
        Assert.Equal(0.4F, Old_datarecord.rain_daily)
    End Sub

    <Theory>
    <InlineData(PostgreSQL)>
    <InlineData(MySQL)>
    Public Sub A_restart_restores_the_day_row(drv As String)
        Fresh(drv, "vp2")
        For Each r In {("1200", 4.5F, 25.3F), ("1205", 3.0F, 20.0F)}
            Dim rec = Record("20260115" & r.Item1)
            rec.hiUV = r.Item2
            rec.hiWindSpeed = r.Item3
            ' An indoor minimum below 0 still makes a filled day row for Check_minimaxi.
            rec.insideTemp = -2
            Store(rec)
        Next
        ' Use clears all state as a restart does. TestTS1 and recup_minmax must then refill the
        ' day row from the table, so that the next record extends the day's extremes rather than
        ' starting them over.
        Use(drv, "vp2")
        LastDBTstamp = TestTS1()
        METEO_LOG = IO.Path.GetTempFileName()
        WeatherDatabase.recup_minmax()
        ' On success nothing naming recup_minmax is logged. The test after this one shows that a
        ' failed restore logs it.
        Assert.DoesNotContain("recup_minmax", IO.File.ReadAllText(METEO_LOG))
        Dim last = Record("202601151210")
        last.hiUV = 4.2
        last.outsideTemp = 11
        Store(last)
        Dim day = Assert.Single(Rows("select * from MiniMaxivp2"))
        ' UV 4.5 stays above the new 4.2, and the gust stays 25.3. The minimum of 10 comes from
        ' the earlier records and the maximum of 11 from the new one.
        Assert.Equal({4.5F, 25.3F, 10.0F, 11.0F}, {"uv_maxi", "gust_maxi", "t_out_mini", "t_out_maxi"}.Select(Function(column) CSng(day(column))))
        ' The UV maximum keeps the stamp of the 12:00 record that set it.
        Assert.Equal(CLng(Dat2Ts("202601151200")), day("tstamp_uv_maxi"))
        Assert.True(Check_minimaxi())
    End Sub

    <Fact>
    Public Sub A_restore_that_cannot_connect_is_logged()
        Use(PostgreSQL, "vp2")
        ' Disconnecting and setting a wrong password make every connection attempt of recup_minmax
        ' fail. Its dialogs are answered OK.
        DéConnexion_DB()
        I_pw = "wrong-pw"
        METEO_LOG = IO.Path.GetTempFileName()
        ' As at the start of a process: no reader opened yet.
        Reader = Nothing
        Answering(DialogResult.OK, Sub() WeatherDatabase.recup_minmax())
        Assert.Contains("recup_minmax", IO.File.ReadAllText(METEO_LOG))
    End Sub

    <Fact>
    Public Sub TestTS1_gives_the_newest_tstamp_and_reloads_its_totals()
        Fresh(PostgreSQL, "vp2")
        ' Two stored Cold records, then a reset. TestTS1 returns the newest stamp and reloads its
        ' totals: rain 0.2 + 0.2 = 0.4, and wind run 1.6667 + 20, about 21.7.
        Store(Cold("202601151200"))
        Store(Cold("202601151205"))
        Use(PostgreSQL, "vp2")
        Assert.Equal(Dat2Ts("202601151205"), TestTS1())
        Assert.Equal(202601151205UL, Old_datarecord.recdateTZ)
        Assert.Equal({0.4F, 0.4F, 0.4F}, {Old_datarecord.rain_total, Old_datarecord.rain_yearly, Old_datarecord.rain_daily})
        Assert.Equal(21.7F, Old_datarecord.windrundaily)
        Assert.True(Last_DB_DATA())
    End Sub

    <Fact>
    Public Sub TestTS1_on_an_empty_table_offers_to_create_it_and_gives_0()
        Fresh(PostgreSQL, "vp2")
        Use(PostgreSQL, "vp2")
        ' ts starts at 1 to prove that TestTS1 set the 0. On an empty table it asks to create the
        ' table, and the answer is No.
        Dim ts = 1UL
        Assert.Equal({"Création de la table"}, Answering(DialogResult.No, Sub() ts = TestTS1()))
        Assert.Equal(0UL, ts)
        Assert.False(Last_DB_DATA())
    End Sub

    <Fact>
    Public Sub The_archive_queries_look_back_from_the_live_record()
        Fresh(PostgreSQL, "vp2")
        For Each r In {("202601141100", 8.0F, 0.0F), ("202601151000", 1.0F, 9.0F), ("202601151130", 2.0F, 7.0F), ("202601151200", 4.0F, 5.0F)}
            Dim rec = Record(r.Item1)
            rec.rain = r.Item2
            rec.outsideTemp = r.Item3
            Store(rec)
        Next
        DataRecordLive = Dat2Ts("202601151200")
        DataRecord.sealevelpressure = 1015
        ' The 8 stored on the 14th at 11:00 lies more than 24 hours back, so only 1 + 2 + 4 = 7
        ' counts.
        Assert.Equal(7.0F, Pluie24H())
        ' 1015 minus the stored sea-level pressure of about 1012 gives 3.
        Assert.Equal(3.0, Baro3H(), 3)
        LastHourdata()
        ' Of the stored records, the last hour before 12:00 holds 11:30 and 12:00.
        Assert.Equal(2, nbRecPerHour)
        DataRecordLive = Dat2Ts("202601151130")
        ' Even with the live stamp at 11:30, the result is 5 from the 12:00 record, not the 7
        ' stored at 11:30.
        Assert.Equal(5.0F, LastOutdoorTemp())
        DataRecordLive = Dat2Ts("202601161200")
        LastHourdata()
        ' A day later no record lies in the last hour, and the count falls back to 12.
        Assert.Equal(12, nbRecPerHour)
    End Sub

End Class
