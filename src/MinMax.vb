' Keeps, for each numbered slot, the lowest and highest reading of the current period with the
' time it was reached, plus averages and totals. These are stored in one MiniMaxi row per period,
' keyed by the period's starting Tstamp. recup_minmax reloads the newest stored row into the
' module arrays and sets CurrentRecord. Each later reading goes through Traite_MinMax, which
' refreshes CurrentRecord and calls Charge_MinMax. That either opens a new row and seeds every
' slot from the reading, or folds the reading into the kept extremes; CalcAvg then aggregates the
' archive since CurrentRecord.Tstamp and UpdateMinMax rewrites the row.
Imports System.Data.Odbc
Module MinMax
    ''' <summary>
    ''' One tracked extreme: the value, the packedTime of the reading that set it, and the two dates
    ''' Ts2Dat and Ts2DatTZ derive from that packedTime. A Tstamp of 0 marks a slot that no reading
    ''' or stored row has filled yet, and traite_Sonde checks for that before comparing.
    ''' </summary>
    Public Structure _SONDE
        Public ValSonde As Single
        Public Tstamp  As ULong
        Public RecDate  As ULong
        Public RecDateTZ As ULong
    End Structure
    ''' <summary>
    ''' Identifies the MiniMaxi row being maintained. Tstamp is the key in every UPDATE and the
    ''' lower bound of the CalcAvg and Get_MinMax queries. The leading characters of RecDateTZ
    ''' decide in Charge_MinMax whether a reading still belongs to this row.
    ''' </summary>
    Public Structure _MINMAX
        Public Tstamp As ULong
        Public RecDate As ULong
        Public RecDateTZ As ULong
        Public Moy As ULong
    End Structure
    ''' <summary>
    ''' A single figure with no time attached, used for the period averages in SondeAvg and the
    ''' period totals in SondeJour that CalcAvg fills.
    ''' </summary>
    Public Structure _AVG_SONDE
        Public ValSonde As Single
    End Structure
    ''' <summary>
    ''' VBFixedArray only describes a size for file I/O and does not allocate, so this array and the
    ''' ones below hold Nothing until a ReDim in recup_minmax, Charge_MinMax or CalcAvg gives them
    ''' elements. All code here indexes them by slot number starting at 1, so element 0 is not read
    ''' or written.
    ''' </summary>
    <VBFixedArray(50)> Dim Sonde() As _SONDE
    ''' <summary>
    ''' Takes Sonde's reference at start-up. Every later ReDim assigns a fresh array to each name
    ''' separately, so once resized, SondeMin, SondeMax and Sonde never share elements.
    ''' </summary>
    Dim SondeMin As _SONDE() = Sonde
    Dim SondeMax As _SONDE() = Sonde
    ''' <summary>
    ''' AvgSonde and JourSonde are declared further down, so they are still Nothing when these
    ''' initialisers run in declaration order; SondeAvg and SondeJour only get storage from ReDim.
    ''' </summary>
    Dim SondeAvg As _AVG_SONDE() = AvgSonde
    Dim SondeJour As _AVG_SONDE() = JourSonde
    <VBFixedArray(50)> Dim AvgSonde() As _AVG_SONDE
    <VBFixedArray(50)> Dim JourSonde() As _AVG_SONDE
    Public TstampStart As ULong
    Public RecdateStart As ULong
    Public RecdateTZStart As ULong
    ''' <summary>
    ''' Starts with every field 0. That makes Get_MinMax match every row, and it makes Charge_MinMax
    ''' open a new period on the first reading when no stored row was loaded.
    ''' </summary>
    Public CurrentRecord As New _MINMAX
    Public MinMax1 As New _MINMAX
#Region "Calcul"
    ''' <summary>
    ''' Starts slot i afresh for a new period: minimum and maximum both take Value and the current
    ''' reading's packedTime, so the first reading of a period is its own low and high.
    ''' Charge_MinMax calls it once per slot right after inserting the new row, after a ReDim that
    ''' guarantees index i exists. Example: Init_Sonde(3.5, 2) leaves SondeMin(2) and SondeMax(2)
    ''' both at 3.5 with the same Tstamp, so a following outside reading of 2.0 moves only the
    ''' minimum.
    ''' </summary>
    Public Sub Init_Sonde(ByVal Value As Single, ByVal i As Integer)

        ''sonde 1 = temperature interieur
        ''sonde 2 = temperature exterieur
        ''sonde 3 = humidité intérieur
        ''sonde 4 = humidité extérieur
        ''sonde 5 = chill 
        ''sonde 6 = prose 
        ''sonde 7 = pression
        ''sonde 8 = temperture sol + 1
        ''sonde 9 = temperture sol + 2
        ''sonde 10 = temperture sol + 3
        ''sonde 11 = humidité du sol + 1
        ''sonde 12 = humidité du sol + 2
        ''sonde 13 = humidité du sol + 3
        ''sonde 14 = vent moyen
        ''sonde 15 = ventmax
        ''sonde 16 = UV moyen
        ''sonde 17 = solarrad moyen
        ''sonde 18 = precipitation
        ''sonde 19 = UV  circulaire
        ''sonde 20 = ET  circulaire
        ''sonde 21 = uvdose 
        ''sonde 22 = rainrate
        ''sonde 23 = degdaysheatingdaily
        ''sonde 24 = degdayscoolingdaily   
        ''sonde 25 = windrun
        ''sonde 26 = outheatindex  moyenne uniquement
        ''sonde 27 = hithsw
        ''sonde 28 = lowthsw
        ''sonde 29 = hithw
        ''sonde 30 = lowthw
        ' INIT DES SEUILS

        SondeMin(i).ValSonde = Value
        ' Ts2Dat and Ts2DatTZ are both fed the Tstamp just stored, so the three time fields of
        ' this extreme describe the same reading.
        SondeMin(i).Tstamp = WeatherDatabase.DataRecord.packedTime
        SondeMin(i).RecDate = WeatherDatabase.Ts2Dat(SondeMin(i).Tstamp)
        SondeMin(i).RecDateTZ = WeatherDatabase.Ts2DatTZ(SondeMin(i).Tstamp)

        SondeMax(i).ValSonde = Value
        SondeMax(i).Tstamp = WeatherDatabase.DataRecord.packedTime
        SondeMax(i).RecDate = WeatherDatabase.Ts2Dat(SondeMax(i).Tstamp)
        SondeMax(i).RecDateTZ = WeatherDatabase.Ts2DatTZ(SondeMax(i).Tstamp)
        SondeAvg(i).ValSonde = Value
        SondeJour(i).ValSonde = Value


    End Sub
    ''' <summary>
    ''' Folds one reading into the running extremes of slot i. The comparisons use &lt;= and &gt;=,
    ''' so an equal value moves the stored time to the latest reading. Example: with a minimum of
    ''' 4.0 set earlier, a new reading of 4.0 keeps the value but takes the new Tstamp and both
    ''' dates.
    ''' </summary>
    Public Sub traite_Sonde(ByVal Value As Single, ByVal i As Integer)

        'SONDE MINI

        If SondeMin(i).Tstamp = 0 Then
            SondeMin(i).ValSonde = Value
            SondeMin(i).Tstamp = WeatherDatabase.DataRecord.packedTime
            SondeMin(i).RecDate = WeatherDatabase.Ts2Dat(SondeMin(i).Tstamp)
            SondeMin(i).RecDateTZ = WeatherDatabase.Ts2DatTZ(SondeMin(i).Tstamp)
        End If
        If Value <= SondeMin(i).ValSonde Then
            SondeMin(i).ValSonde = Value
            SondeMin(i).Tstamp = WeatherDatabase.DataRecord.packedTime
            SondeMin(i).RecDate = WeatherDatabase.Ts2Dat(SondeMin(i).Tstamp)
            SondeMin(i).RecDateTZ = WeatherDatabase.Ts2DatTZ(SondeMin(i).Tstamp)

        End If
        'MAXI
        If Value >= SondeMax(i).ValSonde Then
            ' Example: with SondeMax(i) at 21.0, a reading of 21.4 replaces the value, Tstamp and
            ' both dates here, while 20.9 leaves all four unchanged.
            SondeMax(i).ValSonde = Value
            SondeMax(i).Tstamp = WeatherDatabase.DataRecord.packedTime
            SondeMax(i).RecDate = WeatherDatabase.Ts2Dat(SondeMax(i).Tstamp)
            SondeMax(i).RecDateTZ = WeatherDatabase.Ts2DatTZ(SondeMax(i).Tstamp)
        End If


        SondeAvg(i).ValSonde = Value


        SondeJour(i).ValSonde = Value

    End Sub
