''' <summary>
''' Connecting in each form, a failed connection, creating the tables, the log.
''' </summary>
Public Class ConnectionTests

    ''' <summary>
    ''' Each case starts from Use, which resets every setting, then sets I_type_acces from dsn.
    ''' I_DSN is set in every case, so only that flag differs between the two PostgreSQL rows.
    ''' </summary>
    <Theory>
    <InlineData(PostgreSQL, False)>
    <InlineData(MySQL, False)>
    <InlineData(PostgreSQL, True)>
    Public Sub Connects_and_disconnects_in_each_form(drv As String, dsn As Boolean)
        Use(drv, "vp2")
        I_type_acces = dsn
        I_DSN = "meteo"
        Assert.True(Connexion_DB())
        Assert.Equal(ConnectionState.Open, Connection.State)
        If drv = PostgreSQL Then
            ' A PostgreSQL session opened by Connexion_DB is expected to use the UTF8 client
            ' encoding.
            Assert.Equal("UTF8", New OdbcCommand("SHOW client_encoding", Connection).ExecuteScalar())
        End If
        DéConnexion_DB()
        Assert.Equal(ConnectionState.Closed, Connection.State)
    End Sub

    ''' <summary>
    ''' The PostgreSQL case expects the password masked as PWD=**** in the log. The MySQL case has
    ''' an empty password and expects the logged text to carry Uid and option=3.
    ''' </summary>
    <Theory>
    <InlineData(PostgreSQL, "wrong-pw", "PWD=****;")>
    <InlineData(MySQL, "", "Uid=meteo;option=3;")>
    Public Sub A_failed_connection_is_tried_five_times_and_logged_without_the_password(drv As String, pw As String, logged As String)
        Use(drv, "vp2")
        I_pw = pw
        ' A new temp file, so the counts below see only this test's log lines.
        METEO_LOG = IO.Path.GetTempFileName()
        Dim connected = True
        ' Each failed attempt opens one dialog, which is answered OK. connected starts True, so
        ' the assertion proves that Connexion_DB returned False.
        Dim dialogs = Answering(DialogResult.OK, Sub() connected = Connexion_DB())
        Assert.False(connected)
        Assert.Null(Connection)
        Assert.Equal(5, dialogs.Count)
        Dim log = IO.File.ReadAllText(METEO_LOG)
        ' Split gives one more piece than there are matches, hence the minus one: five attempts
        ' leave five pieces plus one.
        Assert.Equal(5, Split(log, "Connection KO, paramètres invalides").Length - 1)
        Assert.Equal(5, Split(log, logged).Length - 1)
        ' Skipped for the empty password, because every string contains the empty string and the
        ' assertion would always fail.
        If pw <> "" Then Assert.DoesNotContain(pw, log)
    End Sub

    <Theory>
    <InlineData(PostgreSQL)>
    <InlineData(MySQL)>
    Public Sub Creating_the_tables_drops_them_on_Yes_and_changes_nothing_on_No(drv As String)
        ' Fresh leaves empty tables, and one stored record then gives one archive row and one day
        ' row.
        Fresh(drv, "vp2")
        Store(Record("202601151200"))
        Assert.True(Connexion_DB())
        Dim created = True
        ' Answering No to the creation question must make NouvelleTable return False and leave
        ' both tables with their rows.
        Assert.Equal({"Création de la table"}, Answering(DialogResult.No, Sub() created = NouvelleTable()))
        Assert.False(created)
        Assert.Single(Rows("select tstamp from vp2"))
        Assert.Single(Rows("select tstamp from MiniMaxivp2"))

        ' A second Fresh answers Yes, so both tables come back empty.
        Fresh(drv, "vp2")
        Assert.Empty(Rows("select tstamp from vp2"))
        Assert.Empty(Rows("select tstamp from MiniMaxivp2"))
        If drv = MySQL Then
            ' On MySQL the day table is expected to use the InnoDB engine.
            Assert.Equal("InnoDB", Rows("select engine from information_schema.tables where table_name = 'MiniMaxivp2'")(0)("engine"))
        End If
    End Sub

    ''' <summary>
    ''' No keeps the stored row in both tables (1 left), and Yes recreates both tables empty (0
    ''' left).
    ''' </summary>
    <Theory>
    <InlineData(DialogResult.No, False, 1)>
    <InlineData(DialogResult.Yes, True, 0)>
    Public Sub When_the_create_fails_No_keeps_both_tables_and_Yes_creates_both_afresh(answer As DialogResult, created As Boolean, rowsLeft As Integer)
        Fresh(PostgreSQL, "vp2")
        Store(Record("202601151200"))
        ' Views on both tables make the first drops, and so the create, fail; they are gone by the
        ' time the question "destroy them?" is answered.
        Rows("create view blockvp2 as select * from vp2; create view blockminimaxivp2 as select * from MiniMaxivp2")
        Assert.True(Connexion_DB())
        ' result starts as the opposite of the expected value, so the check passes only if
        ' NouvelleTable set it.
        Dim result = Not created
        ' Every dialog other than the error one is answered Yes. The error dialog gets the case's
        ' answer.
        Dim dialogs = Answering(Function(title)
                                    If title <> "Erreur" Then Return DialogResult.Yes
                                    Rows("drop view if exists blockvp2; drop view if exists blockminimaxivp2")
                                    Return answer
                                End Function, Sub() result = NouvelleTable())
        ' Exactly two dialogs, in this order: the creation question, then the error.
        Assert.Equal({"Création de la table", "Erreur"}, dialogs)
        Assert.Equal(created, result)
        Assert.Equal(rowsLeft, Rows("select tstamp from vp2").Count)
        Assert.Equal(rowsLeft, Rows("select tstamp from MiniMaxivp2").Count)
    End Sub

    <Fact>
    Public Sub WriteLog_appends_a_line_to_the_log()
        ' GetTempFileName creates an empty file, so only the two written lines are read back.
        METEO_LOG = IO.Path.GetTempFileName()
        WriteLog("first")
        WriteLog("second")
        Assert.Equal({"first", "second"}, IO.File.ReadAllLines(METEO_LOG))
    End Sub

End Class
