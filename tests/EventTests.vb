Imports Xunit

''' <summary>
''' Outlook events after the first build, on the contact folders the walk or the registry selects.
''' </summary>
Public Class EventTests

    ''' <summary>
    ''' Starts a fresh home, adds the extra registry text to the base settings, waits until the
    ''' first build logs its end, then types the event lines and "quit". The host has already exited
    ''' when the run comes back for the assertions.
    ''' </summary>
    Private Function RunWith(ByVal settings As String, ByVal ParamArray lines As String()) As HostRun
        RunWith = New HostRun
        RunWith.Run(HostRun.Mailbox, RunWith.Settings & settings, "End of frmCreateCache.start()", lines)
    End Function

    ''' <summary>
    ''' Returns the cache rows of one entry, oldest first, each as "PhoneNumber|StoreID|Name". The
    ''' entry ID is the folder path plus "#" and the contact's place in that folder.
    ''' </summary>
    Private Function RowsOf(ByVal run As HostRun, ByVal entryID As String) As List(Of String)
        Return run.Rows("SELECT PhoneNumber, StoreID, Name FROM TCache WHERE EntryID = '" & entryID & "' ORDER BY rowid")
    End Function

    <Fact>
    Public Sub NewContactAddsItsNumbers()
        ' Family already holds Reception, so this contact becomes Family#2.
        Dim run As HostRun = RunWith("", "contact | \\Personal Folders\Contacts\Family | FullName=Marc Roux | LastName=Roux | MobileTelephoneNumber=07 01 | HomeTelephoneNumber=01 02")

        ' Spaces are dropped from the numbers ("07 01" becomes "0701"), and the home number is
        ' stored before the mobile one. The name is LastName, not FullName, and the store index is
        ' 1, which is Personal Folders.
        Assert.Equal({"0102|1|Roux", "0701|1|Roux"}, RowsOf(run, "\\Personal Folders\Contacts\Family#2"))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData(CacheTests.Selection)>
    Public Sub ChangedContactReplacesItsNumbers(ByVal selection As String)
        ' Blanking BusinessTelephoneNumber drops the old "+33 (1) 23-45" row, so only the new
        ' mobile number remains. Anne Martin keeps the "Martin, Anne" name from the mailbox.
        Dim run As HostRun = RunWith(selection, "change | \\Personal Folders\Contacts#1 | BusinessTelephoneNumber= | MobileTelephoneNumber=06 77")

        Assert.Equal({"0677|1|Martin, Anne"}, RowsOf(run, "\\Personal Folders\Contacts#1"))
    End Sub

    <Fact>
    Public Sub RemovedContactOnlyLogs()
        Dim run As HostRun = RunWith("", "remove | \\Personal Folders\Contacts\Family#1")

        Assert.Contains("Removing...", run.ReadLog("addin.log"))
        ' Reception's 0800 row stays in the cache after the removal.
        Assert.Equal({"0800|1|Reception"}, RowsOf(run, "\\Personal Folders\Contacts\Family#1"))
    End Sub

    <Fact>
    Public Sub NewContactFolderIsWatchedInAllFoldersMode()
        ' Friends is created after the first build, and its first contact is still cached as
        ' Friends#1 with no registry flag set.
        Dim run As HostRun = RunWith("", "folder | \\Personal Folders\Friends | contacts", "contact | \\Personal Folders\Friends | LastName=Roux | HomeTelephoneNumber=0102")

        Assert.Equal({"0102|1|Roux"}, RowsOf(run, "\\Personal Folders\Friends#1"))
    End Sub

    <Theory>
    <InlineData("1", "0", 1)>
    <InlineData("", "", 0)>
    Public Sub NewContactFolderIsWatchedWhenTheRegistryAsks(ByVal flag As String, ByVal flagAfter As String, ByVal rows As Integer)
        ' With IsNewSBCFolder "1", the new folder gives one row and the flag is reset to "0". With
        ' an empty flag, it gives no rows and the flag stays empty.
        Dim run As HostRun = RunWith(CacheTests.Selection & "[HKEY_CURRENT_USER\Software\Lormevan\4902\Popup\outlook98]" & vbLf & """IsNewSBCFolder""=""" & flag & """" & vbLf,
                                     "folder | \\Personal Folders\Friends | contacts", "contact | \\Personal Folders\Friends | LastName=Roux | HomeTelephoneNumber=0102")

        Assert.Equal(rows, RowsOf(run, "\\Personal Folders\Friends#1").Count)
        Assert.Equal(flagAfter, run.Reg("IsNewSBCFolder", "outlook98"))
    End Sub

    <Fact>
    Public Sub NewStoreIsRecorded()
        Dim run As HostRun = RunWith("", "store | Team")

        ' Team takes index 3, after the two stores in the mailbox.
        Assert.Equal({"1|Personal Folders", "2|Archives", "3|Team"}, run.Rows("SELECT * FROM TStoreID ORDER BY ""Index"""))
    End Sub

    <Fact>
    Public Sub ClosedStoreAndChangedStoreRootOnlyLog()
        ' The test checks only that a folder added under Archives and the closing of Archives are
        ' logged.
        Dim run As HostRun = RunWith("", "folder | \\Archives\New | contacts", "close | Archives")

        Assert.Contains("Pst_FolderChange", run.ReadLog("addin.log"))
        Assert.Contains("Pst_FolderRemove", run.ReadLog("addin.log"))
    End Sub

    <Fact>
    Public Sub QuitDuringTheFirstBuildEndsOutlook()
        Dim run As New HostRun
        ' 500 contacts make the first build long enough that "quit", typed as soon as
        ' "frmCreateCache START" is logged, arrives while the build is still running.
        Dim mailbox As String = "store | Personal Folders" & vbLf & "folder | \\Personal Folders\Inbox | mail" & vbLf & "folder | \\Personal Folders\Contacts | contacts" & vbLf &
            String.Concat(Enumerable.Range(1, 500).Select(Function(i) "contact | \\Personal Folders\Contacts | LastName=N" & i & " | MobileTelephoneNumber=06" & i & " | HomeTelephoneNumber=01" & i & vbLf))

        ' An exit code of 0 means the host ended within Finish's 60 seconds and was not killed.
        Assert.Equal(0, run.Finish(run.Start(mailbox, run.Settings, "frmCreateCache START")))
        Dim log As String = run.ReadLog("addin.log")
        ' OnDisconnection must appear in the log before the build's end marker. If that marker is
        ' missing, the upper bound is -1 and the range fails.
        Assert.InRange(log.IndexOf("IDTExtensibility2_OnDisconnection"), 0, log.IndexOf("End of frmCreateCache.start()"))
        Assert.Equal("0", run.Reg("SynchroInProgress"))
    End Sub

    <Fact>
    Public Sub QuitShutsTheAddinDown()
        ' The host runs under Outlook's own process name.
        For Each name As String In {".exe", ".exe.config"}
            ' The host and its config file are copied under the names outlook.exe and
            ' outlook.exe.config, overwriting any earlier copy.
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OutlookHost" & name), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "outlook" & name), True)
        Next
        Dim run As New HostRun With {.Program = "outlook.exe"}

        Assert.Equal(0, run.Finish(run.Start(HostRun.Mailbox, run.Settings, "End of frmCreateCache.start()")))
        Assert.Contains("IDTExtensibility2_OnBeginShutdown", run.ReadLog("addin.log"))
        Assert.Equal("0", run.Reg("SynchroInProgress"))
    End Sub

End Class
