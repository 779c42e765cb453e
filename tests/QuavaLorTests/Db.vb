' Test helpers: the database behind the stand-in, the program's log and the program's start.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Db
    ''' <summary>
    ''' The connection string comes from the QUAVALOR_PG environment variable when it is set, and
    ''' otherwise from a local default. Its Search Path=dbo lets unqualified table names in the
    ''' tests resolve to the dbo schema.
    ''' </summary>
    Public ReadOnly PostgreSQL As String = If(Environment.GetEnvironmentVariable("QUAVALOR_PG"), "Host=127.0.0.1;Database=quavalor;Username=postgres;Password=postgres;Search Path=dbo")

    ''' <summary>
    ''' A module's Sub New runs once, before the first use of any member of Db. It points the
    ''' AppDomain's configuration file at the program's own .config file so that settings code
    ''' running inside the test process reads the program's settings.
    ''' </summary>
    Sub New()
        ' The program's settings, as its start reads them beside QuavaLorQuavaLor.dll.
        AppDomain.CurrentDomain.SetData("APP_CONFIG_FILE", Path.Combine(AppContext.BaseDirectory, "QuavaLorQuavaLor.dll.config"))
        ' Relative paths then resolve under the output folder, such as the "logs\..." folder that
        ' GetLogginFolder returns.
        Environment.CurrentDirectory = AppContext.BaseDirectory
    End Sub

    ''' <summary>Empties every table and the day's program log, then sets the integration and
    ''' hard-warning parameters.</summary>
    Sub Reset(ByVal integration As Integer, Optional ByVal hardWarning As Integer = 0)
        ' The log file is deleted before the tables are truncated, so a later Log() call sees only
        ' what this test's run wrote.
        If File.Exists(LogFile()) Then File.Delete(LogFile())
        ' This DO block truncates every table in the dbo and corebanking schemas except
        ' tblparameter. RESTART IDENTITY makes generated keys start again from 1, which is what
        ' lets a test expect the order references "1,2". tblparameter is kept so that the two
        ' updates below find their rows.
        Exec("do $$ declare t record; begin for t in select schemaname, tablename from pg_tables where schemaname in ('dbo', 'corebanking') and tablename <> 'tblparameter' " &
             "loop execute format('truncate %I.%I restart identity', t.schemaname, t.tablename); end loop; end $$")
        ' The parameter values are stored as text, hence the ToString calls; @p0 is the name that
        ' Run gives the first value.
        Exec("update tblparameter set paravalue = @p0 where paracode = 'FAW_IXNERIACoreBankingIntegration_Order_0032'", integration.ToString())
        Exec("update tblparameter set paravalue = @p0 where paracode = 'FAW_Order_ShowHardWarning_0026'", hardWarning.ToString())
        ' There is no column list here, so the values rely on the column order of dtl_omtsetup.
        ' The date is placed 30 days before today.
        Exec("insert into dtl_omtsetup values ('M', current_date - 30, 0, false, false, false, true)")
    End Sub

    ''' <summary>
    ''' Exec returns the number of rows affected that ExecuteNonQuery reports.
    ''' </summary>
    Function Exec(ByVal sql As String, ParamArray values As Object()) As Integer
        Return CInt(Run(sql, values, Function(c) c.ExecuteNonQuery()))
    End Function

    Function Value(ByVal sql As String, ParamArray values As Object()) As Object
        Return Run(sql, values, Function(c) c.ExecuteScalar())
    End Function

    Private Function Run(ByVal sql As String, ByVal values As Object(), ByVal action As Func(Of NpgsqlCommand, Object)) As Object
        Using objConnection As New NpgsqlConnection(PostgreSQL)
            objConnection.Open()
            Using objCommand As New NpgsqlCommand(sql, objConnection)
                For i As Integer = 0 To values.Length - 1
                    objCommand.Parameters.AddWithValue("p" & i, values(i))
                Next
                Return action(objCommand)
            End Using
        End Using
    End Function

    Function LogFile() As String
        ' The date part uses the local date as yyyy-MM-dd, the same folder that the logging test
        ' expects from GetLogginFolder.
        Return Path.Combine(AppContext.BaseDirectory, "logs", "MWISIPProcess.Log", DateTime.Now.ToString("yyyy-MM-dd"), "SIRequestGeneration.log")
    End Function

    Function Log() As String
        ' File.ReadAllText throws if nothing has written the log since Reset deleted it.
        Return File.ReadAllText(LogFile())
    End Function

    ''' <summary>The program's start with one process name; waits for it (and its threads) to end.</summary>
    Sub Start(ByVal process As String)
        ' The program runs as a separate dotnet process from the test output folder, with the
        ' process name as its only argument.
        Dim objInfo As New Diagnostics.ProcessStartInfo("dotnet", "QuavaLorQuavaLor.dll " & process) With {.WorkingDirectory = AppContext.BaseDirectory}
        Using objProcess As Diagnostics.Process = Diagnostics.Process.Start(objInfo)
            ' The timeout is 120000 ms, which is two minutes. A timeout fails the test, and so
            ' does any exit code other than 0.
            Assert.True(objProcess.WaitForExit(120000))
            Assert.Equal(0, objProcess.ExitCode)
        End Using
    End Sub
End Module
