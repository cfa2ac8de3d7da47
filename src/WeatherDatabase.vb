' Turns weather-station records into rows of an ODBC database table and derives the computed
' values stored with them. Calcul_standards fills the derived fields of the shared DataRecord: it
' queries the table for the last hour, day and three hours, and adds to running totals kept in
' Old_datarecord. scharge_DB then inserts that record, hands it to MinMax.Traite_MinMax, copies it
' into Old_datarecord, clears DataRecord and closes the connection, so derived values must be
' computed before it is called. TestTS1 reads the newest stored stamp and reloads the running
' totals through Last_DB_DATA, or offers to create the tables through NouvelleTable when five
' reads fail. Connection, cmd, Reader and both records are shared fields, so calls must not
' overlap.
Imports System.Data.Odbc

Public Class WeatherDatabase

    Public I_VERSION As String = "1.0.0.20"

    ''' <summary>
    ''' Previous record. Calcul_standards compares its recdateTZ digits with the new record's to
    ''' detect a new day, month or year, and adds to its daily, monthly, yearly and total sums.
    ''' scharge_DB refills it from each record that gets past its checks, and Last_DB_DATA refills
    ''' it from the newest table row.
    ''' </summary>
    Public Shared Old_datarecord As _DATARECORD

#Region "Declarations"

    ''' <summary>
    ''' These Win32 message functions fill WinMessage by reference in field order, so the structure
    ''' layout below must stay as declared.
    ''' </summary>
    Private Declare Function PeekMessage Lib "user32" Alias "PeekMessageA" (ByRef lpMsg As WinMessage, ByVal hWnd As Integer, ByVal wMsgFilterMin As Integer, ByVal wMsgFilterMax As Integer, ByVal wRemoveMsg As Integer) As Integer
    Private Declare Function TranslateMessage Lib "user32" (ByRef lpMsg As WinMessage) As Integer
    Private Declare Function DispatchMessage Lib "user32" Alias "DispatchMessageA" (ByRef lpMsg As WinMessage) As Integer

    Public Const PM_REMOVE = 1

    Private Structure POINTAPI
        Dim X As Integer
        Dim Y As Integer

    End Structure

    Private Structure WinMessage
        Dim hWnd As Integer
        Dim MESSAGE As Integer
        Dim wParam As Integer
        Dim lParam As Integer
        Dim time As Integer
        Dim pt As POINTAPI
    End Structure


    ''' <summary>
    ''' One archive record with its derived values. Several fields reach columns under other names
    ''' in the INSERT: prose goes to dewpoint, rain to instantrain, hiRainRate to rainrate, recdate
    ''' to recdateUTC and packedTime to the Tstamp key. The array fields are Nothing in a New
    ''' _DATARECORD until assigned.
    ''' </summary>
    Public Structure _DATARECORD

        Public dataType As Byte
        Public archiveInterval As Byte
        Public iconFlags As Byte
        Public moreFlags As Byte
        Public todaysWeather As UInt16
        ''' <summary>
        ''' Seconds counter used as the table key; the hour, day and three-hour windows subtract
        ''' 3600, 86400 and 10800 from stamps of this kind.
        ''' </summary>
        Public packedTime As UInt64
        Public recdate As UInt64
        ''' <summary>
        ''' Read as a decimal number in the form yyyyMMddHHmm. Digits 0-3 are compared as the year,
        ''' 4-5 as the month and 6-7 as the day, and calc_rad keeps the first 8 and appends 0000 for
        ''' the start of the day.
        ''' </summary>
        Public recdateTZ As UInt64

        Public outsideTemp As Single
        Public hiOutsideTemp As Single
        Public lowOutsideTemp As Single
        Public insideTemp As Single
        Public barometer As Single
        Public outsideHum As Int16
        Public insideHum As Int16
        Public rain As Single
        Public hiRainRate As Single
        Public windSpeed As Single
        Public hiWindSpeed As Single
        Public windDirection As Single
        Public hiWindDirection As Byte
        Public numWindSamples As Int16
        Public solarRadTotal As Int16
        Public solarRad As Int16
        Public hisolarRad As Int16
        Public UV As Single
        Public hiUV As Single
        Public hiTHSW As Single
        Public lowTHSW As Single
        Public hiTHW As Single
        Public lowTHW As Single
        Public leafTemp() As Byte
        Public extraRad As Int16
        Public newSensors() As Int16
        Public forecast As Byte
        Public ET As Single
        Public soilTemp() As Byte
        Public soilMoisture() As Byte
        Public leafWetness() As Byte
        Public extraTemp() As Byte
        Public extraHum() As Byte

        Public ch1temperature As Single
        Public ch1humidity As Single
        Public ch2temperature As Single
        Public ch2humidity As Single
        Public ch3temperature As Single
        Public ch3humidity As Single

        Public soil1temperature As Single
        Public soil1moisture As Single
        Public leaf1Wetness As Single
        Public soil2temperature As Single
        Public soil2moisture As Single
        Public leaf2Wetness As Single
        Public soil3temperature As Single
        Public soil3moisture As Single
        Public leaf3Wetness As Single
        Public soil4temperature As Single
        Public soil4moisture As Single

        Public prose As Single
        Public vaporpressure As Double
        Public airdensity As Double
        Public virtualtemperature As Double
        Public cloudbase As Single
        Public windchill As Single
        Public outheatindex As Single
        Public inheatindex As Single
        Public pressaltitude As Single
        Public insidedewpoint As Single
        Public sealevelpressure As Single
        Public barometer3h As Single
        Public moonphase As Single

        Public degdaysheating As Single
        Public degdaysheatingdaily As Single
        Public degdayscooling As Single
        Public degdayscoolingdaily As Single
        Public degdaysheatingmonthly As Single
        Public degdayscoolingmonthly As Single
        Public degdaysheatingyearly As Single
        Public degdayscoolingyearly As Double
        Public windrun As Single
        Public windrundaily As Single
        Public windrunmonthly As Single
        Public windrunyearly As Single
        Public frostpoint As Single

        Public daily_ET As Single
        Public daily_UV As Single
        Public daily_solarrad As Single

        Public rain_total As Single
        Public rain_monthly As Single
        Public rain_yearly As Single
        Public rain_1hour As Single
        Public rain_daily As Single
        Public last24hrrain As Single

        ''' <summary>
        ''' When False and hiRainRate is 0, Calcul_standards estimates the rate from rain and
        ''' nbRecPerHour.
        ''' </summary>
        Public isVantagePro2 As Boolean


    End Structure

    ''' <summary>
    ''' The record being built; scharge_DB replaces it with a New _DATARECORD, which resets every
    ''' field to zero or Nothing.
    ''' </summary>
    Public Shared DataRecord As _DATARECORD = New _DATARECORD

    ''' <summary>
    ''' One command and one reader are shared by every query method, and each method overwrites
    ''' them, so a reader left open by one call is replaced by the next.
    ''' </summary>
    Public Shared Reader As OdbcDataReader
    Public Shared cmd As OdbcCommand
    Public Shared strSQL As String

    ''' <summary>
    ''' I_table names the main table and, prefixed with MiniMaxi, the extremes table. The first two
    ''' characters of I_drv choose the connection string and SQL variants, so I_drv needs at least
    ''' two characters. I_pw is replaced by asterisks in the log.
    ''' </summary>
    Public Shared I_table, I_pw, I_drv, I_port, I_host, I_user, I_db, I_fichier, I_DSN, I_RepIni As String
    ''' <summary>
    ''' TstampInit is set by TestTS1 to the newest stored stamp. DataRecordLive anchors the 24-hour,
    ''' three-hour and one-hour count windows, while pluie1H uses DataRecord.packedTime instead.
    ''' </summary>
    Public Shared TstampInit, DataRecordLive As UInt64

    ''' <summary>
    ''' Rows stored during the hour before DataRecordLive, set by LastHourdata with 12 replacing a
    ''' count of 0. Calcul_standards divides by it for windrun and multiplies by it for the
    ''' estimated rain rate.
    ''' </summary>
    Public Shared nbRecPerHour As Integer
    ''' <summary>
    ''' Altitude feeds Prel and Barom; TriggerHeat and TriggerCool are the temperatures below and
    ''' above which degree days are counted.
    ''' </summary>
    Public Shared LastHourRain, Altitude, TriggerCool, TriggerHeat As Single
    ''' <summary>
    ''' scharge_DB drops any record whose packedTime is not greater than this.
    ''' </summary>
    Public Shared LastDBTstamp As UInt64
    Public Shared LastDBRecdate As String
    ''' <summary>
    ''' I_type_acces True builds a DSN connection string; PluieTot True keeps rain_total as
    ''' delivered instead of adding rain to the previous total.
    ''' </summary>
    Public Shared I_type_acces, Reprise, Lecture_en_cours, recup_db, HS, I_Out, PluieTot As Boolean
    ''' <summary>
    ''' Replaced on each Connexion_DB attempt and set to Nothing after a failed one.
    ''' </summary>
    Public Shared Connection As OdbcConnection = New OdbcConnection
    Public Shared METEO_REPERT As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
    Public Shared METEO_INI As String = METEO_REPERT & Station & "SQL.ini"
    Public Shared METEO_DB As String = METEO_REPERT & Station & "SQL.DB"
    ''' <summary>
    ''' WriteLog appends one line per call to this file in the user's documents folder.
    ''' </summary>
    Public Shared METEO_LOG As String = METEO_REPERT & "\DATA2SQL.LOG"

    Private Shared msg_ As WinMessage

    Public Shared I_heat, I_cool As Short

    Private Shared TimeZone1 As Short

    ''' <summary>
    ''' Values of the last inserted record; Calcul_standards copies them back when a new outsideTemp
    ''' is below -100.
    ''' </summary>
    Public Shared old_outsideTemp As Single
    Public Shared old_lowoutsideTemp As Single
    Public Shared old_hioutsideTemp As Single

    ''' <summary>
    ''' Newest stamp in the MiniMaxi table, set by Check_minimaxi.
    ''' </summary>
    Public Shared TS_minimaxi As UInt64
    Public Shared Station As String

    ''' <summary>
    ''' When True, scharge_DB writes no row but still runs MinMax.Traite_MinMax, rotates the records
    ''' and disconnects.
    ''' </summary>
    Public Shared Recup_jour As Boolean

    ''' <summary>
    ''' Indexed by the year itself. Columns 0 and 1 hold the seconds at which summer time starts and
    ''' ends; CalcHeureEte fills them and HeureEte reads them. Years above the first bound do not
    ''' fit.
    ''' </summary>
    Private Shared annees(2022, 1) As Long


