''' <summary>
''' The example does the caller's part on its shipped records.
''' </summary>
Public Class ExampleTests

    ''' <summary>
    ''' Runs the Example assembly's entry point with its eleven arguments while capturing the
    ''' console. Any dialog is answered Yes, and Finally restores the console even if the run
    ''' throws.
    ''' </summary>
    Private Shared Function RunExample() As String()
        Dim output As New IO.StringWriter
        Dim console = System.Console.Out
        System.Console.SetOut(output)
        Try
            Dim args = {PostgreSQL, "localhost", "5432", "meteo", "meteo", "meteo", "example", "100", "18", "24", "records.csv"}
            Answering(DialogResult.Yes, Sub() Assert.Equal(0, Reflection.Assembly.Load("Example").EntryPoint.Invoke(Nothing, {args})))
        Finally
            System.Console.SetOut(console)
        End Try
        ' Both line endings are split and empty pieces are dropped, leaving one entry per printed
        ' record.
        Return output.ToString().Split({vbLf, vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub The_example_stores_the_shipped_records_and_skips_them_when_run_again()
        Fresh(PostgreSQL, "example")
        Dim lines = RunExample()
        ' Five records are printed, the third skipped, so four archive rows are stored, spread
        ' over two day rows.
        Assert.Equal(5, lines.Length)
        Assert.Contains("dew point 5.3, sea-level pressure 1014.3 hPa, rain today 0.0", lines(0))
        Assert.EndsWith(" skipped", lines(2))
        Assert.Equal(4, Rows("select tstamp from example").Count)
        Assert.Equal(2, Rows("select tstamp from MiniMaxiexample").Count)

        ' Use resets the state as a new start does, so the second run starts again from the stored
        ' table. All five records are then printed as skipped.
        Use(PostgreSQL, "example")
        Assert.Equal(5, RunExample().Count(Function(line) line.EndsWith(" skipped")))
    End Sub

End Class
