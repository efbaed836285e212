Imports System.IO
Imports Xunit

''' <summary>
''' Checks what startup leaves behind: registry values, the ODBC data source, the data folder, and
''' the log files or log window chosen by Developper.
''' </summary>
Public Class StartupTests

    <Fact>
    Public Sub StartupWritesTheFlagsAndTheDataSource()
        Dim run As New HostRun
        Dim host As Process = run.Start(HostRun.Mailbox, run.Settings, "End of frmCreateCache.start()")
        ' This value is read while the host is still running, just after the first build ends.
        Assert.Equal("0", run.Reg("SynchroInProgress"))
        run.Finish(host)

        Assert.Equal(run.DataFolder, run.Reg("AppData"))
        Dim dsn As String = File.ReadAllText(Path.Combine(run.Home, ".odbc.ini"))
        ' The DSN points at connec00.mdb inside the data folder, joined with a backslash.
        Assert.Contains("[connec00]" & vbLf & "Driver=Microsoft Access Driver (*.mdb)" & vbLf & "DBQ=" & run.DataFolder & "\connec00.mdb" & vbLf & "FIL=MS Access;", dsn)
        Assert.Contains("[ODBC Data Sources]" & vbLf & "connec00=Microsoft Access Driver (*.mdb)", dsn)
        Assert.Contains("tmrSynchro_Timer => InitHandler", run.ReadLog("addin.log"))
    End Sub

    <Fact>
    Public Sub StartupWithAnotherDriverWritesNothing()
        Dim run As New HostRun
        ' A different driver name in PIMdriver makes the add-in log "Addin disabled" instead of
        ' building anything.
        run.Run(HostRun.Mailbox, run.Settings.Replace("drvout00.dll", "drvout01.dll"), "Addin disabled")

        Assert.Contains("PIMphony driver selected in registry : drvout01.dll", run.ReadLog("addin.log"))
        Assert.Null(run.Reg("AppData"))
        Assert.Null(run.Reg("SynchroInProgress"))
        Assert.False(File.Exists(Path.Combine(run.Home, ".odbc.ini")))
        Assert.False(Directory.Exists(run.DataFolder))
    End Sub

    <Fact>
    Public Sub FileModeWritesTheLogsAndKeepsThePreviousOne()
        Dim run As New HostRun
        ' A log from an earlier run must be moved to addin_o.log, and addin.log starts over.
        File.WriteAllText(Path.Combine(run.Home, "addin.log"), "previous run" & vbLf)
        run.Run(HostRun.Mailbox, run.Settings, "End of frmCreateCache.start()")

        Assert.Equal("previous run" & vbLf, run.ReadLog("addin_o.log"))
        Dim log As String = run.ReadLog("addin.log")
        Assert.DoesNotContain("previous run", log)
        Assert.Contains(": tmrSynchro_Timer => InitHandler", log)
        Assert.Contains(": IDTExtensibility2_OnDisconnection", log)
        ' PIMP_log.log gets the same lines, and Start reads its markers there.
        Assert.Contains(": IDTExtensibility2_OnDisconnection", run.ReadLog("PIMP_log.log"))
    End Sub

    <Fact>
    Public Sub WindowModeShowsTheLogWindow()
        Dim run As New HostRun
        Dim host As Process = run.Start(HostRun.Mailbox, run.Settings.Replace("""Developper""=""2""", """Developper""=""1"""), "End of frmCreateCache.start()")
        ' The window tree is read before Finish, while the host and its log window are still open.
        Dim tree As String = HostRun.Windows()
        run.Finish(host)

        Assert.Contains("""PIMDriver Log""", tree)
        ' With Developper set to "1", no addin.log is written, but PIMP_log.log still is.
        Assert.False(File.Exists(Path.Combine(run.Home, "addin.log")))
        Assert.Contains(": tmrSynchro_Timer => InitHandler", run.ReadLog("PIMP_log.log"))
    End Sub

End Class