#End Region

    ''' <summary>
    ''' Math.Round gives a Double that is turned into text with the current culture. The comma is
    ''' then replaced, so a comma-decimal culture still yields a dot literal for SQL: 12.345 becomes
    ''' "12.3", not "12,3". Rounding is to even at a midpoint, so 0.25 gives "0.2".
    ''' </summary>
    Public Shared Function FormatDecimal1(ByVal Valeur_A_Valider As Double) As String

        Return (Replace(Math.Round(Valeur_A_Valider, 1), ",", "."))

    End Function

    Public Shared Function FormatDecimal4(ByVal Valeur_A_Valider As Double) As String

        Return (Replace(Math.Round(Valeur_A_Valider, 4), ",", "."))

    End Function
    Public Shared Function FormatDecimal2(ByVal Valeur_A_Valider As Double) As String

        Return (Replace(Math.Round(Valeur_A_Valider, 2), ",", "."))

    End Function
    ''' <summary>
    ''' General form of the three helpers above; nbDec must lie from 0 to 15, the range Math.Round
    ''' accepts for a Double.
    ''' </summary>
    Public Shared Function FormatDecimal(ByVal Valeur_A_Valider As Double, nbDec As Integer) As String

        Return (Replace(Math.Round(Valeur_A_Valider, nbDec), ",", "."))

    End Function
    ''' <summary>
    ''' Reverses the helpers above: every dot becomes a comma, so "12.3" gives "12,3".
    ''' </summary>
    Public Shared Function ToLocalDecimal(ByVal Valeur_A_Valider As String) As String

        Return Replace(Valeur_A_Valider, ".", ",")

    End Function

#Region "SQL"

    ''' <summary>
    ''' Writes DataRecord as one row and closes the record out. Past the checks below, it inserts
    ''' unless Recup_jour is set and remembers the outside temperatures. It then runs
    ''' MinMax.Traite_MinMax, copies DataRecord into Old_datarecord, clears DataRecord and
    ''' disconnects. The result is True only when the insert branch ran.
    ''' </summary>
    Public Shared Function scharge_DB() As Boolean

        Dim accepte As Boolean = False

        Dim Cde As String = ""

        ' scharge_DB disconnects at its end, so each call usually opens a fresh connection here.
        If Connection.State <> ConnectionState.Open Then
            Connexion_DB()
        End If

        ' With Recup_jour set, no row is written and the result stays False, but the min/max step,
        ' record rotation and disconnect below still run.
        If Not Recup_jour Then


            ' Records at or before the newest stored timestamp, NaN temperatures and negative
            ' humidity jump straight to fini. That path skips MinMax, the record reset and the
            ' disconnect, so DataRecord still holds this record, the connection stays open and
            ' the result is False.
            If DataRecord.packedTime <= LastDBTstamp Then GoTo fini

            If Single.IsNaN(DataRecord.outsideTemp) Then GoTo fini
            If DataRecord.outsideHum < 0 Then GoTo fini

            ' Column list and value list pair up by position, so a new column needs an entry at
            ' the same place in both. Values are plain numbers joined into the text. The
            ' FormatDecimal helpers give dot decimals: 3 places for ET; 4 for airdensity, daily_ET
            ' and the per-record degree days; 2 for moonphase, windrun and the daily degree days;
            ' 1 elsewhere.
            Cde = "INSERT INTO " + I_table + " (Tstamp,recdateUTC,recdateTZ,winddir,windspeed,windgust,indoorhumidity,outdoorhumidity,indoortemperature,outdoortemperature,hioutdoortemperature,lowoutdoortemperature,barometricpressure,evapotranspiration,uvindex,solarradiation,windchill,indoorheatindex,outdoorheatindex,dewpoint,sealevelpressure,barometer3h,pressurealtitude,cloudbase,airdensity,virtualtemperature,vaporpressure,moonphase,windrun,frostpoint,instantrain,rain_total,rain_monthly,rain_yearly,rain_hourly,rain_daily,last24hrrain,rainrate,hiUV,hisolarrad,daily_ET,daily_UV,daily_solarrad,hiTHSW,lowTHSW,hiTHW,lowTHW,ch1temperature,ch1humidity,ch2temperature,ch2humidity,ch3temperature,ch3humidity,windrundaily,windrunmonthly,windrunyearly,degdaysheating,degdaysheatingdaily,degdayscooling,degdayscoolingdaily,degdaysheatingmonthly,degdayscoolingmonthly,degdaysheatingyearly,degdayscoolingyearly,soil1temperature,soil1moisture,leaf1Wetness,soil2temperature,soil2moisture,leaf2Wetness,soil3temperature,soil3moisture,leaf3Wetness,soil4temperature,soil4moisture)" _
                  & "VALUES (" & DataRecord.packedTime & "," & DataRecord.recdate & "," & DataRecord.recdateTZ & "," & FormatDecimal1(DataRecord.windDirection) & "," & FormatDecimal1(DataRecord.windSpeed) & "," & FormatDecimal1(DataRecord.hiWindSpeed) & "," & FormatDecimal1(DataRecord.insideHum) & "," & FormatDecimal1(DataRecord.outsideHum) & "," & FormatDecimal1(DataRecord.insideTemp) & "," & FormatDecimal1(DataRecord.outsideTemp) & "," & FormatDecimal1(DataRecord.hiOutsideTemp) & "," & FormatDecimal1(DataRecord.lowOutsideTemp) & "," & FormatDecimal1(DataRecord.barometer) & "," & FormatDecimal(DataRecord.ET, 3) & "," & FormatDecimal1(DataRecord.UV) & "," & FormatDecimal1(DataRecord.solarRad) & "," & FormatDecimal1(DataRecord.windchill) & "," & FormatDecimal1(DataRecord.inheatindex) & "," & FormatDecimal1(DataRecord.outheatindex) & "," & FormatDecimal1(DataRecord.prose) & "," & FormatDecimal1(DataRecord.sealevelpressure) & "," & FormatDecimal1(DataRecord.barometer3h) & "," & FormatDecimal1(DataRecord.pressaltitude) & "," & FormatDecimal1(DataRecord.cloudbase) & "," & FormatDecimal4(DataRecord.airdensity) & "," & FormatDecimal1(DataRecord.virtualtemperature) & "," & FormatDecimal1(DataRecord.vaporpressure) & "," & FormatDecimal2(DataRecord.moonphase) & "," & FormatDecimal2(DataRecord.windrun) & "," & FormatDecimal1(DataRecord.frostpoint) & "," & FormatDecimal1(DataRecord.rain) & "," & FormatDecimal1(DataRecord.rain_total) & "," & FormatDecimal1(DataRecord.rain_monthly) & "," & FormatDecimal1(DataRecord.rain_yearly) & "," & FormatDecimal1(DataRecord.rain_1hour) & "," & FormatDecimal1(DataRecord.rain_daily) & "," & FormatDecimal1(DataRecord.last24hrrain) & "," & FormatDecimal1(DataRecord.hiRainRate) & "," & FormatDecimal1(DataRecord.hiUV) & "," & FormatDecimal1(DataRecord.hisolarRad) & "," & FormatDecimal4(DataRecord.daily_ET) & "," & FormatDecimal1(DataRecord.daily_UV) & "," & FormatDecimal1(DataRecord.daily_solarrad) & "," & FormatDecimal1(DataRecord.hiTHSW) & "," & FormatDecimal1(DataRecord.lowTHSW) & "," & FormatDecimal1(DataRecord.hiTHW) & "," & FormatDecimal1(DataRecord.lowTHW) & "," & FormatDecimal1(DataRecord.ch1temperature) & "," & FormatDecimal1(DataRecord.ch1humidity) & "," & FormatDecimal1(DataRecord.ch2temperature) & "," & FormatDecimal1(DataRecord.ch2humidity) & "," & FormatDecimal1(DataRecord.ch3temperature) & "," & FormatDecimal1(DataRecord.ch3humidity) & "," & FormatDecimal1(DataRecord.windrundaily) & "," & FormatDecimal1(DataRecord.windrunmonthly) & "," & FormatDecimal1(DataRecord.windrunyearly) & "," & FormatDecimal4(DataRecord.degdaysheating) & "," & FormatDecimal2(DataRecord.degdaysheatingdaily) & "," & FormatDecimal4(DataRecord.degdayscooling) & "," & FormatDecimal2(DataRecord.degdayscoolingdaily) & "," & FormatDecimal1(DataRecord.degdaysheatingmonthly) & "," & FormatDecimal1(DataRecord.degdayscoolingmonthly) & "," & FormatDecimal1(DataRecord.degdaysheatingyearly) & "," & FormatDecimal1(DataRecord.degdayscoolingyearly) & "," & FormatDecimal1(DataRecord.soil1temperature) & "," & FormatDecimal1(DataRecord.soil1moisture) & "," & FormatDecimal1(DataRecord.leaf1Wetness) & "," & FormatDecimal1(DataRecord.soil2temperature) & "," & FormatDecimal1(DataRecord.soil2moisture) & "," & FormatDecimal1(DataRecord.leaf2Wetness) & "," & FormatDecimal1(DataRecord.soil3temperature) & "," & FormatDecimal1(DataRecord.soil3moisture) & "," & FormatDecimal1(DataRecord.leaf3Wetness) & "," & FormatDecimal1(DataRecord.soil4temperature) & "," & FormatDecimal1(DataRecord.soil4moisture) & ")"

            Try
                cmd = New OdbcCommand(Cde, Connection)
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                ' A failed insert is logged with TstampInit, the record stamp, recdateTZ, the full
                ' statement and the exception, and execution carries on to the lines below.
                WriteLog(TstampInit & " " & DataRecord.packedTime & " " & DataRecord.recdateTZ.ToString & "  err" & vbCr & Cde & vbCr & ex.ToString)


            End Try

            accepte = True

            ' Kept so Calcul_standards can fall back to them when the next reading is below -100.
            old_outsideTemp = DataRecord.outsideTemp
            old_lowoutsideTemp = DataRecord.lowOutsideTemp
            old_hioutsideTemp = DataRecord.hiOutsideTemp

        End If

        ' Runs while DataRecord still holds this record, before the copy and reset below.
        MinMax.Traite_MinMax()

        ' Structure assignment copies the fields, but the array fields of both records then refer
        ' to the same arrays. The New record that follows starts every total at zero, so
        ' Calcul_standards builds the next totals from Old_datarecord.
        Old_datarecord = DataRecord
        DataRecord = New _DATARECORD

        DéConnexion_DB()

        GC.Collect()

