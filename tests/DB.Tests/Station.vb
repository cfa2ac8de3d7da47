''' <summary>
''' The caller's part for the tests: connection settings, answers to the library's dialogs, records
''' filled as the station program fills them, and reads of what the library stored.
''' </summary>
Friend Module Station

    Public Const PostgreSQL As String = "PostgreSQL Unicode"
    Public Const MySQL As String = "MySQL ODBC Driver"
    Public ReadOnly LogFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "db-tests.log")

    ''' <summary>
    ''' Sets the settings of the database made by setup.sh and starts the library's state afresh,
    ''' as a new start of the program does.
    ''' </summary>
    Public Sub Use(drv As String, table As String)
        I_type_acces = False
        I_drv = drv
        I_host = "localhost"
        I_port = If(drv = MySQL, "3306", "5432")
        I_db = "meteo"
        I_user = "meteo"
        I_pw = "meteo"
        I_table = table
        METEO_LOG = LogFile
        Altitude = 100
        TriggerHeat = 18
        TriggerCool = 24
        LastDBTstamp = 0
        Recup_jour = False
        Old_datarecord = New _DATARECORD
        DataRecord = New _DATARECORD
        ' The day-row state of the MinMax module, as a new process has it.
        For Each field In GetType(WeatherDatabase).Assembly.GetType("DB.MinMax").GetFields(Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            field.SetValue(Nothing, If(field.FieldType.IsValueType, Activator.CreateInstance(field.FieldType), Nothing))
        Next
    End Sub

    ''' <summary>
    ''' Use, then empty tables made by NouvelleTable, its dialog answered Yes.
    ''' </summary>
    Public Sub Fresh(drv As String, table As String)
        Use(drv, table)
        Assert.True(Connexion_DB())
        Answering(DialogResult.Yes, Sub() Assert.True(NouvelleTable()))
    End Sub

    ''' <summary>
    ''' Runs the call, answering each dialog it opens with the given button; returns their titles.
    ''' </summary>
    Public Function Answering(answer As DialogResult, libraryCall As Action) As List(Of String)
        Return Answering(Function(title) answer, libraryCall)
    End Function

    ''' <summary>
    ''' Runs the call, answering each dialog it opens with the button that answer gives for its title.
    ''' </summary>
    Public Function Answering(answer As Func(Of String, DialogResult), libraryCall As Action) As List(Of String)
        Dim titles As New List(Of String)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           titles.Add(dialog.Text)
                                           dialog.DialogResult = answer(dialog.Text)
                                       Next
                                   End Sub
            timer.Start()
            libraryCall()
        End Using
        Return titles
    End Function

    ''' <summary>
    ''' One archive record of local time recdate (yyyyMMddHHmm), 5-minute interval, with plain readings.
    ''' </summary>
    Public Function Record(recdate As String) As _DATARECORD
        Dim rec As New _DATARECORD
        rec.packedTime = Dat2Ts(recdate)
        rec.recdate = Ts2Dat(rec.packedTime)
        rec.recdateTZ = Ts2DatTZ(rec.packedTime)
        rec.archiveInterval = 5
        rec.outsideTemp = 10
        rec.hiOutsideTemp = 10
        rec.lowOutsideTemp = 10
        rec.outsideHum = 80
        rec.insideTemp = 20
        rec.insideHum = 50
        rec.barometer = 1000
        rec.windSpeed = 12
        Return rec
    End Function

    ''' <summary>
    ''' Hands the record to the library as the caller does: Calcul_standards, then scharge_DB, whose
    ''' result it returns.
    ''' </summary>
    Public Function Store(rec As _DATARECORD) As Boolean
        DataRecord = rec
        DataRecordLive = rec.packedTime
        Calcul_standards()
        Return scharge_DB()
    End Function

    ''' <summary>
    ''' The rows of a query, run on a connection of the test's own, each as column name to value.
    ''' </summary>
    Public Function Rows(sql As String) As List(Of Dictionary(Of String, Object))
        Dim result As New List(Of Dictionary(Of String, Object))
        Using db As New OdbcConnection("Driver={" & I_drv & "};Server=localhost;Port=" & I_port & ";Database=meteo;Uid=meteo;Pwd=meteo;")
            db.Open()
            Using reader = New OdbcCommand(sql, db).ExecuteReader()
                While reader.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i = 0 To reader.FieldCount - 1
                        row(reader.GetName(i)) = reader(i)
                    Next
                    result.Add(row)
                End While
            End Using
        End Using
        Return result
    End Function

End Module
