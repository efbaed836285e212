Imports Xunit

''' <summary>
''' Each test builds a mailbox and registry settings, runs the host until the add-in logs the given
''' line, then checks the cache rows and the registry values it left.
''' </summary>
Public Class CacheTests

    ''' <summary>Folders selected in the registry: two, and a third that selectId leaves out.</summary>
    Public Const Selection As String =
        "[HKEY_CURRENT_USER\Software\Lormevan\4902\Popup\drvout00folder]" & vbLf &
        """entryId1""=""\\\\Personal Folders\\Contacts""" & vbLf & """storeId1""=""Personal Folders""" & vbLf &
        """entryId2""=""\\\\Archives\\Contacts""" & vbLf & """storeId2""=""Archives""" & vbLf &
        """entryId3""=""\\\\Personal Folders\\Contacts\\Family""" & vbLf & """storeId3""=""Personal Folders""" & vbLf & """selectId3""=""0""" & vbLf

    ''' <summary>
    ''' Cache rows read as phone number, contact EntryID, store index, name, with one row per
    ''' number. Store index 1 is the "1|Personal Folders" row of TStoreID.
    ''' </summary>
    Private ReadOnly MartinAndDurand As String() = {
        "3312345|\\Personal Folders\Contacts#1|1|Martin, Anne",
        "0612|\\Personal Folders\Contacts#1|1|Martin, Anne",
        "0198|\\Personal Folders\Contacts#2|1|Durand",
        "|\\Personal Folders\Contacts#2|1|Durand"}

    <Fact>
    Public Sub FirstBuildCachesTheDefaultStore()
        Dim run As New HostRun
        ' With no folder selection in the registry, only the default store is cached, and its
        ' Family subfolder is included.
        run.Run(HostRun.Mailbox, run.Settings, "End of frmCreateCache.start()")

        Assert.Equal({"1|Personal Folders", "2|Archives"}, run.Rows("SELECT * FROM TStoreID ORDER BY ""Index"""))
        Assert.Equal(MartinAndDurand.Concat({"0800|\\Personal Folders\Contacts\Family#1|1|Reception"}), run.Cache())
        Assert.Matches("^\d\d/\d\d/\d{4} \d\d:\d\d$", run.Reg("LastModification"))
        Assert.Equal("0", run.Reg("SynchroInProgress"))
        Assert.Equal("0", run.Reg("AddinRestart", "drvout00folder"))
    End Sub

    <Fact>
    Public Sub FirstBuildCachesTheSelectedFolders()
        Dim run As New HostRun
        ' selectId3 is "0", so the Family row is dropped, and Archives contributes a row with
        ' store index 2.
        run.Run(HostRun.Mailbox, run.Settings & Selection, "End of frmCreateCache.start()")

        Assert.Equal(MartinAndDurand.Concat({"555|\\Archives\Contacts#1|2|Petit"}), run.Cache())
    End Sub

    <Fact>
    Public Sub FirstBuildThatFailsClosesItsWindowAndReloadsTheCache()
        Dim run As New HostRun
        ' Renaming the Archives folder in the selection to one the mailbox lacks makes the build
        ' fail. Start keeps the host running so its windows can be captured before Finish.
        Dim host As Process = run.Start(HostRun.Mailbox, run.Settings & Selection.Replace("Archives\\Contacts", "Archives\\Gone"), "End of frmCreateCache.start()")
        Dim tree As String = HostRun.Windows()
        run.Finish(host)

        Assert.DoesNotContain("Synchronizing with Microsoft Outlook", tree)
        Dim log As String = run.ReadLog("addin.log")
        ' The reload must be logged after the error and before the end of start, and the default
        ' folders still end up cached.
        Assert.InRange(log.IndexOf("RefreshPst()"), log.IndexOf("Error(frmCreateCache-START)"), log.IndexOf("End of frmCreateCache.start()"))
        Assert.Equal(MartinAndDurand, run.Cache())
    End Sub

    <Fact>
    Public Sub ConfigChangedBuildsTheCacheAgain()
        Dim run As New HostRun
        run.Run(HostRun.Mailbox, run.Settings, "End of frmCreateCache.start()")
        ' ConfigChanged=1 forces a full rebuild: Durand's empty pager row becomes 0700, the count
        ' stays at 5 (four rows plus Family), and the flag is reset.
        run.Run(HostRun.Mailbox.Replace("PagerNumber=none", "PagerNumber=0700"), run.Settings.Replace("""ConfigChanged""=""0""", """ConfigChanged""=""1"""), "End of frmCreateCache.start()")

        Assert.Contains("0700|\\Personal Folders\Contacts#2|1|Durand", run.Cache())
        Assert.Equal(5, run.Cache().Count)
        Assert.Equal("0", run.Reg("ConfigChanged", "drvout00folder"))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData(Selection)>
    Public Sub LaterStartRefreshesTheChangedContacts(ByVal selection As String)
        Dim run As New HostRun
        Dim settings As String = run.Settings & selection
        ' rowid is included so that equality at the end shows the other rows were neither
        ' rewritten nor renumbered.
        Dim others As String = "SELECT rowid, * FROM TCache WHERE EntryID NOT IN ('\\Personal Folders\Contacts#1', '\\Personal Folders\Contacts#3')"
        run.Run(HostRun.Mailbox, settings, "End of frmCreateCache.start()")
        Dim untouched As List(Of String) = run.Rows(others)

        ' Roux is the third contact saved in that folder, hence #3. Both changes are dated after
        ' the LastModification forced in the next run's registry.
        Dim edited As String = HostRun.Mailbox.Replace("MobileTelephoneNumber=06 12", "MobileTelephoneNumber=06 34 | LastModificationTime=06/01/2021 00:00") &
            "contact | \\Personal Folders\Contacts | LastName=Roux | HomeTelephoneNumber=02 22 | LastModificationTime=06/01/2021 00:00" & vbLf
        run.Run(edited, settings & "[HKEY_CURRENT_USER\Software\Lormevan\4902\Popup]" & vbLf & """LastModification""=""01/01/2020 00:00""" & vbLf, "Updating Cache...")

        ' Only the changed number is replaced: 0612 becomes 0634, while 3312345 stays.
        Assert.Equal({"3312345", "0634"}, run.Rows("SELECT PhoneNumber FROM TCache WHERE EntryID = '\\Personal Folders\Contacts#1'"))
        Assert.Equal({"0222|Roux"}, run.Rows("SELECT PhoneNumber, Name FROM TCache WHERE EntryID = '\\Personal Folders\Contacts#3'"))
        Assert.Equal(untouched, run.Rows(others))
        Assert.NotEqual("01/01/2020 00:00", run.Reg("LastModification"))

        Dim refreshed As List(Of String) = run.Cache()
        ' The stored LastModification now comes after 06/01/2021, so no contact qualifies and the
        ' cache stays as it was.
        run.Run(edited, settings, "No cache Update...")
        Assert.Equal(refreshed, run.Cache())
    End Sub

    <Fact>
    Public Sub LaterStartFindsTheChangedContactsWhereDatesTakeDots()
        ' The German locale writes dates with dots; the 2099 date is later than any stored
        ' LastModification.
        Dim run As New HostRun With {.Locale = "de_DE.UTF-8"}
        run.Run(HostRun.Mailbox, run.Settings, "End of frmCreateCache.start()")
        run.Run(HostRun.Mailbox.Replace("MobileTelephoneNumber=06 12", "MobileTelephoneNumber=06 34 | LastModificationTime=01/01/2099 00:00"), run.Settings, "Updating Cache...")

        Assert.Contains("0634|\\Personal Folders\Contacts#1|1|Martin, Anne", run.Cache())
    End Sub

End Class