fini:
        Return accepte
    End Function

    ''' <summary>
    ''' Errors are swallowed; when Connection is Nothing after failed connects, the State check
    ''' throws and is absorbed here.
    ''' </summary>
    Public Shared Sub DéConnexion_DB()

        Try

            If Not Connection.State = ConnectionState.Closed Then
                Connection.Close()
            End If

            GC.Collect()

        Catch ex As Exception

        End Try


    End Sub


    ''' <summary>
    ''' Makes up to five attempts, each with a new OdbcConnection, and the first successful Open
    ''' returns True. Each failure is logged with the password replaced by asterisks and shown in a
    ''' modal message box, so the loop waits for the user between attempts. After five failures the
    ''' result is False and Connection is Nothing.
    ''' </summary>
    Public Shared Function Connexion_DB() As Boolean

        Dim compteur As Short
        Dim strSQL As String


        Connexion_DB = False
        DéConnexion_DB()
        For compteur = 1 To 5

            Connection = New OdbcConnection

            If I_type_acces Then
                Connection.ConnectionString = "DSN=" & I_DSN & ";UID=" & I_user & ";PWD=" & I_pw & ";"
            Else


                ' Drivers starting with "My" omit PWD when the password is empty; other drivers
                ' get a PWD entry in every case.
                If I_drv.Substring(0, 2) = "My" Then
                    If I_pw = "" Then
                        Connection.ConnectionString = "Driver={" & I_drv & "}; Server=" & I_host & ";Port=" & I_port & ";Database=" & I_db & ";Uid=" & I_user & ";option=3;"
                    Else

                        Connection.ConnectionString = "Driver={" & I_drv & "}; Server=" & I_host & ";Port=" & I_port & ";Database=" & I_db & ";Uid=" & I_user & ";PWD=" & I_pw & ";option=3;"
                    End If
                Else

                    Connection.ConnectionString = "DRIVER={" & I_drv & "};SERVER=" & I_host & ";Port=" & I_port & ";DATABASE=" & I_db & ";UID=" & I_user & ";PWD=" & I_pw & ";option=3;"

                End If

            End If

            Try
                Connection.Open()
                ' Drivers whose name starts with "Po" get the session client encoding set to UTF8
                ' straight after opening.
                If I_drv.Substring(0, 2) = "Po" Then
                    strSQL = "SET client_encoding TO 'UTF8';"
                    cmd = New OdbcCommand(strSQL, Connection)
                    cmd.ExecuteNonQuery()
                End If

                Return True

            Catch ex As Exception
                WriteLog(Now.ToString & "Connection KO, paramètres invalides" & vbCr & Replace(Connection.ConnectionString, I_pw, "****") & vbCr & ex.ToString)
                Dim style As MsgBoxStyle
                style = MsgBoxStyle.OkOnly + MsgBoxStyle.Information
                MsgBox("Connection KO, paramètres invalides" & vbCr & Connection.ConnectionString & vbCr & ex.ToString, style, "OK")   ' Display message.

                ' The next iteration creates a new connection; after the last failure it stays
                ' Nothing.
                Connection = Nothing

            End Try

        Next

        Return False
    End Function


    Public Shared Sub recup_minmax()
        MinMax.recup_minmax()


    End Sub


    ''' <summary>
    ''' Turns the text into UTF-8 bytes and each byte into one character through Chr. ASCII text is
    ''' unchanged, while a character such as é, two bytes in UTF-8, becomes two characters. Chr maps
    ''' bytes above 127 through the current ANSI code page. An empty input leaves the loop unrun and
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function Encode(ByVal strString As String) As String
        Dim Reponse As String = Nothing
        Dim Table() As Byte
        ' convertir la chaine en binaire
        Table = System.Text.Encoding.UTF8.GetBytes(strString)
        For iLoop = 0 To UBound(Table)
            Reponse = Reponse & Chr((Table(iLoop)))
        Next
        ' renvoyer la chaine char/
        Encode = Reponse
    End Function

    ''' <summary>
    ''' Asks for confirmation, drops the main and MiniMaxi tables, then creates the main table keyed
    ''' on tstamp and the MiniMaxi table through NouvelleTableMiniMaxi. Answering Yes therefore
    ''' deletes all stored rows. It uses Connection as it is and does not open it.
    ''' </summary>
    Public Shared Function NouvelleTable() As Boolean
        Dim Lacde, ordreD, ordreDMM, ordreUse As String


        NouvelleTable = False
        Dim msg, title As String
        Dim style As MsgBoxStyle
        Dim response As MsgBoxResult
        msg = "Vous êtes sur le point de créer la table qui servira de coeur à votre application" & vbCr & "Le programme va aussi créer le fichier C:\VP2SQL.INI" & vbCr & vbCr & "Voulez-vous continuer ?"    ' Define message.

        style = MsgBoxStyle.YesNo    ' Define buttons.

        title = "Création de la table"    ' Define title.

        response = MsgBox(msg, style, title)


        If response = MsgBoxResult.No Then    ' User chose No.

            NouvelleTable = False
            Exit Function

        End If
        ' This USE runs outside any Try, so its failure reaches the caller.
        If I_drv.Substring(0, 2) = "My" Then
            ordreUse = " USE " + I_db
            cmd = New OdbcCommand(ordreUse, Connection)
            cmd.ExecuteNonQuery()
        End If

        ' The inner Try blocks ignore drop failures, such as a missing table.
        ordreD = "drop table " + I_table + ";"
        ordreDMM = "drop table MiniMaxi" + I_table + ";"

        Try
            If I_drv.Substring(0, 2) = "My" Then
                ordreUse = " USE " + I_db
                cmd = New OdbcCommand(ordreUse, Connection)
                cmd.ExecuteNonQuery()
            End If


            Try
                cmd = New OdbcCommand(ordreD, Connection)
                cmd.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            Try
                cmd = New OdbcCommand(ordreDMM, Connection)
                cmd.ExecuteNonQuery()
            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try

        ' leaf4Wetness is created here, but scharge_DB's INSERT does not list it, so the rows it
        ' writes leave that column NULL.
        Dim ordre As String = "CREATE table   " & I_table & " ( tstamp bigint NOT NULL,recdateUTC bigint,recdateTZ bigint,winddir real,windspeed real,windgust real,indoorhumidity real,outdoorhumidity real,indoortemperature real,outdoortemperature real,hioutdoortemperature real,lowoutdoortemperature real,barometricpressure real,evapotranspiration real,uvindex real,solarradiation real,windchill real,indoorheatindex real,outdoorheatindex real,dewpoint real,frostpoint real,sealevelpressure real,barometer3H real,pressurealtitude real,cloudbase real,airdensity real,virtualtemperature real,vaporpressure real,windrun real,windrundaily real,windrunmonthly real,windrunyearly real,moonphase real,daily_ET real, daily_UV real, daily_SolarRad  real,instantrain real ,rain_hourly real ,rain_daily real ,last24hrrain real,rain_monthly real,rain_yearly real ,rain_total real,rainrate real,hiuv real,hisolarrad real,hiTHSW real,lowTHSW real,hiTHW real,lowTHW real,degdaysheating real,degdayscooling real,degdaysheatingdaily real,degdayscoolingdaily real,degdaysheatingmonthly real,degdayscoolingmonthly real,degdaysheatingyearly real,degdayscoolingyearly real,ch1temperature real,ch1humidity real,ch2temperature real,ch2humidity real,ch3temperature real,ch3humidity real,  " _
        & " soil1temperature real,soil1moisture real,leaf1Wetness real,soil2temperature real,soil2moisture real,leaf2Wetness real,soil3temperature real,soil3moisture real,leaf3Wetness real,soil4temperature real,soil4moisture real,leaf4Wetness real,CONSTRAINT V" & I_table & "_pkey PRIMARY KEY (Tstamp))"
        Lacde = ordre
        ' Drivers starting with "My" get the storage engine and character set appended after the
        ' closing parenthesis.
        If I_drv.Substring(0, 2) = "My" Then
            Lacde = Lacde & " ENGINE=InnoDB DEFAULT CHARSET=latin1;"

        End If

        Lacde = Encode(Lacde)
        Try
            Lacde = Encode(Lacde)

            cmd = New OdbcCommand(Lacde, Connection)
            cmd.ExecuteNonQuery()
        Catch exp As Exception
            ' style is still YesNo from the first prompt, so this box offers Yes and No.
            response = MsgBox("La table existe mais est sans doute vide" & vbCr & "Voulez-vous la détruire ?", style, "Erreur")
            If response = MsgBoxResult.No Then Return False
            ' On Yes, the create is retried after dropping both tables.
            ordreD = "drop table " + I_table + ";"
            ordreDMM = "drop table MiniMaxi" + I_table + ";"
            Try
                If I_drv.Substring(0, 2) = "My" Then
                    ordreUse = " USE " + I_db
                    cmd = New OdbcCommand(ordreUse, Connection)
                    cmd.ExecuteNonQuery()
                End If


                cmd = New OdbcCommand(ordreD, Connection)
                cmd.ExecuteNonQuery()
                Try
                    cmd = New OdbcCommand(ordreDMM, Connection)
                    cmd.ExecuteNonQuery()
                Catch ex As Exception

                End Try
                cmd = New OdbcCommand(Lacde, Connection)
                cmd.ExecuteNonQuery()
                ' The table is made: MiniMaxi follows, as after a first create that succeeds.
                NouvelleTableMiniMaxi()
                Return True

            Catch ex As Exception
                response = MsgBox("La table n'a pas pu être créée !!!" & vbCr & ex.ToString, MsgBoxStyle.Critical, "Erreur critique")
                WriteLog(Now.ToString & "La table n'a pas pu être créée !!!" & vbCr & ex.ToString)
                If response = MsgBoxResult.No Then
                    Return False
                End If
            End Try
            ' After a failed retry, the MiniMaxi table is dropped and the main create runs once
            ' more; if that also fails, Exit Function returns the False set at the top.
            ordreD = "drop table MiniMaxi" + I_table + ";"
            Try

                cmd = New OdbcCommand(ordreD, Connection)
                cmd.ExecuteNonQuery()
                cmd = New OdbcCommand(Lacde, Connection)
                cmd.ExecuteNonQuery()

            Catch e As Exception


                Exit Function

            End Try

        End Try

        ' Reached after a first create that worked or after the last retry above; its result is
        ' not checked.
        NouvelleTableMiniMaxi()

        Return True

    End Function

    ''' <summary>
    ''' Creates the extremes table, keyed on tstamp. Each measured quantity gets a mini and/or maxi
    ''' value with its three stamps (TStamp, recdate, recdateTZ), and the table also holds daily
    ''' averages and totals. If the create fails, the table is dropped and created once more; False
    ''' comes only when that second attempt throws.
    ''' </summary>
    Private Shared Function NouvelleTableMiniMaxi() As Boolean
        Dim ordreUse As String

        If I_drv.Substring(0, 2) = "My" Then
            ordreUse = " USE " + I_db
            cmd = New OdbcCommand(ordreUse, Connection)
            cmd.ExecuteNonQuery()
        End If


        Dim ordre As String = "CREATE table  MiniMaxi" & I_table & " ( tstamp bigint NOT NULL,recdateUTC bigint,recdateTZ bigint,t_in_mini  real,TStamp_t_in_mini  bigint,recdate_t_in_mini  bigint,recdateTZ_t_in_mini  bigint,t_in_maxi  real,TStamp_t_in_maxi  bigint,recdate_t_in_maxi  bigint,recdateTZ_t_in_maxi  bigint,t_out_mini  real,TStamp_t_out_mini  bigint,recdate_t_out_mini  bigint,recdateTZ_t_out_mini  bigint,t_out_maxi  real,TStamp_t_out_maxi  bigint,recdate_t_out_maxi  bigint,recdateTZ_t_out_maxi  bigint,h_in_mini  real,TStamp_h_in_mini  bigint,recdate_h_in_mini  bigint,recdateTZ_h_in_mini  bigint,h_in_maxi  real,TStamp_h_in_maxi  bigint,recdate_h_in_maxi  bigint,recdateTZ_h_in_maxi  bigint,h_out_mini  real,TStamp_h_out_mini  bigint,recdate_h_out_mini  bigint,recdateTZ_h_out_mini  bigint,h_out_maxi  real,TStamp_h_out_maxi  bigint,recdate_h_out_maxi  bigint,recdateTZ_h_out_maxi  bigint,chill_mini  real,TStamp_chill_mini  bigint,recdate_chill_mini  bigint,recdateTZ_chill_mini  bigint,chill_maxi  real,TStamp_chill_maxi  bigint,recdate_chill_maxi  bigint,recdateTZ_chill_maxi  bigint,dew_mini  real,TStamp_dew_mini  bigint,recdate_dew_mini  bigint,recdateTZ_dew_mini  bigint,dew_maxi  real,TStamp_dew_maxi  bigint,recdate_dew_maxi  bigint,recdateTZ_dew_maxi  bigint,bar_mini  real,TStamp_bar_mini  bigint,recdate_bar_mini  bigint,recdateTZ_bar_mini  bigint,bar_maxi  real,TStamp_bar_maxi  bigint,recdate_bar_maxi  bigint,recdateTZ_bar_maxi  bigint,vent_maxi  real,TStamp_vent_maxi  bigint,recdate_vent_maxi  bigint,recdateTZ_vent_maxi  bigint,Gust_maxi  real,TStamp_Gust_maxi  bigint,recdate_Gust_maxi  bigint,recdateTZ_Gust_maxi  bigint,heat_mini  real,TStamp_heat_mini  bigint,recdate_heat_mini  bigint,recdateTZ_heat_mini  bigint,heat_maxi  real,TStamp_heat_maxi  bigint,recdate_heat_maxi  bigint,recdateTZ_heat_maxi  bigint,UV_maxi  real,TStamp_UV_maxi  bigint,recdate_UV_maxi  bigint,recdateTZ_UV_maxi  bigint,SolarRad_maxi  real,TStamp_SolarRad_maxi  bigint,recdate_SolarRad_maxi  bigint,recdateTZ_SolarRad_maxi  bigint,hiTHSW real,lowTHSW real,hiTHW real,lowTHW real,Rain_jour  real,t_in_moy  real,t_out_moy  real,h_in_moy  real,h_out_moy  real,chill_moy  real,dew_moy  real,bar_moy  real,vent_moy  real,gust_moy  real, UV_Dose_jour  real,SolarRad_Jour  real, ET_jour  real,DegdayHeat_Jour  real,DegdayCool_Jour  real,WindRun_Jour real,soil1temperature_mini  real,TStamp_soil1temperature_mini  bigint,recdate_soil1temperature_mini  bigint,recdateTZ_soil1temperature_mini  bigint,soil1temperature_maxi  real,TStamp_soil1temperature_maxi  bigint,recdate_soil1temperature_maxi  bigint,recdateTZ_soil1temperature_maxi  bigint,soil2temperature_mini  real,TStamp_soil2temperature_mini  bigint,recdate_soil2temperature_mini  bigint,recdateTZ_soil2temperature_mini  bigint,soil2temperature_maxi  real,TStamp_soil2temperature_maxi  bigint,recdate_soil2temperature_maxi  bigint,recdateTZ_soil2temperature_maxi  bigint,soil3temperature_mini  real,TStamp_soil3temperature_mini  bigint,recdate_soil3temperature_mini  bigint,recdateTZ_soil3temperature_mini  bigint,soil3temperature_maxi  real,TStamp_soil3temperature_maxi  bigint,recdate_soil3temperature_maxi  bigint,recdateTZ_soil3temperature_maxi  bigint,soil1moisture_mini  real,TStamp_soil1moisture_mini  bigint,recdate_soil1moisture_mini  bigint,recdateTZ_soil1moisture_mini  bigint,soil1moisture_maxi  real,TStamp_soil1moisture_maxi  bigint,recdate_soil1moisture_maxi  bigint,recdateTZ_soil1moisture_maxi  bigint,soil2moisture_mini  real,TStamp_soil2moisture_mini  bigint,recdate_soil2moisture_mini  bigint,recdateTZ_soil2moisture_mini  bigint,soil2moisture_maxi  real,TStamp_soil2moisture_maxi  bigint,recdate_soil2moisture_maxi  bigint,recdateTZ_soil2moisture_maxi  bigint,soil3moisture_mini  real,TStamp_soil3moisture_mini  bigint,recdate_soil3moisture_mini  bigint,recdateTZ_soil3moisture_mini  bigint,soil3moisture_maxi  real,TStamp_soil3moisture_maxi  bigint,recdate_soil3moisture_maxi  bigint,recdateTZ_soil3moisture_maxi  bigint, CONSTRAINT MiniMaxi" & I_table & "_pkey PRIMARY KEY (Tstamp)) "
        Dim ordreD As String
        Try
            If I_drv.Substring(0, 2) = "My" Then
                ordre = ordre & " ENGINE=InnoDB DEFAULT CHARSET=latin1;"

            End If

            ' Encode runs after the suffix is added, so the retry below reuses the same text.
            ordre = Encode(ordre)
            cmd = New OdbcCommand(ordre, Connection)
            cmd.ExecuteNonQuery()

            Return True

        Catch e As Exception
            ordreD = "drop table MiniMaxi" + I_table + ";"
            Try

                cmd = New OdbcCommand(ordreD, Connection)
                cmd.ExecuteNonQuery()
                ' The drop above runs in whatever database the connection is using; USE is issued
                ' only before the second create.
                If I_drv.Substring(0, 2) = "My" Then
                    ordreUse = " USE " + I_db
                    cmd = New OdbcCommand(ordreUse, Connection)
                    cmd.ExecuteNonQuery()
                End If
                cmd = New OdbcCommand(ordre, Connection)
                cmd.ExecuteNonQuery()
                Return True
            Catch z As Exception


                Return False
            End Try

        End Try
        Return True

    End Function

    ''' <summary>
    ''' Copies the newest row's running totals, wind values and stamps into Old_datarecord, so day,
    ''' month, year and total sums continue across restarts. The query sorts on its first column,
    ''' tstamp, and takes one row. An empty table, or a NULL in any column read, returns False; with
    ''' a NULL, the fields read before it keep their new values.
    ''' </summary>
    Public Shared Function Last_DB_DATA() As Boolean

        Dim good As Boolean = False


        ' ExecuteReader below is outside any Try, so a connection or query failure reaches the
        ' caller.
        If Connection.State <> ConnectionState.Open Then

            Connexion_DB()

        End If


        Dim sql As String = "select Tstamp,recdatetz ,rain_total,rain_yearly,rain_monthly,rain_daily,windspeed,windrunyearly,windrunmonthly,windrundaily, degdaysheatingdaily,degdaysheatingmonthly,degdaysheatingyearly,degdayscoolingdaily,degdayscoolingmonthly,degdayscoolingyearly,winddir, daily_ET, daily_UV, daily_SolarRad from " + I_table _
        + " order by 1 desc limit 1;"

        cmd = New OdbcCommand(sql, Connection)
        Reader = cmd.ExecuteReader()

        ' The limit allows at most one row, so this loop runs once or not at all.
        While Reader.Read()

            Try

                Old_datarecord.packedTime = Reader("tstamp")
                Old_datarecord.recdateTZ = Reader("recdatetz")

                Old_datarecord.rain_total = Reader("rain_total")
                Old_datarecord.rain_yearly = Reader("rain_yearly")
                Old_datarecord.rain_monthly = Reader("rain_monthly")
                Old_datarecord.rain_daily = Reader("rain_daily")

                Old_datarecord.windrunyearly = Reader("windrunyearly")
                Old_datarecord.windrunmonthly = Reader("windrunmonthly")
                Old_datarecord.windrundaily = Reader("windrundaily")
                Old_datarecord.windDirection = Reader("winddir")
                Old_datarecord.windSpeed = Reader("windspeed")


                Old_datarecord.daily_ET = Reader("daily_ET")
                Old_datarecord.daily_UV = Reader("daily_UV")
                Old_datarecord.daily_solarrad = Reader("daily_SolarRad")

                Old_datarecord.degdayscoolingyearly = Reader("degdayscoolingyearly")
                Old_datarecord.degdayscoolingmonthly = Reader("degdayscoolingmonthly")
                Old_datarecord.degdayscoolingdaily = Reader("degdayscoolingdaily")

                Old_datarecord.degdaysheatingyearly = Reader("degdaysheatingyearly")
                Old_datarecord.degdaysheatingmonthly = Reader("degdaysheatingmonthly")
                Old_datarecord.degdaysheatingdaily = Reader("degdaysheatingdaily")
                good = True

            Catch ex As Exception
                good = False
            End Try

        End While


        Reader.Close()

        Return good

    End Function

    ''' <summary>
    ''' Sums instantrain over rows newer than one hour before DataRecord.packedTime; for packedTime
    ''' 7200 the filter is tstamp &gt; 3600. No rows give a NULL sum and the result 0, and a read
    ''' error also leaves 0. The current record is not yet stored, so callers add its rain
    ''' themselves.
    ''' </summary>
    Private Shared Function pluie1H() As Single

        If Connection.State <> ConnectionState.Open Then

            Connexion_DB()

        End If
        Dim ret As Single


        Dim sql As String = "select sum(instantrain) as R1H from " + I_table + " where tstamp > " & CStr(DataRecord.packedTime - 3600) + " ;"
        cmd = New OdbcCommand(sql, Connection)
        Reader = cmd.ExecuteReader()

        Reader.Read()


        Try
            If IsDBNull(Reader("R1H")) Then
                ret = 0
            Else
                ret = Reader("R1H")

            End If

        Catch ex As Exception

        End Try

        Reader.Close()

        Return ret


    End Function

    ''' <summary>
    ''' Counts rows with tstamp at or after DataRecordLive − 3600 into nbRecPerHour; on an error the
    ''' field keeps its previous value.
    ''' </summary>
    Public Shared Sub LastHourdata()

        If Connection.State <> ConnectionState.Open Then

            Connexion_DB()

        End If

        Dim sql As String = "select count(*) as nbrecperhour from " + I_table + " where tstamp >= " & CStr(DataRecordLive - 3600) + " ;"


        Try
            cmd = New OdbcCommand(sql, Connection)
            Reader = cmd.ExecuteReader()

            Reader.Read()

            nbRecPerHour = CInt(Reader("nbrecperhour"))


            ' A count of 0 becomes 12, so the divisions by nbRecPerHour in Calcul_standards get a
            ' nonzero divisor.
            If IsDBNull(Reader("nbrecperhour")) Or nbRecPerHour = 0 Then
                nbRecPerHour = 12
                Reader.Close()
                Exit Sub
            End If

        Catch ex As Exception

        End Try

        Reader.Close()

    End Sub

    ''' <summary>
    ''' Opens, writes and closes file number 2 for each line, so the log is complete after every
    ''' call. Any error, such as that file number already being open or the folder missing, drops
    ''' the line silently.
    ''' </summary>
    Public Shared Sub WriteLog(ByVal Ligne As String)

        Try
            FileOpen(2, METEO_LOG, OpenMode.Append, OpenAccess.Write)
            PrintLine(2, Ligne)
            FileClose(2)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sums instantrain over the 86400 seconds before DataRecordLive, returning 0 on no rows or on
    ''' error in the same way.
    ''' </summary>
    Public Shared Function Pluie24H() As Single

        If Connection.State <> ConnectionState.Open Then

            Connexion_DB()

        End If

        Try

            Dim sql As String = "select sum(instantrain) as rain from " + I_table + " where tstamp > " & CStr(DataRecordLive - 86400) + " ;"

            cmd = New OdbcCommand(sql, Connection)
            Reader = cmd.ExecuteReader()

            Reader.Read()

            ' An empty window gives a NULL sum, which leaves the result at 0.
            If Not IsDBNull(Reader("rain")) Then Pluie24H = Reader("rain")

            If IsDBNull(Pluie24H) Then

                Pluie24H = 0
            End If

            Reader.Close()

        Catch ex As Exception

            Pluie24H = 0

        End Try

    End Function

    ''' <summary>
    ''' Change in sea-level pressure over three hours: DataRecord.sealevelpressure minus the oldest
    ''' stored value with tstamp at or after DataRecordLive − 10800. A current 1015.2 with an oldest
    ''' 1013.0 gives 2.2. With no row in the window, reading the column throws and the result is 0.
    ''' </summary>
    Public Shared Function Baro3H() As Double

        If Connection.State <> ConnectionState.Open Then

            Connexion_DB()

        End If
        Dim BaroInit, LastBaro As Double

        Try

            Dim sql As String = "select tstamp,sealevelpressure from " + I_table + " where tstamp >= " & CStr(DataRecordLive - 10800) + " order by 1 asc limit 1;"


            cmd = New OdbcCommand(sql, Connection)
            Reader = cmd.ExecuteReader()

            Reader.Read()

            ' LastBaro comes from the record being built, so sealevelpressure must already be set,
            ' as Calcul_standards does before calling.
            LastBaro = DataRecord.sealevelpressure
            BaroInit = Reader("sealevelpressure")

            Baro3H = LastBaro - BaroInit

            Reader.Close()

        Catch ex As Exception

            If Reader IsNot Nothing Then Reader.Close()
            Baro3H = 0

        End Try

    End Function

    Public Shared Function LastOutdoorTemp() As Single

        If Connection.State <> ConnectionState.Open Then

            Connexion_DB()

        End If

        Try

            ' The newest value at or after DataRecordLive is returned. No row gives 0.
            Dim sql As String = "select outdoortemperature from " + I_table + " where tstamp >= " & CStr(DataRecordLive) + " order by tstamp desc limit 1;"

            cmd = New OdbcCommand(sql, Connection)
            Reader = cmd.ExecuteReader()

            Reader.Read()

            LastOutdoorTemp = Reader("outdoortemperature")


            Reader.Close()

        Catch ex As Exception

            LastOutdoorTemp = 0

        End Try

    End Function

    ''' <summary>
    ''' Reads max(tstamp) up to five times, reconnecting when needed. On success it stores the value
    ''' in TstampInit, reloads Old_datarecord through Last_DB_DATA and returns the value. An empty
    ''' table yields NULL, CULng throws, and that try counts as failed. After five failures
    ''' NouvelleTable offers to recreate the tables, the connection is closed and 0 is returned.
    ''' </summary>
    Public Shared Function TestTS1() As UInt64


        Dim compteur As Short


        ' Each pass may call Connexion_DB, which itself tries five times with a message box per
        ' failure.
        For compteur = 1 To 5

            Try
                Try
                    If Connection.State <> ConnectionState.Open Then
                        Connexion_DB()
                    End If
                Catch ex As Exception

                    Connexion_DB()
                End Try 'fin du gestionnaire d'erreur

                Dim sql As String = "select max(tstamp) as tstamp from " + I_table + " ;"

                cmd = New OdbcCommand(sql, Connection)
                Reader = cmd.ExecuteReader()

                Reader.Read()

                TstampInit = CULng(Reader("tstamp"))

                Reader.Close()

                If IsDBNull(TstampInit) Then

                    Return 0
                Else
                    Last_DB_DATA()
                    Return TstampInit
                End If

            Catch ex As Exception
                If Reader IsNot Nothing Then Reader.Close()
            End Try
        Next
        NouvelleTable()

        DéConnexion_DB()
        Return 0
    End Function

    ''' <summary>
    ''' Reads the newest MiniMaxi stamp into TS_minimaxi, then that row's t_in_mini, h_in_mini and
    ''' their stamps. It returns False when all four are 0 and True otherwise, closing the
    ''' connection in both cases. Any exception, including an empty table whose max is NULL, ends in
    ''' the empty Catch, and the function returns its default False with the connection left open.
    ''' </summary>
    Public Shared Function Check_minimaxi() As Boolean

        Dim sql As String

        Try

            If Connection.State <> ConnectionState.Open Then

                Connexion_DB()

            End If

            sql = "select max(tstamp) as tstamp from MiniMaxi" + I_table + " ;"

            cmd = New OdbcCommand(sql, Connection)
            Reader = cmd.ExecuteReader()

            Reader.Read()


            TS_minimaxi = CULng(Reader("tstamp"))

            Reader.Close()

            sql = "select t_in_mini as Tm,TStamp_t_in_mini as Tts, h_in_mini as Hm,TStamp_h_in_mini as Hts from MiniMaxi" + I_table + " where tstamp=" & CStr(TS_minimaxi) + " ;"

            cmd = New OdbcCommand(sql, Connection)
            Reader = cmd.ExecuteReader()

            Reader.Read()

            If CSng(Reader("Tm")) = 0 And CSng(Reader("Tts")) = 0 And CSng(Reader("Hm")) = 0 And CSng(Reader("Hts")) = 0 Then
                Reader.Close()

                DéConnexion_DB()
                Return False
            Else

                Reader.Close()
                DéConnexion_DB()
                Return True
            End If


        Catch ex As Exception

        End Try


    End Function

    ''' <summary>
    ''' Returns only the whole-hour part of the local offset at LaDate, daylight saving included:
    ''' +05:30 gives 5 and −03:30 gives −3.
    ''' </summary>
    Public Shared Function TimeZoneOffset(LaDate As DateTime) As Short

        Dim objTimeZone As TimeZone = TimeZone.CurrentTimeZone

        TimeZoneOffset = CShort(objTimeZone.GetUtcOffset(LaDate).Hours)


    End Function


    ''' <summary>
    ''' Recdate must be at least 12 characters in the form yyyyMMddHHmm. Seconds are always 0. The
    ''' stamp goes through ToUniversalTime as a local time; the epoch is already UTC.
    ''' </summary>
    Public Shared Function Dat2Ts(ByRef Recdate As String) As UInt64

        Dim dt1 As Date
        ' The substrings are converted implicitly to Integer, so a non-digit or a string under 12
        ' characters throws.
        Dim dt As Date = New Date(Recdate.Substring(0, 4), Recdate.Substring(4, 2), Recdate.Substring(6, 2), Recdate.Substring(8, 2), Recdate.Substring(10, 2), 0)
        dt1 = dt.ToUniversalTime
        Dim dt2 As New Date(1970, 1, 1, 0, 0, 0)


        ' A local time before the epoch gives a negative difference, which CULng rejects with an
        ' OverflowException.
        Return CULng(DateDiff(DateInterval.Second, dt2, dt1))


    End Function

    ''' <summary>
    ''' The wall time is taken as UTC, so the result counts its seconds from the epoch.
    ''' </summary>
    Public Shared Function Dat2TsTZ(ByRef Recdate As String) As UInt64

        Dim dt As Date = New Date(Recdate.Substring(0, 4), Recdate.Substring(4, 2), Recdate.Substring(6, 2), Recdate.Substring(8, 2), Recdate.Substring(10, 2), 0)
        Dim dt2 As New Date(1970, 1, 1, 0, 0, 0)


        ' For the same text, the result exceeds Dat2Ts by the local UTC offset: in a zone at
        ' UTC+2, by 7200.
        Return CULng(DateDiff(DateInterval.Second, dt2, dt))


    End Function


    ''' <summary>
    ''' Formats the stamp as UTC wall time and drops the seconds, so it inverts Dat2TsTZ: 90 seconds
    ''' past the epoch gives minute 01.
    ''' </summary>
    Public Shared Function Ts2Dat(ByRef _UnixTimeStamp As UInt64) As String
        'retourne une chaine de caractére depuis le timestamp
        Dim Newdate As Date = TS2Datetime(_UnixTimeStamp)


        Return Format(Newdate, "yyyyMMddHHmm")

    End Function
    ''' <summary>
    ''' TS2Datetime returns an Unspecified Date, which ToLocalTime treats as UTC, so this inverts
    ''' Dat2Ts and shows local wall time.
    ''' </summary>
    Public Shared Function Ts2DatTZ(ByRef _UnixTimeStamp As UInt64) As String
        'retourne une chaine de caractére depuis le timestamp
        Dim Newdate As Date = TS2Datetime(_UnixTimeStamp)


        Return Format(Newdate.ToLocalTime, "yyyyMMddHHmm")

    End Function