#End Region
#Region "MINMAX"
    ''' <summary>
    ''' Reloads the newest MiniMaxi row so that extremes reached earlier in the current period
    ''' survive a restart. Minimum and maximum are read for slots 1 to 13 and 26, and only the
    ''' maximum for slots 14 to 17. Averages and totals are not read because CalcAvg recomputes them
    ''' from the archive on every reading. Slots 27 to 30 come back zeroed, so their values restart
    ''' from the next readings.
    ''' </summary>
    Sub recup_minmax()


        Dim cmdeS As String
        ' Every failure ends in the Catch below, including a DBNull column that CSng or CULng
        ' cannot convert. Slots read before the failing column keep their values, later slots stay
        ' zeroed, and Get_MinMax is skipped, so CurrentRecord is left as it was.
        Try

            ' Reconnects only when the shared connection is not open; a failed reconnect surfaces
            ' as an exception from the command below and is logged.
            If WeatherDatabase.Connection.State <> Data.ConnectionState.Open Then WeatherDatabase.Connexion_DB()

            ' The table name is MiniMaxi followed by WeatherDatabase.I_table. Ordering by the
            ' first column, tstamp, descending with limit 1 returns only the most recent period
            ' row. The Reader.Item lookups below use names such as RecDate_t_in_mini whose case
            ' differs from this list; the ODBC reader falls back to a case-insensitive match, so
            ' only the spelling apart from case has to agree.
            cmdeS = "select tstamp,recdateutc,recdatetz , t_in_mini,TStamp_t_in_mini  ,recdate_t_in_mini ,recdateTZ_t_in_mini,t_in_maxi,TStamp_t_in_maxi,recdate_t_in_maxi  ,recdateTZ_t_in_maxi ,t_out_mini ,TStamp_t_out_mini ,recdate_t_out_mini ,recdateTZ_t_out_mini ,t_out_maxi ,TStamp_t_out_maxi ,recdate_t_out_maxi,recdateTZ_t_out_maxi,h_in_mini ,TStamp_h_in_mini,recdate_h_in_mini,recdateTZ_h_in_mini,h_in_maxi ,TStamp_h_in_maxi ,recdate_h_in_maxi ,recdateTZ_h_in_maxi,h_out_mini ,TStamp_h_out_mini,recdate_h_out_mini ,recdateTZ_h_out_mini,h_out_maxi ,TStamp_h_out_maxi,recdate_h_out_maxi ,recdateTZ_h_out_maxi ,chill_mini,TStamp_chill_mini ,recdate_chill_mini ,recdateTZ_chill_mini,chill_maxi,TStamp_chill_maxi ,recdate_chill_maxi,recdateTZ_chill_maxi,dew_mini,TStamp_dew_mini ,recdate_dew_mini ,recdateTZ_dew_mini,dew_maxi,TStamp_dew_maxi,recdate_dew_maxi,recdateTZ_dew_maxi,bar_mini,TStamp_bar_mini,recdate_bar_mini,recdateTZ_bar_mini,bar_maxi,TStamp_bar_maxi,recdate_bar_maxi,recdateTZ_bar_maxi,soil1temperature_mini,TStamp_soil1temperature_mini,recdate_soil1temperature_mini,recdateTZ_soil1temperature_mini,soil1temperature_maxi,TStamp_soil1temperature_maxi,recdate_soil1temperature_maxi,recdateTZ_soil1temperature_maxi,soil2temperature_mini,TStamp_soil2temperature_mini,recdate_soil2temperature_mini,recdateTZ_soil2temperature_mini,soil2temperature_maxi,TStamp_soil2temperature_maxi,recdate_soil2temperature_maxi,recdateTZ_soil2temperature_maxi,soil3temperature_mini,TStamp_soil3temperature_mini,recdate_soil3temperature_mini,recdateTZ_soil3temperature_mini,soil3temperature_maxi,TStamp_soil3temperature_maxi,recdate_soil3temperature_maxi,recdateTZ_soil3temperature_maxi,soil1moisture_mini,TStamp_soil1moisture_mini,recdate_soil1moisture_mini,recdateTZ_soil1moisture_mini,soil1moisture_maxi,TStamp_soil1moisture_maxi,recdate_soil1moisture_maxi,recdateTZ_soil1moisture_maxi,soil2moisture_mini,TStamp_soil2moisture_mini,recdate_soil2moisture_mini,recdateTZ_soil2moisture_mini,soil2moisture_maxi,TStamp_soil2moisture_maxi,recdate_soil2moisture_maxi,recdateTZ_soil2moisture_maxi,soil3moisture_mini,TStamp_soil3moisture_mini,recdate_soil3moisture_mini,recdateTZ_soil3moisture_mini,soil3moisture_maxi,TStamp_soil3moisture_maxi,recdate_soil3moisture_maxi,recdateTZ_soil3moisture_maxi,vent_maxi,TStamp_vent_maxi ,recdate_vent_maxi,recdateTZ_vent_maxi,Gust_maxi,TStamp_Gust_maxi,recdate_Gust_maxi,recdateTZ_Gust_maxi,UV_maxi,TStamp_UV_maxi,recdate_UV_maxi,recdateTZ_UV_maxi,SolarRad_maxi,TStamp_SolarRad_maxi,recdate_SolarRad_maxi,recdateTZ_SolarRad_maxi,Rain_jour ,t_in_moy,t_out_moy,h_in_moy,h_out_moy,chill_moy,dew_moy,bar_moy,vent_moy,gust_moy,heat_mini,TStamp_heat_mini,recdate_heat_mini,recdateTZ_heat_mini,heat_maxi,TStamp_heat_maxi,recdate_heat_maxi,recdateTZ_heat_maxi,UV_Dose_jour,SolarRad_Jour,ET_jour,WindRun_Jour,DegDayHeat_Jour,DegDayCool_Jour from MiniMaxi" & WeatherDatabase.I_table & " order by 1 desc limit 1"
            cmd = New OdbcCommand(cmdeS, WeatherDatabase.Connection)
            Reader = cmd.ExecuteReader
            ' With no stored row nothing is resized or loaded here. Charge_MinMax then finds
            ' CurrentRecord.RecDateTZ at 0 and opens the first row itself.
            If Reader.Read Then
                ' ReDim without Preserve discards whatever the arrays held, so every slot not read
                ' below starts at zero with Tstamp 0. A bound of 30 covers indices 0 to 30, the
                ' highest slot UpdateMinMax uses.
                ReDim Sonde(30)
                ReDim SondeMin(30)
                ReDim SondeMax(30)
                ReDim SondeJour(30)
                ReDim SondeAvg(30)
                ' Slot 1 pairs with the t_in columns, and the same four-field pattern repeats for
                ' each slot. This slot-to-column pairing must match the one UpdateMinMax writes;
                ' otherwise a restart reloads a stored value into a different slot.
                SondeMin(1).ValSonde = CSng(Reader.Item("t_in_mini"))
                SondeMin(1).RecDate = CULng(Reader.Item("RecDate_t_in_mini"))
                SondeMin(1).RecDateTZ = CULng(Reader.Item("RecDatetz_t_in_mini"))
                SondeMin(1).Tstamp = CULng(Reader.Item("tstamp_t_in_mini"))

                SondeMax(1).ValSonde = CSng(Reader.Item("t_in_maxi"))
                SondeMax(1).RecDate = CULng(Reader.Item("RecDate_t_in_maxi"))
                SondeMax(1).RecDateTZ = CULng(Reader.Item("RecDatetz_t_in_maxi"))
                SondeMax(1).Tstamp = CULng(Reader.Item("tstamp_t_in_maxi"))

                SondeMin(2).ValSonde = CSng(Reader.Item("t_out_mini"))
                SondeMin(2).RecDate = CULng(Reader.Item("RecDate_t_out_mini"))
                SondeMin(2).RecDateTZ = CULng(Reader.Item("RecDatetz_t_out_mini"))
                SondeMin(2).Tstamp = CULng(Reader.Item("tstamp_t_out_mini"))

                SondeMax(2).ValSonde = CSng(Reader.Item("t_out_maxi"))
                SondeMax(2).RecDate = CULng(Reader.Item("RecDate_t_out_maxi"))
                SondeMax(2).RecDateTZ = CULng(Reader.Item("RecDatetz_t_out_maxi"))
                SondeMax(2).Tstamp = CULng(Reader.Item("tstamp_t_out_maxi"))

                SondeMin(3).ValSonde = CSng(Reader.Item("h_in_mini"))
                SondeMin(3).RecDate = CULng(Reader.Item("RecDate_h_in_mini"))
                SondeMin(3).RecDateTZ = CULng(Reader.Item("RecDatetz_h_in_mini"))
                SondeMin(3).Tstamp = CULng(Reader.Item("tstamp_h_in_mini"))

                SondeMax(3).ValSonde = CSng(Reader.Item("h_in_maxi"))
                SondeMax(3).RecDate = CULng(Reader.Item("RecDate_h_in_maxi"))
                SondeMax(3).RecDateTZ = CULng(Reader.Item("RecDatetz_h_in_maxi"))
                SondeMax(3).Tstamp = CULng(Reader.Item("tstamp_h_in_maxi"))

                SondeMin(4).ValSonde = CSng(Reader.Item("h_out_mini"))
                SondeMin(4).RecDate = CULng(Reader.Item("RecDate_h_out_mini"))
                SondeMin(4).RecDateTZ = CULng(Reader.Item("RecDatetz_h_out_mini"))
                SondeMin(4).Tstamp = CULng(Reader.Item("tstamp_h_out_mini"))

                SondeMax(4).ValSonde = CSng(Reader.Item("h_out_maxi"))
                SondeMax(4).RecDate = CULng(Reader.Item("RecDate_h_out_maxi"))
                SondeMax(4).RecDateTZ = CULng(Reader.Item("RecDatetz_h_out_maxi"))
                SondeMax(4).Tstamp = CULng(Reader.Item("tstamp_h_out_maxi"))

                SondeMin(5).ValSonde = CSng(Reader.Item("chill_mini"))
                SondeMin(5).RecDate = CULng(Reader.Item("RecDate_chill_mini"))
                SondeMin(5).RecDateTZ = CULng(Reader.Item("RecDatetz_chill_mini"))
                SondeMin(5).Tstamp = CULng(Reader.Item("tstamp_chill_mini"))


                SondeMax(5).ValSonde = CSng(Reader.Item("chill_maxi"))
                SondeMax(5).RecDate = CULng(Reader.Item("RecDate_chill_maxi"))
                SondeMax(5).RecDateTZ = CULng(Reader.Item("RecDatetz_chill_maxi"))
                SondeMax(5).Tstamp = CULng(Reader.Item("tstamp_chill_maxi"))


                SondeMin(6).ValSonde = CSng(Reader.Item("dew_mini"))
                SondeMin(6).RecDate = CULng(Reader.Item("RecDate_dew_mini"))
                SondeMin(6).RecDateTZ = CULng(Reader.Item("RecDatetz_dew_mini"))
                SondeMin(6).Tstamp = CULng(Reader.Item("tstamp_dew_mini"))

                SondeMax(6).ValSonde = CSng(Reader.Item("dew_maxi"))
                SondeMax(6).RecDate = CULng(Reader.Item("RecDate_dew_maxi"))
                SondeMax(6).RecDateTZ = CULng(Reader.Item("RecDatetz_dew_maxi"))
                SondeMax(6).Tstamp = CULng(Reader.Item("tstamp_dew_maxi"))


                SondeMin(7).ValSonde = CSng(Reader.Item("bar_mini"))
                SondeMin(7).RecDate = CULng(Reader.Item("RecDate_bar_mini"))
                SondeMin(7).RecDateTZ = CULng(Reader.Item("RecDatetz_bar_mini"))
                SondeMin(7).Tstamp = CULng(Reader.Item("tstamp_bar_mini"))

                SondeMax(7).ValSonde = CSng(Reader.Item("bar_maxi"))
                SondeMax(7).RecDate = CULng(Reader.Item("RecDate_bar_maxi"))
                SondeMax(7).RecDateTZ = CULng(Reader.Item("RecDatetz_bar_maxi"))
                SondeMax(7).Tstamp = CULng(Reader.Item("tstamp_bar_maxi"))


                SondeMin(8).ValSonde = CSng(Reader.Item("soil1temperature_mini"))
                SondeMin(8).RecDate = CULng(Reader.Item("RecDate_soil1temperature_mini"))
                SondeMin(8).RecDateTZ = CULng(Reader.Item("RecDatetz_soil1temperature_mini"))
                SondeMin(8).Tstamp = CULng(Reader.Item("tstamp_soil1temperature_mini"))


                SondeMax(8).ValSonde = CSng(Reader.Item("soil1temperature_maxi"))
                SondeMax(8).RecDate = CULng(Reader.Item("RecDate_soil1temperature_maxi"))
                SondeMax(8).RecDateTZ = CULng(Reader.Item("RecDatetz_soil1temperature_maxi"))
                SondeMax(8).Tstamp = CULng(Reader.Item("tstamp_soil1temperature_maxi"))

                SondeMin(9).ValSonde = CSng(Reader.Item("soil2temperature_mini"))
                SondeMin(9).RecDate = CULng(Reader.Item("RecDate_soil2temperature_mini"))
                SondeMin(9).RecDateTZ = CULng(Reader.Item("RecDatetz_soil2temperature_mini"))
                SondeMin(9).Tstamp = CULng(Reader.Item("tstamp_soil2temperature_mini"))

                SondeMax(9).ValSonde = CSng(Reader.Item("soil2temperature_maxi"))
                SondeMax(9).RecDate = CULng(Reader.Item("RecDate_soil2temperature_maxi"))
                SondeMax(9).RecDateTZ = CULng(Reader.Item("RecDatetz_soil2temperature_maxi"))
                SondeMax(9).Tstamp = CULng(Reader.Item("tstamp_soil2temperature_maxi"))


                SondeMin(10).ValSonde = CSng(Reader.Item("soil3temperature_mini"))
                SondeMin(10).RecDate = CULng(Reader.Item("RecDate_soil3temperature_mini"))
                SondeMin(10).RecDateTZ = CULng(Reader.Item("RecDatetz_soil3temperature_mini"))
                SondeMin(10).Tstamp = CULng(Reader.Item("tstamp_soil3temperature_mini"))

                SondeMax(10).ValSonde = CSng(Reader.Item("soil3temperature_maxi"))
                SondeMax(10).RecDate = CULng(Reader.Item("RecDate_soil3temperature_maxi"))
                SondeMax(10).RecDateTZ = CULng(Reader.Item("RecDatetz_soil3temperature_maxi"))
                SondeMax(10).Tstamp = CULng(Reader.Item("tstamp_soil3temperature_maxi"))

                SondeMin(11).ValSonde = CSng(Reader.Item("soil1moisture_mini"))
                SondeMin(11).RecDate = CULng(Reader.Item("RecDate_soil1moisture_mini"))
                SondeMin(11).RecDateTZ = CULng(Reader.Item("RecDatetz_soil1moisture_mini"))
                SondeMin(11).Tstamp = CULng(Reader.Item("tstamp_soil1moisture_mini"))


                SondeMax(11).ValSonde = CSng(Reader.Item("soil1moisture_maxi"))
                SondeMax(11).RecDate = CULng(Reader.Item("RecDate_soil1moisture_maxi"))
                SondeMax(11).RecDateTZ = CULng(Reader.Item("RecDatetz_soil1moisture_maxi"))
                SondeMax(11).Tstamp = CULng(Reader.Item("tstamp_soil1moisture_maxi"))

                SondeMin(12).ValSonde = CSng(Reader.Item("soil2moisture_mini"))
                SondeMin(12).RecDate = CULng(Reader.Item("RecDate_soil2moisture_mini"))
                SondeMin(12).RecDateTZ = CULng(Reader.Item("RecDatetz_soil2moisture_mini"))
                SondeMin(12).Tstamp = CULng(Reader.Item("tstamp_soil2moisture_mini"))

                SondeMax(12).ValSonde = CSng(Reader.Item("soil2moisture_maxi"))
                SondeMax(12).RecDate = CULng(Reader.Item("RecDate_soil2moisture_maxi"))
                SondeMax(12).RecDateTZ = CULng(Reader.Item("RecDatetz_soil2moisture_maxi"))
                SondeMax(12).Tstamp = CULng(Reader.Item("tstamp_soil2moisture_maxi"))

                SondeMin(13).ValSonde = CSng(Reader.Item("soil3moisture_mini"))
                SondeMin(13).RecDate = CULng(Reader.Item("RecDate_soil3moisture_mini"))
                SondeMin(13).RecDateTZ = CULng(Reader.Item("RecDatetz_soil3moisture_mini"))
                SondeMin(13).Tstamp = CULng(Reader.Item("tstamp_soil3moisture_mini"))

                SondeMax(13).ValSonde = CSng(Reader.Item("soil3moisture_maxi"))
                SondeMax(13).RecDate = CULng(Reader.Item("RecDate_soil3moisture_maxi"))
                SondeMax(13).RecDateTZ = CULng(Reader.Item("RecDatetz_soil3moisture_maxi"))
                SondeMax(13).Tstamp = CULng(Reader.Item("tstamp_soil3moisture_maxi"))

                ' From slot 14 on, only maxima are read back. SondeMin(14) to SondeMin(17) stay
                ' zeroed with Tstamp 0, so traite_Sonde seeds them from the next reading.
                SondeMax(14).ValSonde = CSng(Reader.Item("vent_maxi"))
                SondeMax(14).RecDate = CULng(Reader.Item("RecDate_vent_maxi"))
                SondeMax(14).RecDateTZ = CULng(Reader.Item("RecDatetz_vent_maxi"))
                SondeMax(14).Tstamp = CULng(Reader.Item("tstamp_vent_maxi"))


                SondeMax(15).ValSonde = CSng(Reader.Item("gust_maxi"))
                SondeMax(15).RecDate = CULng(Reader.Item("RecDate_gust_maxi"))
                SondeMax(15).RecDateTZ = CULng(Reader.Item("RecDatetz_gust_maxi"))
                SondeMax(15).Tstamp = CULng(Reader.Item("tstamp_gust_maxi"))

                SondeMax(16).ValSonde = CSng(Reader.Item("uv_maxi"))
                SondeMax(16).RecDate = CULng(Reader.Item("RecDate_uv_maxi"))
                SondeMax(16).RecDateTZ = CULng(Reader.Item("RecDatetz_uv_maxi"))
                SondeMax(16).Tstamp = CULng(Reader.Item("tstamp_uv_maxi"))


                SondeMax(17).ValSonde = CSng(Reader.Item("solarrad_maxi"))
                SondeMax(17).RecDate = CULng(Reader.Item("RecDate_solarrad_maxi"))
                SondeMax(17).RecDateTZ = CULng(Reader.Item("RecDatetz_solarrad_maxi"))
                SondeMax(17).Tstamp = CULng(Reader.Item("tstamp_solarrad_maxi"))

                ' Slot 26 is the only slot above 17 reloaded here, in both directions, from
                ' heat_mini and heat_maxi.
                SondeMin(26).ValSonde = CSng(Reader.Item("heat_mini"))
                SondeMin(26).RecDate = CULng(Reader.Item("RecDate_heat_mini"))
                SondeMin(26).RecDateTZ = CULng(Reader.Item("RecDatetz_heat_mini"))
                SondeMin(26).Tstamp = CULng(Reader.Item("tstamp_heat_mini"))

                SondeMax(26).ValSonde = CSng(Reader.Item("heat_maxi"))
                SondeMax(26).RecDate = CULng(Reader.Item("RecDate_heat_maxi"))
                SondeMax(26).RecDateTZ = CULng(Reader.Item("RecDatetz_heat_maxi"))
                SondeMax(26).Tstamp = CULng(Reader.Item("tstamp_heat_maxi"))

                ' Sets CurrentRecord from the stored row so later UPDATEs target it. While
                ' CurrentRecord.Tstamp is still 0, the filter in Get_MinMax matches every row and
                ' the newest is taken. Get_MinMax puts its own reader in Reader, so this one is
                ' closed first.
                Reader.Close()
                Get_MinMax()
            End If
        Catch ex As Exception
            ' Only logged; the caller continues with whatever was loaded before the failure.
            WeatherDatabase.WriteLog("recup_minmax" & vbCr & ex.ToString & vbCr)
        End Try
        ' Without a connection no reader may have been opened yet.
        If Reader IsNot Nothing Then Reader.Close()

    End Sub
    ''' <summary>
    ''' Applies the current WeatherDatabase.DataRecord to the period state by comparing, as text,
    ''' the first eight characters of CurrentRecord.RecDateTZ with those of the reading's recdateTZ.
    ''' A lower stored prefix starts a new period row; an equal or higher one updates the running
    ''' extremes. CalcAvg and UpdateMinMax run afterwards in every case, even when the block before
    ''' them threw, so the stored row is rewritten on each reading.
    ''' </summary>
    Public Sub Charge_MinMax()

        Dim recDATEtmp As String

        ' With no current row the compared prefix is eight spaces. A space compares lower than a
        ' digit, so the first reading takes the new-row branch below.
        If CurrentRecord.RecDateTZ = 0 Then
            recDATEtmp = "        "
        Else
            ' Only the leading eight characters matter, so readings whose recdateTZ shares them
            ' with the row's own RecDateTZ count as the same period whatever their remaining
            ' digits. This sits outside the Try, so a value with fewer than eight digits throws
            ' out of Charge_MinMax.
            recDATEtmp = CurrentRecord.RecDateTZ.ToString.Substring(0, 8)
        End If
        Try
            ' Same period: ReDim Preserve keeps every loaded minimum and maximum while making sure
            ' each array exists and reaches index 40. On a Nothing array Preserve simply creates a
            ' new one, so traite_Sonde below never indexes a missing array in this case.
            If recDATEtmp = WeatherDatabase.DataRecord.recdateTZ.ToString.Substring(0, 8) Then
                ReDim Preserve Sonde(40)
                ReDim Preserve SondeMin(40)
                ReDim Preserve SondeMax(40)
                ReDim Preserve SondeJour(40)
                ReDim Preserve SondeAvg(40)
            End If
            ' insertion du tstamp  
            If recDATEtmp < WeatherDatabase.DataRecord.recdateTZ.ToString.Substring(0, 8) Then

                ' A lower stored prefix means a new period. ReDim without Preserve zeroes every
                ' slot before the reading seeds them. Example: a stored prefix lower than the
                ' reading's selects this branch, while an identical prefix selects traite_Sonde. A
                ' stored prefix higher than the reading's also falls to traite_Sonde, using
                ' whatever arrays already exist.
                ReDim Sonde(40)
                ReDim SondeMin(40)
                ReDim SondeMax(40)
                ReDim SondeJour(40)
                ReDim SondeAvg(40)

                ' CurrentRecord must hold the new key before InsertMinMax, which writes it as the
                ' row's Tstamp. It must also be set before CalcAvg, which sums the archive only
                ' from this Tstamp on, so the period's totals restart at the first reading.
                CurrentRecord.Tstamp = WeatherDatabase.DataRecord.packedTime
                CurrentRecord.RecDate = WeatherDatabase.Ts2Dat(CurrentRecord.Tstamp)
                CurrentRecord.RecDateTZ = WeatherDatabase.Ts2DatTZ(CurrentRecord.Tstamp)
                ' Anything InsertMinMax throws outside its own Try, such as a failed USE
                ' statement, lands in the empty Catch below. Every Init_Sonde call is then
                ' skipped, and UpdateMinMax writes the zeroed slots.
                InsertMinMax()
                ' The slot number is the index into the arrays UpdateMinMax writes, so passing a
                ' field under another number changes which column it reaches.
                Init_Sonde(WeatherDatabase.DataRecord.insideTemp, 1)
                Init_Sonde(WeatherDatabase.DataRecord.outsideTemp, 2)
                Init_Sonde(WeatherDatabase.DataRecord.insideHum, 3)
                Init_Sonde(WeatherDatabase.DataRecord.outsideHum, 4)
                Init_Sonde(WeatherDatabase.DataRecord.windchill, 5)
                Init_Sonde(WeatherDatabase.DataRecord.prose, 6)
                Init_Sonde(WeatherDatabase.DataRecord.sealevelpressure, 7)
                Init_Sonde(WeatherDatabase.DataRecord.soil1temperature, 8)
                Init_Sonde(WeatherDatabase.DataRecord.soil1moisture, 11)
                Init_Sonde(WeatherDatabase.DataRecord.soil2temperature, 9)
                Init_Sonde(WeatherDatabase.DataRecord.soil2moisture, 12)
                Init_Sonde(WeatherDatabase.DataRecord.soil3temperature, 10)
                Init_Sonde(WeatherDatabase.DataRecord.soil3moisture, 13)
                Init_Sonde(WeatherDatabase.DataRecord.windSpeed, 14)
                Init_Sonde(WeatherDatabase.DataRecord.hiWindSpeed, 15)
                Init_Sonde(WeatherDatabase.DataRecord.hiUV, 16)
                Init_Sonde(WeatherDatabase.DataRecord.hisolarRad, 17)
                Init_Sonde(WeatherDatabase.DataRecord.solarRad, 18)
                Init_Sonde(WeatherDatabase.DataRecord.rain, 18)
                Init_Sonde(WeatherDatabase.DataRecord.UV, 19)
                Init_Sonde(WeatherDatabase.DataRecord.ET, 20)
                Init_Sonde(WeatherDatabase.DataRecord.hiUV, 21)
                Init_Sonde(WeatherDatabase.DataRecord.degdaysheating, 22)
                Init_Sonde(WeatherDatabase.DataRecord.degdayscooling, 23)
                Init_Sonde(WeatherDatabase.DataRecord.windrun, 24)
                Init_Sonde(WeatherDatabase.DataRecord.outheatindex, 26)
                Init_Sonde(WeatherDatabase.DataRecord.hiTHSW, 27)
                Init_Sonde(WeatherDatabase.DataRecord.lowTHSW, 28)
                Init_Sonde(WeatherDatabase.DataRecord.hiTHW, 29)
                Init_Sonde(WeatherDatabase.DataRecord.lowTHW, 30)

            Else
                ' *********traitement 
                traite_Sonde(WeatherDatabase.DataRecord.insideTemp, 1)
                ' Each field goes through traite_Sonde, so a stored extreme changes only when the
                ' reading is lower than or equal to the minimum, or higher than or equal to the
                ' maximum.
                traite_Sonde(WeatherDatabase.DataRecord.outsideTemp, 2)
                traite_Sonde(WeatherDatabase.DataRecord.insideHum, 3)
                traite_Sonde(WeatherDatabase.DataRecord.outsideHum, 4)
                traite_Sonde(WeatherDatabase.DataRecord.windchill, 5)
                traite_Sonde(WeatherDatabase.DataRecord.prose, 6)
                traite_Sonde(WeatherDatabase.DataRecord.sealevelpressure, 7)
                traite_Sonde(WeatherDatabase.DataRecord.soil1temperature, 8)
                traite_Sonde(WeatherDatabase.DataRecord.soil1moisture, 11)
                traite_Sonde(WeatherDatabase.DataRecord.soil2temperature, 9)
                traite_Sonde(WeatherDatabase.DataRecord.soil2moisture, 12)
                traite_Sonde(WeatherDatabase.DataRecord.soil3temperature, 10)
                traite_Sonde(WeatherDatabase.DataRecord.soil3moisture, 13)
                traite_Sonde(WeatherDatabase.DataRecord.windSpeed, 14)
                traite_Sonde(WeatherDatabase.DataRecord.hiWindSpeed, 15)
                traite_Sonde(WeatherDatabase.DataRecord.hiUV, 16)
                traite_Sonde(WeatherDatabase.DataRecord.hisolarRad, 17)
                traite_Sonde(WeatherDatabase.DataRecord.solarRad, 18)
                traite_Sonde(WeatherDatabase.DataRecord.rain, 18)
                traite_Sonde(WeatherDatabase.DataRecord.UV, 19)
                traite_Sonde(WeatherDatabase.DataRecord.ET, 20)
                traite_Sonde(WeatherDatabase.DataRecord.hiUV, 21)
                traite_Sonde(WeatherDatabase.DataRecord.degdaysheatingdaily, 23)
                traite_Sonde(WeatherDatabase.DataRecord.degdayscoolingdaily, 24)
                traite_Sonde(WeatherDatabase.DataRecord.windrun, 25)
                traite_Sonde(WeatherDatabase.DataRecord.outheatindex, 26)
                traite_Sonde(WeatherDatabase.DataRecord.hiTHSW, 27)
                traite_Sonde(WeatherDatabase.DataRecord.lowTHSW, 28)
                traite_Sonde(WeatherDatabase.DataRecord.hiTHW, 29)
                traite_Sonde(WeatherDatabase.DataRecord.lowTHW, 30)

            End If
        Catch ex As Exception
        End Try
        ' Runs after either branch, and after a swallowed exception. Averages and totals are
        ' recomputed from the archive, then UpdateMinMax writes minimums, maximums and these
        ' figures back to the row keyed by CurrentRecord.Tstamp.
        CalcAvg()
        UpdateMinMax()

    End Sub
    ''' <summary>
    ''' Creates the period row holding only its three key columns; UpdateMinMax fills the rest later
    ''' in the same Charge_MinMax call. The connection check and the USE statement sit outside the
    ''' Try, so their failures reach the caller.
    ''' </summary>
    Private Sub InsertMinMax()
        ''******************CREATION DE LA LIGNE************************
        Dim CmdeMini As String
        CmdeMini = ""
        If WeatherDatabase.Connection.State <> Data.ConnectionState.Open Then WeatherDatabase.Connexion_DB()
        ' The database is selected with USE before the statement only for a driver whose name
        ' starts with My; other drivers use the connection as it is. I_drv needs at least two
        ' characters for this Substring.
        If WeatherDatabase.I_drv.Substring(0, 2) = "My" Then
            Dim cmdeS As String
            cmdeS = " USE " & WeatherDatabase.I_db
            cmd = New OdbcCommand(cmdeS, WeatherDatabase.Connection)
            cmd.ExecuteNonQuery()
        End If
        ' The three values are written as unquoted numbers taken from CurrentRecord, so the key
        ' columns are expected to be numeric.
        CmdeMini = "INSERT INTO  MiniMaxi" & WeatherDatabase.I_table & " (Tstamp,recdateUTC,recdateTZ ) VALUES (" & CStr(CurrentRecord.Tstamp) & "," & CurrentRecord.RecDate.ToString & "," & CurrentRecord.RecDateTZ.ToString & "); "
        Try
            cmd = New OdbcCommand(CmdeMini, WeatherDatabase.Connection)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' If the INSERT fails, for instance because a row with this Tstamp already exists,
            ' that row is deleted and the INSERT is repeated once, so the period restarts from a
            ' bare row. Example: a leftover row with Tstamp T and old extremes is replaced by a
            ' row holding only T and its two dates.
            Dim cmdeS As String
            cmdeS = "DELETE FROM MiniMaxi" & WeatherDatabase.I_table & " WHERE Tstamp = " & CStr(CurrentRecord.Tstamp) & " ;"
            Try
                cmd = New OdbcCommand(cmdeS, WeatherDatabase.Connection)
                cmd.ExecuteNonQuery()
                cmd = New OdbcCommand(CmdeMini, WeatherDatabase.Connection)
                cmd.ExecuteNonQuery()
            Catch EXC As Exception
                ' A failed retry is only logged. Charge_MinMax still goes on to Init_Sonde and
                ' UpdateMinMax, whose UPDATE affects no row if none with this Tstamp exists,
                ' without raising an error.
                WeatherDatabase.WriteLog(Now.ToString & "Minimaxi création ligne " & vbCr & CmdeMini & vbCr & EXC.ToString)
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Rewrites every tracked column of the row whose tstamp equals CurrentRecord.Tstamp from the
    ''' module arrays. Extremes and their times come from SondeMin and SondeMax, and averages and
    ''' period totals from SondeAvg and SondeJour as CalcAvg left them. A failure triggers one
    ''' reconnect-and-retry cycle, and a second failure sets WeatherDatabase.HS.
    ''' </summary>
    Private Sub UpdateMinMax()
        Dim cmdeS As String
        Dim CmdeMini As String
        CmdeMini = ""
        If WeatherDatabase.Connection.State <> Data.ConnectionState.Open Then WeatherDatabase.Connexion_DB()
        Try
            If WeatherDatabase.I_drv.Substring(0, 2) = "My" Then
              
                cmdeS = " USE " & WeatherDatabase.I_db
                cmd = New OdbcCommand(cmdeS, WeatherDatabase.Connection)
                cmd.ExecuteNonQuery()
            End If

            ' Column order in this text does not matter, but each slot index has to match the one
            ' recup_minmax reads back for the same column. Slots up to 30 are indexed, so the
            ' arrays must already reach that bound. ET_jour and both degree-day totals go through
            ' FormatDecimal4; every other value, timestamps included, goes through FormatDecimal1.
            CmdeMini = "UPDATE MiniMaxi" & WeatherDatabase.I_table & "  SET " & _
            "t_in_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(1).ValSonde) & " ," & _
            "TStamp_t_in_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(1).Tstamp) & " ," & _
            "recdate_t_in_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(1).RecDate) & " ," & _
            "recdateTZ_t_in_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(1).RecDateTZ) & " ," & _
             "t_in_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(1).ValSonde) & " ," & _
            "TStamp_t_in_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(1).Tstamp) & " ," & _
            "recdate_t_in_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(1).RecDate) & " ," & _
            "recdateTZ_t_in_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(1).RecDateTZ) & " ," & _
             "t_out_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(2).ValSonde) & " ," & _
            "TStamp_t_out_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(2).Tstamp) & " ," & _
            "recdate_t_out_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(2).RecDate) & " ," & _
            "recdateTZ_t_out_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(2).RecDateTZ) & " ," & _
             "t_out_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(2).ValSonde) & " ," & _
            "TStamp_t_out_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(2).Tstamp) & " ," & _
            "recdate_t_out_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(2).RecDate) & " ," & _
            "recdateTZ_t_out_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(2).RecDateTZ) & " ," & _
            "h_in_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(3).ValSonde) & " ," & _
            "TStamp_h_in_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(3).Tstamp) & " ," & _
            "recdate_h_in_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(3).RecDate) & " ," & _
            "recdateTZ_h_in_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(3).RecDateTZ) & " ," & _
             "h_in_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(3).ValSonde) & " ," & _
            "TStamp_h_in_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(3).Tstamp) & " ," & _
            "recdate_h_in_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(3).RecDate) & " ," & _
            "recdateTZ_h_in_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(3).RecDateTZ) & " ," & _
                    "h_out_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(4).ValSonde) & " ," & _
            "TStamp_h_out_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(4).Tstamp) & " ," & _
            "recdate_h_out_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(4).RecDate) & " ," & _
            "recdateTZ_h_out_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(4).RecDateTZ) & " ," & _
            "h_out_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(4).ValSonde) & " ," & _
            "TStamp_h_out_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(4).Tstamp) & " ," & _
            "recdate_h_out_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(4).RecDate) & " ," & _
            "recdateTZ_h_out_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(4).RecDateTZ) & " ," & _
            "chill_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(5).ValSonde) & " ," & _
            "TStamp_chill_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(5).Tstamp) & " ," & _
            "recdate_chill_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(5).RecDate) & " ," & _
            "recdateTZ_chill_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(5).RecDateTZ) & " ," & _
            "chill_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(5).ValSonde) & " ," & _
            "TStamp_chill_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(5).Tstamp) & " ," & _
            "recdate_chill_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(5).RecDate) & " ," & _
            "recdateTZ_chill_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(5).RecDateTZ) & " ," & _
            "dew_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(6).ValSonde) & " ," & _
            "TStamp_dew_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(6).Tstamp) & " ," & _
            "recdate_dew_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(6).RecDate) & " ," & _
            "recdateTZ_dew_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(6).RecDateTZ) & " ," & _
             "dew_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(6).ValSonde) & " ," & _
            "TStamp_dew_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(6).Tstamp) & " ," & _
            "recdate_dew_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(6).RecDate) & " ," & _
            "recdateTZ_dew_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(6).RecDateTZ) & " ," & _
            "bar_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(7).ValSonde) & " ," & _
            "TStamp_bar_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(7).Tstamp) & " ," & _
            "recdate_bar_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(7).RecDate) & " ," & _
            "recdateTZ_bar_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(7).RecDateTZ) & " ," & _
            "bar_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(7).ValSonde) & " ," & _
            "TStamp_bar_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(7).Tstamp) & " ," & _
            "recdate_bar_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(7).RecDate) & " ," & _
            "recdateTZ_bar_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(7).RecDateTZ) & " ," & _
             "soil1temperature_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(8).ValSonde) & " ," & _
            "TStamp_soil1temperature_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(8).Tstamp) & " ," & _
            "recdate_soil1temperature_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(8).RecDate) & " ," & _
            "recdateTZ_soil1temperature_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(8).RecDateTZ) & " ," & _
             "soil1temperature_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(8).ValSonde) & " ," & _
            "TStamp_soil1temperature_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(8).Tstamp) & " ," & _
            "recdate_soil1temperature_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(8).RecDate) & " ," & _
            "recdateTZ_soil1temperature_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(8).RecDateTZ) & " ," & _
              "soil2temperature_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(9).ValSonde) & " ," & _
            "TStamp_soil2temperature_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(9).Tstamp) & " ," & _
            "recdate_soil2temperature_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(9).RecDate) & " ," & _
            "recdateTZ_soil2temperature_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(9).RecDateTZ) & " ," & _
             "soil2temperature_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(9).ValSonde) & " ," & _
            "TStamp_soil2temperature_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(9).Tstamp) & " ," & _
            "recdate_soil2temperature_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(9).RecDate) & " ," & _
            "recdateTZ_soil2temperature_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(9).RecDateTZ) & " ," & _
             "soil3temperature_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(10).ValSonde) & " ," & _
            "TStamp_soil3temperature_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(10).Tstamp) & " ," & _
            "recdate_soil3temperature_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(10).RecDate) & " ," & _
            "recdateTZ_soil3temperature_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(10).RecDateTZ) & " ," & _
             "soil3temperature_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(10).ValSonde) & " ," & _
            "TStamp_soil3temperature_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(10).Tstamp) & " ," & _
            "recdate_soil3temperature_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(10).RecDate) & " ," & _
            "recdateTZ_soil3temperature_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(10).RecDateTZ) & " ," & _
            "soil1moisture_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(11).ValSonde) & " ," & _
            "TStamp_soil1moisture_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(11).Tstamp) & " ," & _
            "recdate_soil1moisture_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(11).RecDate) & " ," & _
            "recdateTZ_soil1moisture_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(11).RecDateTZ) & " ," & _
             "soil1moisture_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(11).ValSonde) & " ," & _
            "TStamp_soil1moisture_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(11).Tstamp) & " ," & _
            "recdate_soil1moisture_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(11).RecDate) & " ," & _
            "recdateTZ_soil1moisture_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(11).RecDateTZ) & " ," & _
                 "soil2moisture_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(12).ValSonde) & " ," & _
            "TStamp_soil2moisture_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(12).Tstamp) & " ," & _
            "recdate_soil2moisture_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(12).RecDate) & " ," & _
            "recdateTZ_soil2moisture_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(12).RecDateTZ) & " ," & _
             "soil2moisture_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(12).ValSonde) & " ," & _
            "TStamp_soil2moisture_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(12).Tstamp) & " ," & _
            "recdate_soil2moisture_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(12).RecDate) & " ," & _
            "recdateTZ_soil2moisture_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(12).RecDateTZ) & " ," & _
             "soil3moisture_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(13).ValSonde) & " ," & _
            "TStamp_soil3moisture_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(13).Tstamp) & " ," & _
            "recdate_soil3moisture_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(13).RecDate) & " ," & _
            "recdateTZ_soil3moisture_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(13).RecDateTZ) & " ," & _
             "soil3moisture_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(13).ValSonde) & " ," & _
            "TStamp_soil3moisture_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(13).Tstamp) & " ," & _
            "recdate_soil3moisture_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(13).RecDate) & " ," & _
            "recdateTZ_soil3moisture_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(13).RecDateTZ) & " ," & _
            "vent_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(14).ValSonde) & " ," & _
            "TStamp_vent_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(14).Tstamp) & " ," & _
            "recdate_vent_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(14).RecDate) & " ," & _
            "recdateTZ_vent_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(14).RecDateTZ) & " ," & _
            "Gust_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(15).ValSonde) & " ," & _
            "TStamp_Gust_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(15).Tstamp) & " ," & _
            "recdate_Gust_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(15).RecDate) & " ," & _
            "recdateTZ_Gust_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(15).RecDateTZ) & " ," & _
            "UV_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(16).ValSonde) & " ," & _
            "TStamp_UV_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(16).Tstamp) & " ," & _
            "recdate_UV_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(16).RecDate) & " ," & _
            "recdateTZ_UV_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(16).RecDateTZ) & " ," & _
            "SolarRad_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(17).ValSonde) & " ," & _
            "TStamp_SolarRad_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(17).Tstamp) & " ," & _
            "recdate_SolarRad_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(17).RecDate) & " ," & _
            "recdateTZ_SolarRad_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(17).RecDateTZ) & " ," & _
            "Rain_jour = " & WeatherDatabase.FormatDecimal1(SondeJour(18).ValSonde) & " ," & _
            "t_in_moy = " & WeatherDatabase.FormatDecimal1(SondeAvg(1).ValSonde) & " ," & _
            "t_out_moy = " & WeatherDatabase.FormatDecimal1(SondeAvg(2).ValSonde) & " ," & _
            "h_in_moy = " & WeatherDatabase.FormatDecimal1(SondeAvg(3).ValSonde) & " ," & _
            "h_out_moy = " & WeatherDatabase.FormatDecimal1(SondeAvg(4).ValSonde) & " ," & _
            "chill_moy = " & WeatherDatabase.FormatDecimal1(SondeAvg(5).ValSonde) & " ," & _
            "dew_moy = " & WeatherDatabase.FormatDecimal1(SondeAvg(6).ValSonde) & " ," & _
            "bar_moy = " & WeatherDatabase.FormatDecimal1(SondeAvg(7).ValSonde) & " ," & _
            "vent_moy = " & WeatherDatabase.FormatDecimal1(SondeAvg(14).ValSonde) & " ," & _
            "gust_moy = " & WeatherDatabase.FormatDecimal1(SondeAvg(15).ValSonde) & " ," & _
               "heat_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(26).ValSonde) & " ," & _
            "TStamp_heat_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(26).Tstamp) & " ," & _
            "recdate_heat_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(26).RecDate) & " ," & _
            "recdateTZ_heat_mini = " & WeatherDatabase.FormatDecimal1(SondeMin(26).RecDateTZ) & " ," & _
            "heat_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(26).ValSonde) & " ," & _
            "TStamp_heat_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(26).Tstamp) & " ," & _
            "recdate_heat_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(26).RecDate) & " ," & _
            "recdateTZ_heat_maxi = " & WeatherDatabase.FormatDecimal1(SondeMax(26).RecDateTZ) & " ," & _
            "hithsw = " & WeatherDatabase.FormatDecimal1(SondeMax(27).ValSonde) & " ," & _
            "lowthsw = " & WeatherDatabase.FormatDecimal1(SondeMin(28).ValSonde) & " ," & _
            "hithw = " & WeatherDatabase.FormatDecimal1(SondeMax(29).ValSonde) & " ," & _
            "lowthw = " & WeatherDatabase.FormatDecimal1(SondeMin(30).ValSonde) & " ," & _
            "UV_Dose_jour = " & WeatherDatabase.FormatDecimal1(SondeJour(19).ValSonde) & " ," & _
            "SolarRad_Jour = " & WeatherDatabase.FormatDecimal1(SondeAvg(17).ValSonde) & " ," & _
            "ET_jour = " & WeatherDatabase.FormatDecimal4(SondeJour(20).ValSonde) & " ," & _
            "WindRun_Jour = " & WeatherDatabase.FormatDecimal1(SondeJour(25).ValSonde) & " ," & _
            "DegDayHeat_Jour = " & WeatherDatabase.FormatDecimal4(SondeJour(23).ValSonde) & " ," & _
            "DegDayCool_Jour = " & WeatherDatabase.FormatDecimal4(SondeJour(24).ValSonde) & "  WHERE tstamp = " & CStr(CurrentRecord.Tstamp) & " ;"
            cmd = New OdbcCommand(CmdeMini, WeatherDatabase.Connection)

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            '*********************tentative de remise en route
            MsgBox("Erreur  base de données *" & vbCr & CmdeMini & vbCr & ex.ToString & vbCr & "perte d'accès à la base de données" & vbCr & "Tentative de reprise", vbOKOnly, "Base de données")
            ' The MsgBox just above is modal, so nothing below runs until someone dismisses it;
            ' the same text is then logged. An exception raised while the text was still being
            ' built arrives here with CmdeMini still empty.
            WeatherDatabase.WriteLog("Erreur  base de données *" & vbCr & CmdeMini & vbCr & ex.ToString & vbCr & "perte d'accès à la base de données" & vbCr & "Tentative de reprise")

            ' Reconnects at most 10 times, sleeping 10000 ms after each attempt even when it
            ' succeeds, so this can hold the thread for about 100 seconds. If the connection is
            ' already open, the loop is skipped and the UPDATE is retried at once.
            Dim comptage As Short = 0
            While WeatherDatabase.Connection.State <> Data.ConnectionState.Open
                WeatherDatabase.Connexion_DB()
                comptage += 1
                Threading.Thread.Sleep(10000)
                ' comptage counts attempts, so the loop exits after the tenth even if the
                ' connection never opens; the retry below then fails and ends in the HS branch.
                If comptage = 10 Then Exit While
            End While
            ' The retry repeats the USE step for My drivers and sends the identical UPDATE text
            ' built before the failure.
            Try
                If WeatherDatabase.I_drv.Substring(0, 2) = "My" Then
                    cmdeS = " USE " & WeatherDatabase.I_db
                    cmd = New OdbcCommand(cmdeS, WeatherDatabase.Connection)
                    cmd.ExecuteNonQuery()
                End If
                cmd = New OdbcCommand(CmdeMini, WeatherDatabase.Connection)
                cmd.ExecuteNonQuery()
            Catch ex2 As Exception
                ' This second MsgBox also blocks until it is dismissed, before the failure is
                ' logged and HS is set.
                MsgBox("Erreur base de données  non récupérable TABLE MiniMaxi" & WeatherDatabase.I_table & vbCr & "perte d'accès à la base de données" & vbCr & "Arrêt de l'application", vbOKOnly, "Base de données")
                WeatherDatabase.WriteLog("Erreur base de données  non récupérable TABLE MiniMaxi" & vbCr & CmdeMini & vbCr & ex2.ToString & vbCr & "perte d'accès à la base de données" & vbCr & "Arrêt de l'application")
                ' HS is set only after this second failure. The method then returns normally, and
                ' the row keeps whatever the last successful UPDATE wrote.
                WeatherDatabase.HS = True
                Exit Sub
            End Try
        End Try

    End Sub
    ''' <summary>
    ''' Recomputes the period's averages and totals from the archive table named by
    ''' WeatherDatabase.I_table, over every archived row with TStamp at or after
    ''' CurrentRecord.Tstamp. The results go into SondeAvg and SondeJour for UpdateMinMax, so each
    ''' call replaces these figures instead of adding to them.
    ''' </summary>
    Sub CalcAvg()

        ' Both arrays are recreated before the query, so a column the query fails to deliver
        ' leaves zero rather than the previous reading's figure.
        ReDim SondeJour(30)
        ReDim SondeAvg(30)
        Dim cmdeS As String
        cmdeS = ""
        If WeatherDatabase.Connection.State <> Data.ConnectionState.Open Then WeatherDatabase.Connexion_DB()

        ' Result column positions are fixed: columns 0 and 11 both sum instantrain, and the
        ' windspeed and windgust averages go to slots 14 and 15. The solarradiation average goes
        ' to slot 17, and the evapotranspiration and uvindex sums to slots 20 and 19. Adding a
        ' column in the middle shifts every index read below.
        cmdeS = "SELECT sum(instantrain), avg(indoortemperature),avg(outdoortemperature),avg(indoorhumidity),avg(outdoorhumidity),avg(windchill),avg(dewpoint),avg(sealevelpressure),avg(windspeed),avg(windgust), sum(windrun), sum(instantrain), sum(degdaysheating), sum(degdayscooling), avg(solarradiation), sum(evapotranspiration), sum(uvindex) FROM " & WeatherDatabase.I_table & " WHERE TStamp >= " & CStr(CurrentRecord.Tstamp) & " ;"
        Try

            cmd = New OdbcCommand(cmdeS, WeatherDatabase.Connection)
            Reader = cmd.ExecuteReader

            ' Aggregates without GROUP BY return one row even when no archive row matches, but
            ' their values are then NULL. CSng cannot convert DBNull, so the first such column
            ' throws, the slots after it stay zero from the ReDim, and the Catch only logs.
            Reader.Read()
            ' SondeJour(18) becomes Rain_jour in UpdateMinMax, and SondeAvg(1) to SondeAvg(7)
            ' become the seven _moy columns from t_in_moy to bar_moy.
            SondeJour(18).ValSonde = CSng(Reader.Item(0))
            SondeAvg(1).ValSonde = CSng(Reader.Item(1))
            SondeAvg(2).ValSonde = CSng(Reader.Item(2))
            SondeAvg(3).ValSonde = CSng(Reader.Item(3))
            SondeAvg(4).ValSonde = CSng(Reader.Item(4))
            SondeAvg(5).ValSonde = CSng(Reader.Item(5))
            SondeAvg(6).ValSonde = CSng(Reader.Item(6))
            SondeAvg(7).ValSonde = CSng(Reader.Item(7))
            SondeAvg(14).ValSonde = CSng(Reader.Item(8))
            SondeAvg(15).ValSonde = CSng(Reader.Item(9))
            ' scharge_DB stores the current reading before MinMax runs, so each day total is the
            ' archived sum alone: 12.5 in the archive gives a WindRun_Jour of 12.5.
            SondeJour(25).ValSonde = CSng(Reader.Item(10))
            ' Adds the current reading's rain to the archived sum. Example: an archived sum of 1.2
            ' and a current rain of 0.2 give 1.4 in SondeJour(21).
            SondeJour(21).ValSonde = CSng(Reader.Item(11)) + WeatherDatabase.DataRecord.rain
            SondeJour(23).ValSonde = CSng(Reader.Item(12))
            SondeJour(24).ValSonde = CSng(Reader.Item(13))
            SondeAvg(17).ValSonde = CSng(Reader.Item(14))
            ' Example: archived evapotranspiration values of 0.01, 0.02 and 0.015 sum to 0.045,
            ' which UpdateMinMax writes as ET_jour through FormatDecimal4.
            SondeJour(20).ValSonde = CSng(Reader.Item(15))
            SondeJour(19).ValSonde = CSng(Reader.Item(16))
            Reader.Close()
        Catch ex As Exception
            WeatherDatabase.WriteLog("calc_avg" & ex.ToString)
       
        End Try
       
    End Sub
    ''' <summary>
    ''' Moves CurrentRecord to the newest MiniMaxi row whose Tstamp is at or after its own. Usually
    ''' that is the current row itself and nothing changes. Example: with CurrentRecord.Tstamp at T
    ''' and stored rows T and U, where U is greater than T, U is taken and later readings update
    ''' that row.
    ''' </summary>
    Private Sub Get_MinMax()

        Dim cmdeS As String
        cmdeS = ""
        If WeatherDatabase.Connection.State <> Data.ConnectionState.Open Then WeatherDatabase.Connexion_DB()
        ' The lower bound uses CurrentRecord.Tstamp, so while it is 0 every row qualifies, and the
        ' descending order puts the newest first.
        cmdeS = "SELECT  tstamp,recdateutc,recdatetz FROM MiniMaxi" & WeatherDatabase.I_table & " WHERE TStamp >= " & CStr(CurrentRecord.Tstamp) & " order by 1 desc;"
        ' Any failure, including a lost connection, is swallowed without logging and leaves
        ' CurrentRecord unchanged.
        Try
            cmd = New OdbcCommand(cmdeS, WeatherDatabase.Connection)
            Reader = cmd.ExecuteReader

            ' Read returns False on an empty result, and the HasRows test decides. With no row,
            ' CurrentRecord keeps its values, all zeros before any row exists.
            Reader.Read()
            If Not Reader.HasRows Then
                Reader.Close()
                Exit Sub
            End If
            ' Only the first, newest row is read; the three key fields are replaced together so
            ' they keep describing the same row.
            CurrentRecord.Tstamp = CULng(Reader.Item(0))
            CurrentRecord.RecDate = CULng(Reader.Item(1))
            CurrentRecord.RecDateTZ = CULng(Reader.Item(2))
            Reader.Close()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Handles one new reading. Get_MinMax first brings CurrentRecord in line with the table, so
    ''' Charge_MinMax compares the reading's date prefix against the newest period row and updates
    ''' that row. If recup_minmax has not loaded a row, CurrentRecord is still zero and the first
    ''' reading opens a new period.
    ''' </summary>
    Public Sub Traite_MinMax()
        Get_MinMax()
        Charge_MinMax()
    End Sub
#End Region
End Module
