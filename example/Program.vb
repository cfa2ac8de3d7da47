''' <summary>
''' The caller's part in one short program: it connects, starts as the station program does, then
''' hands each archive record of a CSV file to the library and prints what was computed and stored.
''' </summary>
Module Program

    Const Usage As String = "Example driver host port database user password table altitude heat-base cool-base records.csv" & vbLf &
        "records.csv: yyyyMMddHHmm,interval,outside temp,outside hum,inside temp,inside hum,barometer,wind,gust,wind dir,rain,solar rad,UV,ET"

    Function Main(args As String()) As Integer
        If args.Length <> 11 Then
            Console.WriteLine(Usage)
            Return 2
        End If
        I_drv = args(0) : I_host = args(1) : I_port = args(2) : I_db = args(3)
        I_user = args(4) : I_pw = args(5) : I_table = args(6)
        Altitude = Val(args(7)) : TriggerHeat = Val(args(8)) : TriggerCool = Val(args(9))

        If Not Connexion_DB() Then Return 1
        LastDBTstamp = TestTS1()
        recup_minmax()

        For Each line In IO.File.ReadAllLines(args(10))
            Dim f = line.Split(","c)
            DataRecord = New _DATARECORD
            DataRecord.packedTime = Dat2Ts(f(0))
            DataRecord.recdate = Ts2Dat(DataRecord.packedTime)
            DataRecord.recdateTZ = Ts2DatTZ(DataRecord.packedTime)
            DataRecord.archiveInterval = Val(f(1))
            DataRecord.outsideTemp = Val(f(2))
            DataRecord.outsideHum = Val(f(3))
            DataRecord.insideTemp = Val(f(4))
            DataRecord.insideHum = Val(f(5))
            DataRecord.barometer = Val(f(6))
            DataRecord.windSpeed = Val(f(7))
            DataRecord.hiWindSpeed = Val(f(8))
            DataRecord.windDirection = Val(f(9))
            DataRecord.rain = Val(f(10))
            DataRecord.solarRad = Val(f(11))
            DataRecord.UV = Val(f(12))
            DataRecord.ET = Val(f(13))
            DataRecordLive = DataRecord.packedTime

            Calcul_standards()

            ' scharge_DB hands a stored record on to Old_datarecord; a skipped one gives False.
            If Not scharge_DB() Then
                Console.WriteLine(f(0) & " skipped")
            Else
                With Old_datarecord
                    Console.WriteLine("{0} dew point {1:0.0}, sea-level pressure {2:0.0} hPa, rain today {3:0.0}, wind run today {4:0.0}, heating degree-days today {5:0.00}",
                                      .recdateTZ, .prose, .sealevelpressure, .rain_daily, .windrundaily, .degdaysheatingdaily)
                End With
            End If
        Next
        Return 0
    End Function

End Module