#End Region

#Region "Calculs standards"

    ''' <summary>
    ''' Averages solarradiation over today's rows into DataRecord.daily_solarrad.
    ''' </summary>
    Public Shared Sub calc_rad()

        Dim sql As String = ""

        If Connection.State <> ConnectionState.Open Then

            Connexion_DB()

        End If
        ' The first 8 digits of recdateTZ plus 0000 give the day's first minute in the same
        ' yyyyMMddHHmm form. This line is outside the Try, so a recdateTZ under 8 digits throws to
        ' the caller.
        sql = "SELECT avg(solarradiation) FROM " + I_table + " WHERE recdatetz >= " & DataRecord.recdateTZ.ToString.Substring(0, 8) & "0000 ;"

        Try

            cmd = New OdbcCommand(sql, Connection)
            Reader = cmd.ExecuteReader()

            Reader.Read()

            ' With no rows today the average is NULL, the assignment throws, and daily_solarrad
            ' keeps its old value.
            DataRecord.daily_solarrad = Reader(0)

            Reader.Close()

        Catch ex As Exception


        End Try

    End Sub
    ''' <summary>
    ''' Fills the derived fields of DataRecord and must run before scharge_DB, which clears it.
    ''' calc_rad and LastHourdata come first because the daily radiation and nbRecPerHour they set
    ''' are used below. The rest runs inside one Try, so an exception skips every later step and
    ''' leaves the earlier ones done.
    ''' </summary>
    Public Shared Sub Calcul_standards()

        calc_rad()   'calcul de la moyenne solarradiation depuis jour

        LastHourdata()
        Try

            ' Rain per record times records per hour: rain 0.2 with 12 records an hour gives 2.4.
            If DataRecord.hiRainRate = 0 AndAlso DataRecord.isVantagePro2 = False Then
                DataRecord.hiRainRate = DataRecord.rain * nbRecPerHour
            End If

            If nbRecPerHour > 255 Then nbRecPerHour = 255

            ' A missing sea-level pressure is derived from the station pressure, and a missing
            ' station pressure from the sea-level one. At Altitude 100, a barometer of 1000 gives
            ' 1000 + 100 × 0.120482 ≈ 1012.05.
            If DataRecord.barometer <> 0 Then
                If DataRecord.sealevelpressure = 0 Then
                    DataRecord.sealevelpressure = Prel(DataRecord.barometer, Altitude)

                End If
            Else
                DataRecord.barometer = Barom(DataRecord.sealevelpressure, Altitude)
            End If

            ' Readings below −100 are replaced by the last stored outside temperatures.
            If DataRecord.outsideTemp < -100 Then
                DataRecord.outsideTemp = old_outsideTemp
                DataRecord.lowOutsideTemp = old_lowoutsideTemp
                DataRecord.hiOutsideTemp = old_hioutsideTemp
            End If


            ' The dew point computed here feeds frostpoint, vaporpressure, cloudbase and the
            ' outdoor heat index below, so it must come first.
            DataRecord.prose = PtRosee(DataRecord.outsideTemp, DataRecord.outsideHum)
            DataRecord.frostpoint = FrostPoint(DataRecord.outsideTemp, DataRecord.prose)
            DataRecord.insidedewpoint = PtRosee(DataRecord.insideTemp, DataRecord.insideHum)
            DataRecord.vaporpressure = VaporPress(DataRecord.prose)
            DataRecord.airdensity = AirDensity(DataRecord.barometer, DataRecord.outsideTemp, DataRecord.vaporpressure)
            ' A virtual temperature already supplied in the record is kept.
            If DataRecord.virtualtemperature = 0 Then
                DataRecord.virtualtemperature = VirtualT(DataRecord.barometer, DataRecord.outsideTemp, DataRecord.vaporpressure)
            End If
            DataRecord.cloudbase = CloudBase(DataRecord.outsideTemp, DataRecord.prose)
            DataRecord.windchill = WindChill(DataRecord.outsideTemp, DataRecord.windSpeed)
            DataRecord.outheatindex = DataRecord.outsideTemp
            ' Outside these bounds the heat index equals the temperature.
            If DataRecord.outsideTemp > 25 And DataRecord.outsideHum > 40 Then
                DataRecord.outheatindex = Humidex(DataRecord.outsideTemp, DataRecord.prose)

            End If
            DataRecord.inheatindex = DataRecord.insideTemp
            If DataRecord.insideTemp > 25 And DataRecord.insideHum > 40 Then
                DataRecord.inheatindex = Humidex(DataRecord.insideTemp, DataRecord.insidedewpoint)
            End If

            DataRecord.pressaltitude = PressAltitude(DataRecord.barometer)
            DataRecord.barometer3h = Baro3H()
            DataRecord.moonphase = Moon(DataRecord.packedTime)

            DataRecord.degdayscooling = 0
            DataRecord.degdaysheating = 0

            ' Degree days for one record: the difference from the trigger is divided by the
            ' records per hour implied by archiveInterval, then by 24. TriggerHeat 18, outsideTemp
            ' 10 and archiveInterval 5 give 8 / 12 / 24 ≈ 0.0278. An archiveInterval of 0 makes 60
            ' / 0 infinite and the result 0.
            If DataRecord.outsideTemp < TriggerHeat Then

                DataRecord.degdaysheating = CSng((TriggerHeat - DataRecord.outsideTemp) / (60 / DataRecord.archiveInterval)) / 24


            End If

            If DataRecord.outsideTemp > TriggerCool Then

                DataRecord.degdayscooling = CSng((DataRecord.outsideTemp - TriggerCool) / (60 / DataRecord.archiveInterval)) / 24

            End If


            ' Distance per record: windSpeed 12 with 12 records an hour gives 1.
            DataRecord.windrun = DataRecord.windSpeed / nbRecPerHour

            ' A missing previous stamp, such as 0 after a fresh start, becomes the 9-digit
            ' 100000000 so the Substring calls below work. Its year "1000", month "00" and day
            ' "00" match no 12-digit stamp, so every daily, monthly and yearly total restarts.
            If Old_datarecord.recdateTZ < 1000000000 Then
                Old_datarecord.recdateTZ = 100000000
            End If

            ' When the day digits match the previous record, the totals add the new values;
            ' otherwise they restart from this record. daily_solarrad is reset only on a new day
            ' and otherwise keeps the average from calc_rad.
            If DataRecord.recdateTZ.ToString.Substring(6, 2) <> Old_datarecord.recdateTZ.ToString.Substring(6, 2) Then
                DataRecord.daily_ET = DataRecord.ET
                DataRecord.daily_UV = DataRecord.UV
                DataRecord.daily_solarrad = DataRecord.solarRad
                DataRecord.rain_daily = DataRecord.rain
                DataRecord.windrundaily = DataRecord.windrun
                DataRecord.degdaysheatingdaily = DataRecord.degdaysheating
                DataRecord.degdayscoolingdaily = DataRecord.degdayscooling

            Else

                DataRecord.windrundaily = Old_datarecord.windrundaily + DataRecord.windrun
                DataRecord.rain_daily = Old_datarecord.rain_daily + DataRecord.rain
                DataRecord.daily_ET = Old_datarecord.daily_ET + DataRecord.ET
                DataRecord.daily_UV = Old_datarecord.daily_UV + DataRecord.UV
                DataRecord.degdaysheatingdaily = Old_datarecord.degdaysheatingdaily + DataRecord.degdaysheating
                DataRecord.degdayscoolingdaily = Old_datarecord.degdayscoolingdaily + DataRecord.degdayscooling


            End If

            ' Compares the month digits only. On a new month the monthly sums restart from this
            ' record. Otherwise they add, and rain_total also adds unless PluieTot is set.
            If DataRecord.recdateTZ.ToString.Substring(4, 2) <> Old_datarecord.recdateTZ.ToString.Substring(4, 2) Then
                DataRecord.rain_monthly = 0
                DataRecord.windrunmonthly = DataRecord.windrun
                DataRecord.rain_monthly = DataRecord.rain
                DataRecord.windrunmonthly = DataRecord.windrun
                DataRecord.degdaysheatingmonthly = DataRecord.degdaysheating
                DataRecord.degdayscoolingmonthly = DataRecord.degdayscooling
            Else

                DataRecord.degdaysheatingmonthly = Old_datarecord.degdaysheatingmonthly + DataRecord.degdaysheating
                DataRecord.degdayscoolingmonthly = Old_datarecord.degdayscoolingmonthly + DataRecord.degdayscooling

                DataRecord.windrunmonthly = Old_datarecord.windrunmonthly + DataRecord.windrun

                If Not PluieTot Then

                    DataRecord.rain_total = Old_datarecord.rain_total + DataRecord.rain
                End If

                DataRecord.rain_monthly = Old_datarecord.rain_monthly + DataRecord.rain

            End If


            ' Compares the four year digits; a new year restarts the yearly sums from this record.
            If DataRecord.recdateTZ.ToString.Substring(0, 4) <> Old_datarecord.recdateTZ.ToString.Substring(0, 4) Then

                DataRecord.rain_yearly = DataRecord.rain
                DataRecord.windrunyearly = DataRecord.windrun
                DataRecord.degdaysheatingyearly = DataRecord.degdaysheating
                DataRecord.degdayscoolingyearly = DataRecord.degdayscooling
            Else
                DataRecord.degdaysheatingyearly = Old_datarecord.degdaysheatingyearly + DataRecord.degdaysheating
                DataRecord.degdayscoolingyearly = Old_datarecord.degdayscoolingyearly + DataRecord.degdayscooling
                DataRecord.windrunyearly = Old_datarecord.windrunyearly + DataRecord.windrun
                DataRecord.rain_yearly = Old_datarecord.rain_yearly + DataRecord.rain

            End If

            ' Stored rows cover the past hour without this record, so its rain is added: 0.4 in
            ' the table plus 0.2 now gives 0.6.
            If IsDBNull(pluie1H()) Then
                DataRecord.rain_1hour = DataRecord.rain
            Else
                DataRecord.rain_1hour = pluie1H() + DataRecord.rain
            End If

            ' The 24-hour window is anchored on DataRecordLive, not on packedTime.
            If IsDBNull(Pluie24H()) Then
                DataRecord.last24hrrain = DataRecord.rain
            Else
                DataRecord.last24hrrain = Pluie24H() + DataRecord.rain
            End If

            If Not PluieTot Then
                DataRecord.rain_total = Old_datarecord.rain_total + DataRecord.rain
            End If

            If IsDBNull(pluie1H()) Then
                DataRecord.rain_1hour = DataRecord.rain
            Else
                DataRecord.rain_1hour = pluie1H() + DataRecord.rain
            End If

            If IsDBNull(Pluie24H()) Then
                DataRecord.last24hrrain = DataRecord.rain
            Else
                DataRecord.last24hrrain = Pluie24H() + DataRecord.rain

            End If
        Catch ex As Exception

            ' Fields set before the failure keep their new values.
            WriteLog(DataRecord.recdateTZ.ToString & vbCr & ex.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Base-10 logarithm through the natural log: Log10(100) = 2. Zero gives −Infinity and a
    ''' negative number gives NaN.
    ''' </summary>
    Public Shared Function Log10(ByRef number As Double) As Double


        Log10 = Math.Log(number) / 2.30258509299405

    End Function


    ''' <summary>
    ''' Rounded to one place: 212 gives 100 and 50 gives 10.
    ''' </summary>
    Public Shared Function F2C(ByVal F As Single) As Single   ' conversion de FAHRENHEIT à CELSIUS

        F2C = Math.Round(((F - 32) / 1.8F), 1)


    End Function

    ''' <summary>
    ''' Scales by 0.0338639: 30000 gives about 1015.9.
    ''' </summary>
    Public Shared Function Hg2hPa(ByVal Hg As Single) As Single   ' conversion de Hg psi à hPa

        Hg2hPa = Hg * 0.0338639
    End Function

    ''' <summary>
    ''' Multiplies by 2.54 and rounds to two places through a Single: 1 gives 2.54.
    ''' </summary>
    Public Shared Function In2cm(ByVal Inch As Single) As Double  '  conversion de POUCES à CENTIMETRES
        In2cm = CSng(Math.Round(Inch * 2.54F, 2))
    End Function

    ''' <summary>
    ''' Vapour pressure from the dew point, using the same exponential form as PtRosee and rounded
    ''' to one place: a dew point of 10 gives 6.1078 × 10^(75 / 247.3) ≈ 12.3.
    ''' </summary>
    Private Shared Function VaporPress(ByVal PRose As Double) As Double

        VaporPress = CSng(Math.Round(6.1078 * (10 ^ (7.5 * PRose / (237.3 + PRose))), 1))

    End Function

    Private Shared Function VaporPressSatur(ByVal TempO As Single) As Double

        VaporPressSatur = CSng(6.1078 * (10 ^ (7.5 * TempO / (TempO + 237.7))))
    End Function


    ''' <summary>
    ''' Adds a dry-air part, PA × 100 / (287.05 × (T + 273.15)), to a vapour part from the
    ''' saturation pressure at T, and rounds to four places. PA 1013.25 and T 15 give about 1.2250 +
    ''' 0.0128 = 1.2378.
    ''' </summary>
    Private Shared Function AirDensity(ByVal PA As Single, ByVal T As Single, ByVal Press As Double) As Double

        Dim VapP As Double


        VapP = (6.1078 * (10 ^ (7.5 * T / (T + 237.3))))
        AirDensity = CSng(Math.Round((PA * 100 / (287.05 * (T + 273.15))) + (VapP * 100 / (461.495 * (T + 273.15))), 4))

    End Function

    Private Shared Function Evapo(ByVal VP As Single, ByVal VPA As Single, ByVal V As Single) As Single

        Evapo = Math.Round(484 * (1 + (0.6 * (V / 3.6) * (VPA - VP))) / 10, 1)
    End Function

    ''' <summary>
    ''' Computes (T + 273.15) / (1 − 0.378 × Press / PA) − 273.15, rounded to one place: T 20, Press
    ''' 12.3 and PA 1000 give about 21.4.
    ''' </summary>
    Private Shared Function VirtualT(ByVal PA As Single, ByVal T As Single, ByVal Press As Double) As Double

        VirtualT = CSng(Math.Round((T + 273.15F) / (1 - (0.378 * (Press / PA))) - 273.15, 1))

    End Function

    ''' <summary>
    ''' VP is the saturation pressure at T, and VP × H / 611 feeds the inverted exponential with B =
    ''' 237.7. At T 20 and H 100: VP ≈ 23.38, the ratio ≈ 3.83, its log ≈ 0.583 and the result 20.0.
    ''' An H of 0 makes the log −Infinity and the result NaN.
    ''' </summary>
    Private Shared Function PtRosee(ByVal T As Single, ByVal H As Single) As Single
        Dim VP As Single
        Dim B As Double

        VP = (6.1078 * (10 ^ (7.5 * T / (T + 237.3))))
        B = 237.7

        PtRosee = Math.Round((B * Log10(VP * H / 611)) / (7.5 - Log10(VP * H / 611)), 1)

    End Function

    ''' <summary>
    ''' Temperature–dew point spread times 1000 / 8.01, rounded to a whole number: a spread of 5
    ''' gives 624.
    ''' </summary>
    Private Shared Function CloudBase(ByVal T As Single, ByVal Prose As Double) As Single

        CloudBase = Math.Round((T - Prose) * 1000 / 8.01)
    End Function

    ''' <summary>
    ''' Applies only when V is above 5 and T below 5; otherwise returns T. T 0 and V 20 give 13.12 −
    ''' 11.37 × 20^0.16 ≈ −5.2.
    ''' </summary>
    Private Shared Function WindChill(ByVal T As Single, ByVal V As Single) As Single

        WindChill = T
        If (V > 5) And (T < 5) Then WindChill = Math.Round(13.12 + (0.6215 * T) - (11.37 * (V ^ 0.16)) + (0.3965 * T * (V ^ 0.16)), 1)

    End Function

    ''' <summary>
    ''' Prel and Barom below are inverse shifts by A × 0.120482; A 100 moves the pressure by about
    ''' 12.05.
    ''' </summary>
    Public Shared Function Prel(ByVal P As Single, ByVal A As Single) As Single
        ' pression relative  
        Prel = P + A * 0.120482F

    End Function

    Public Shared Function Barom(ByVal P As Single, ByVal A As Single) As Single
        ' pression absolue
        Barom = P - A * 0.120482F

    End Function

    ''' <summary>
    ''' A pressure of 1013.25 gives 0 and 900 gives about 988.
    ''' </summary>
    Private Shared Function PressAltitude(ByVal P As Single) As Single

        PressAltitude = (1.0 - ((P / 1013.25) ^ 0.190263)) * 44307.69

    End Function

    ''' <summary>
    ''' Adds 0.5555 × (e − 10) to T, where e grows with the dew point through the exponential. T 30
    ''' with dew point 20 gives about 37.6. Only T above 25 is changed.
    ''' </summary>
    Private Shared Function Humidex(ByVal T As Single, ByVal Prose As Double) As Single
        ' http ://weather.uwyo.edu/upperair/indices.html
        Humidex = T
        If T > 25 Then Humidex = Math.Round(T + 0.5555 * (6.11 * Math.Exp(5417.753 * (0.0036608 - 1 / (273.16 + Prose))) - 10.0), 1)

    End Function

    ''' <summary>
    ''' kt is 1 at or above 0 and −Log10(−T) below it, and T + 0.001 keeps the division finite at T
    ''' = 0. The result is capped at 0 and rounded to four places. At T = 0 the fraction is about
    ''' 0.0009, so the result is the dew point plus that, capped at 0.
    ''' </summary>
    Public Shared Function FrostPoint(ByRef T As Single, ByRef Prose As Single) As Single
        Dim PF, Ftemp As Single
        Dim kt As Double


        kt = 1
        If T < 0 Then kt = -Log10(-T)

        Ftemp = Prose + 2671.02 / (2954.61 / (T + 0.001) + 2.193665 * kt - 13.3448) - T  '    deg C

        If Ftemp > 0 Then Ftemp = 0

        PF = Math.Round(Ftemp, 4)


        Return PF

    End Function

    ''' <summary>
    ''' Returns 2 when the stamp lies within the year's pair in annees, bounds included, and 1
    ''' otherwise. The epoch passes through ToUniversalTime as a local time before the seconds are
    ''' added, so the year is read from a time shifted by the local offset. A year not filled by
    ''' CalcHeureEte has both bounds 0, so only stamp 0 would match.
    ''' </summary>
    Private Shared Function HeureEte(ByVal timestamp As UInt64) As Integer

        Dim dt1 As Date
        Dim dt2 As New Date(1970, 1, 1, 0, 0, 0)

        HeureEte = 1
        dt1 = dt2.ToUniversalTime
        dt2 = dt1.AddSeconds(timestamp)
        If (timestamp >= annees(dt2.Year, 0) And timestamp <= annees(dt2.Year, 1)) Then

            HeureEte = 2

        End If

    End Function

    ''' <summary>
    ''' Days 25 to 31 of months 03 and 10 hold exactly one Sunday. Weekday with Monday first numbers
    ''' Sunday 7, so 32 − Lj gives that day: a Monday 25th gives 31 and a Sunday 25th gives 25.
    ''' CDate parses the text in the current culture, so the culture must read the day first. annees
    ''' stores the seconds from the shifted epoch to 02:00 local on that day, converted to UTC.
    ''' </summary>
    Private Shared Function CalcHeureEte(ByVal annee As Integer) As Integer

        Dim L1 As String
        Dim Lj As Short
        Dim dt1 As Date
        Dim dt2 As New Date(1970, 1, 1, 0, 0, 0)


        dt1 = dt2.ToUniversalTime
        L1 = "25/03/" + CStr(annee) + " 02:00:00"
        Lj = CShort(Weekday(CDate(L1), FirstDayOfWeek.Monday))
        annees(annee, 0) = DateDiff(DateInterval.Second, dt1, CDate(CStr(32 - Lj) + L1.Substring(2)).ToUniversalTime)
        L1 = "25/10/" + CStr(annee) + " 02:00:00"
        Lj = CShort(Weekday(CDate(L1), FirstDayOfWeek.Monday))
        annees(annee, 1) = DateDiff(DateInterval.Second, dt1, CDate(CStr(32 - Lj) + L1.Substring(2)).ToUniversalTime)


    End Function

    ''' <summary>
    ''' Days since the reference date times 0.03386319, the reciprocal of intLunes, give a cycle
    ''' count. IEEERemainder keeps the fraction in −0.5 to 0.5, so ds 3.75 gives −0.25 and the
    ''' result 29.53059 − 7.38 ≈ 22.15. Results lie from 0 up to intLunes.
    ''' </summary>
    Public Shared Function Moon(ByVal TS As UInt64) As Double

        Dim datei As Date
        Dim datej As TimeSpan
        Dim DiffDateIcat As Double


        datei = TS2Datetime(TS)

        datej = datei.Subtract(New DateTime(1984, 1, 1, 0, 0, 0))
        DiffDateIcat = datej.TotalDays

        Dim ds As Double = DiffDateIcat * 0.03386319 - 12.5

        Const intLunes As Double = 29.53059

        If Math.IEEERemainder(ds, 1) * intLunes < 0 Then
            Moon = intLunes + Math.IEEERemainder(ds, 1) * intLunes

        Else
            Moon = Math.IEEERemainder(ds, 1) * intLunes
        End If

    End Function

#End Region

    ''' <summary>
    ''' Adds the seconds to the epoch; the resulting Date has Unspecified kind and holds UTC wall
    ''' time.
    ''' </summary>
    Private Shared Function TS2Datetime(ByVal TS As UInt64) As Date

        Return New Date(1970, 1, 1, 0, 0, 0, 0).AddSeconds(TS)

    End Function


End Class
