' Runs an Outlook add-in that keeps an Access cache database, reached through the ODBC data source
' connec00, in step with the user's contact folders. Startup points connec00 at the cache file and
' sets a registry flag marking a sync in progress. If configuration has changed, it also deletes
' the cache files, then starts a one-shot timer. The timer's tick runs InitHandler, which opens or
' creates the cache, hooks item events on the watched contact folders and store events on the
' session, then clears the flag. Each later item event builds a fresh DataCache and hands it the
' item. OnBeginShutdown, reached from Application_Quit, closes the connection, releases the held
' COM collections and asks any other Outlook process to close its main window.
Imports System.Windows.Forms
Imports stdole
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.IO
Imports Microsoft.Office.Core
Imports System.Data
Imports System.Data.Odbc

Partial Public NotInheritable Class OutlookAddIn

    ''' <summary>
    ''' One-shot timer that moves InitHandler out of Startup. Startup enables it, and the first tick
    ''' disables it again before doing any work.
    ''' </summary>
    Private WithEvents OTimer As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Items of each watched contact folder, by the folder's EntryID: their add, change and remove
    ''' events update the cache.
    ''' </summary>
    Private OutlookContactItems As New System.Collections.Generic.Dictionary(Of String, Outlook.Items)
    ''' <summary>
    ''' The session's stores (Pst) and the folders of the default store's root (myOlFolders). Their
    ''' events are hooked with AddHandler, and they are kept until OnBeginShutdown, as Outlook raises
    ''' no more events on a collection once it is released.
    ''' </summary>
    Private Pst As Outlook.Folders
    Private myOlFolders As Outlook.Folders
    ''' <summary>
    ''' Parent of the default contacts folder, which is the root of the default store. It is held
    ''' only while InitHandler hooks its Folders collection, and is released at the end of
    ''' InitHandler on both paths.
    ''' </summary>
    Private MyFolder As Outlook.MAPIFolder

    ''' <summary>
    ''' Called from Application_Quit. It releases the ODBC connection, the cache globals and the
    ''' held Outlook collections, and resets the sync flag. Every exception is only logged, so
    ''' shutdown never throws back into Outlook.
    ''' </summary>
    Public Sub OnBeginShutdown()
        Try
            If gDevelopper Then objFLog.Addlog("IDTExtensibility2_OnBeginShutdown")
            gNameSpace = Nothing

            If Not (cnODBC Is Nothing) Then
                cnODBC.Close()
                cnODBC = Nothing
            End If
            If Not (mvarRecord Is Nothing) Then
                mvarRecord = Nothing
            End If
            gDataCache = Nothing
            gRecords = Nothing
            ' Dropping these references ends the FolderAdd, FolderChange and FolderRemove handlers
            ' hooked in InitHandler.
            Pst = Nothing
            myOlFolders = Nothing
            MyFolder = Nothing


            ' The flag is cleared under the same StopAddin condition that Startup used to set it.
            If (StopAddin() = False) Then
                APIWin32.UpdateKey(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "SynchroInProgress", "0")
            End If

            Dim myProcess As System.Diagnostics.Process
            Dim myProcesses As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcessesByName("outlook")
            If myProcesses.Length > 0 Then
                For Each myProcess In myProcesses
                    ' The Outlook that runs the add-in is already quitting. Any other one is asked
                    ' to close, not killed.
                    If myProcess.Id <> System.Diagnostics.Process.GetCurrentProcess.Id Then myProcess.CloseMainWindow()
                Next
            End If
        Catch ex As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(OnBeginShutdown). Error - " & ex.Message)
        Finally

        End Try

    End Sub

#Region "Startup & Shutdown"

    ''' <summary>
    ''' Everything except the log window depends on StopAddin returning False. When it returns True,
    ''' no ODBC setup, flag or timer happens, and no events are ever hooked.
    ''' </summary>
    Private Sub ThisAddIn_Startup() Handles Me.Startup
        Dim bOK As Boolean
        Dim bDeleteDBExists As Boolean
        Dim lRegKey As String
        bOK = False
        bDeleteDBExists = False
        ' The log window is shown only when this registry value is exactly "1".
        lRegKey = APIWin32.GetKeyValue(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "Developper")
        If lRegKey = "1" Then
            objFLog.Show()
        End If
        If gDevelopper Then objFLog.Addlog("*** Driver ADD-IN startup ***")

        If gDevelopper Then objFLog.Addlog("IDTExtensibility2_OnConnection")

        Dim lRet As Long
        If (StopAddin() = False) Then
            strPIMphonyCompleteName = APIWin32.GetKeyValue(HKEY_LOCAL_MACHINE, "Software\Lormevan\4902\Install", "4902Name")
            ' An empty or whitespace-only registry value falls back to the built-in name. The same
            ' applies to the short name below.
            If strPIMphonyCompleteName.Trim.Length = 0 Then strPIMphonyCompleteName = "Lormevan PIMphony"
            strPIMphonyShortName = APIWin32.GetKeyValue(HKEY_LOCAL_MACHINE, "Software\Lormevan\4902\Install", "4902ShortName")
            If strPIMphonyShortName.Trim.Length = 0 Then strPIMphonyShortName = "PIMphony"


            Dim AppDataPath As String
            Dim odbcTargetMatches As Boolean


            AppDataPath = APIWin32.GetKeyValue(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "AppData")
            ' When the AppData value is empty, the path from DataPath is stored back in the
            ' registry. InitHandler then reads that same value to locate connec00.mdb.
            If AppDataPath Is String.Empty Then
                AppDataPath = DataPath()
                APIWin32.UpdateKey(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "AppData", AppDataPath)
                If gDevelopper Then objFLog.Addlog("Updating the Appdata value in Registry")
            End If

            If gDevelopper Then objFLog.Addlog("Apppath_startup :" & AppDataPath)
            odbcTargetMatches = False
            ' Here odbcTargetMatches becomes True only when connec00 exists, is of type "MS
            ' Access;" and already points at the expected file. For example, a path of C:\Data
            ' gives C:\Data\connec00.mdb.
            If ODBCManager.CheckODBCDriverExist("connec00") Then
                If ODBCManager.CheckODBCType("connec00") = "MS Access;" Then
                    If ODBCManager.CheckODBCDBQ("connec00") = AppDataPath + "\connec00.mdb" Then
                        odbcTargetMatches = True
                    Else
                        If gDevelopper Then objFLog.Addlog("Different PIMphony target identified...updating the refernce of connec00.mdb path in ODBC Data source.")
                        Dim lError As String = String.Empty
                        lError = ODBCManager.UpdateODBCDBQ("connec00", AppDataPath + "\connec00.mdb")
                        If lError IsNot String.Empty Then
                            If gDevelopper Then objFLog.Addlog("  =====> Error(UpdateODBCDBQ). Error - " & lError & "")
                        End If
                    End If
                End If
            End If
            ' odbcTargetMatches is still False after the UpdateODBCDBQ branch, so a data source
            ' that was only retargeted also goes through the three create steps. Each step's error
            ' is only logged, and the next step still runs.
            If Not odbcTargetMatches Then
                Dim lError As String = String.Empty
                lError = ODBCManager.CreateODBCDriver("connec00", AppDataPath + "\connec00.mdb", "MS Access;", "admin", "")
                If lError IsNot String.Empty Then
                    If gDevelopper Then objFLog.Addlog("  =====> Error(CreateODBCDriver). Error - " & lError & "")
                End If
                lError = ODBCManager.CreateEngine("connec00")
                If lError IsNot String.Empty Then
                    If gDevelopper Then objFLog.Addlog("  =====> Error(CreateEngine). Error - " & lError & "")
                End If
                lError = ODBCManager.CreateDataSourceRegistry("connec00")
                If lError IsNot String.Empty Then
                    If gDevelopper Then objFLog.Addlog("  =====> Error(CreateDataSourceRegistry). Error - " & lError & "")
                End If
            End If

            'Set flag to prevent other PIMphony synchro to start...
            If gDevelopper Then objFLog.Addlog("======= SYNCHRO FLAG SET =======")
            ' The flag is raised before any cache work. It is lowered by InitHandler on both its
            ' success and error paths, and by OnBeginShutdown.
            APIWin32.UpdateKey(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "SynchroInProgress", "1")
            ' A ConfigChanged value of "1" removes the lock file and then the database.
            ' InitHandler then finds no connec00.mdb and takes the first-time path that builds a
            ' new cache.
            If APIWin32.GetKeyValue(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup\drvout00folder", "ConfigChanged") = "1" Then
                If gDevelopper Then objFLog.Addlog(" Delete File connec00.mdb to REINITIALIZE THE DATABASE")
                Try
                    If System.IO.File.Exists(AppDataPath + "\connec00.ldb") Then
                        System.IO.File.Delete(AppDataPath + "\connec00.ldb")
                        If gDevelopper Then objFLog.Addlog(" DeleteFile(connec00.ldb)= " & bOK & " - " & lRet & " " & mLogError.DecodeAPIErrors(lRet))
                    End If
                Catch
                    bDeleteDBExists = True
                End Try
                Try
                    If System.IO.File.Exists(AppDataPath + "\connec00.mdb") Then
                        System.IO.File.Delete(AppDataPath + "\connec00.mdb")
                        If gDevelopper Then objFLog.Addlog(" DeleteFile(connec00.mdb)= " & bOK & " - " & lRet & " " & mLogError.DecodeAPIErrors(lRet))
                    End If
                Catch
                    bDeleteDBExists = True
                End Try
                ' ConfigChanged goes back to "0" only when neither delete threw. After a failed
                ' delete, the reset is tried again on the next startup.
                If Not bDeleteDBExists Then APIWin32.UpdateKey(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup\drvout00folder", "ConfigChanged", "0")
            End If
            If gDevelopper Then objFLog.Addlog(" Connecting to Outlook...")
            If gDevelopper Then objFLog.Addlog(" Connecting to Outlook...GetNameSpace")
            ' gNameSpace stays set after Startup returns. SetEventsOnFolderSelected reads it
            ' during InitHandler, and OTimer_Tick clears it only after InitHandler returns.
            gNameSpace = Application.Session
            Dim DefaultContactsFolder As Outlook.MAPIFolder
            DefaultContactsFolder = gNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)
            bOK = isFolderConfigured()

            If gDevelopper Then objFLog.Addlog("IDTExtensibility2_OnStartupComplete")

            ' StopAddin is asked again. The 100 millisecond interval lets Startup return before
            ' InitHandler runs.
            If (StopAddin() = False) Then
                OTimer.Interval = 100
                OTimer.Enabled = True
            Else
                If gDevelopper Then objFLog.Addlog("Addin disabled : PIMphony selected PIM isn't Outlook")
            End If
        Else
            If gDevelopper Then objFLog.Addlog("Addin disabled : PIMphony selected PIM isn't Outlook")
        End If
    End Sub
    ''' <summary>
    ''' Left empty: the cleanup runs in OnBeginShutdown through Application_Quit.
    ''' </summary>
    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown

    End Sub
#End Region
    Private Sub OTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles OTimer.Tick
        If gDevelopper Then objFLog.Addlog("tmrSynchro_Timer => InitHandler")
        ' Disabling the timer first makes InitHandler run once per enable.
        OTimer.Enabled = False
        InitHandler()
        gNameSpace = Nothing
    End Sub

    ''' <summary>
    ''' Builds or refreshes the cache and hooks all events. GetContactFoldersSelected runs before
    ''' any folder is watched. Both the success and error paths end by lowering the sync flag and
    ''' setting AddinRestart to "0", so a failure never leaves the flag set.
    ''' </summary>
    Friend Sub InitHandler()
        Dim DefaultContactsFolder As Outlook.MAPIFolder
        Dim AppDataPath As String

        Try
            AppDataPath = APIWin32.GetKeyValue(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "AppData")

            If gDevelopper Then objFLog.Addlog("Apppath_InitHandler :" + AppDataPath)
            If gDevelopper Then objFLog.Addlog("InitHandler()")
            If gDevelopper Then objFLog.Addlog(" Connecting to ODBC...")
            If gDevelopper Then objFLog.Addlog(" Get contacts folders selected from Registry...")
            GetContactFoldersSelected()
            If gDevelopper Then objFLog.Addlog(" Testing file existence (connec00.mdb)...")
            ' With an existing database, the DSN connection is opened and the cache is refreshed
            ' in place through RefreshPst and then CheckAndDoUpdate(True). Without one, gFirstTime
            ' becomes True and a local DataCache creates the cache.
            If System.IO.File.Exists(AppDataPath + "\connec00.mdb") Then
                If gDevelopper Then objFLog.Addlog(" File exists: Connecting to database...")
                cnODBC.ConnectionString = "DSN=connec00;UID=admin;PWD=;"
                ' cnODBC is kept open between calls. Opening it only when it is Closed avoids an
                ' error on an already open connection.
                If cnODBC.State = ConnectionState.Closed Then cnODBC.Open()
                If gDevelopper Then objFLog.Addlog(" Creating DataCache...")
                gDataCache = New DataCache
                gFirstTime = False
                gDataCache.RefreshPst()
                gDataCache.CheckAndDoUpdate(True)
            Else
                If gDevelopper Then objFLog.Addlog(" File does not exist !!! (First launch ?)")
                gFirstTime = True
                If gDevelopper Then objFLog.Addlog(" Creating DataCache (with new mdb)...")
                Dim myDataCache As New DataCache
                myDataCache.CreateCache()
            End If

            ' In all-folders mode the whole store tree is walked. Otherwise only the folders
            ' listed by GetContactFoldersSelected are watched. In both modes WatchContactItems
            ' ignores a folder that is already watched.
            If AllFoldersSelected Then
                CreateCacheForAllPst()
            Else
                SetEventsOnFolderSelected()
            End If
            Dim [NameSpace] As Outlook.NameSpace
            [NameSpace] = Application.Session
            ' The store collection is kept in the Pst field, so that its add, change and remove
            ' events keep firing after this method returns.
            Pst = [NameSpace].Folders
            AddHandler Pst.FolderAdd, AddressOf Pst_FolderAdd
            AddHandler Pst.FolderChange, AddressOf Pst_FolderChange
            AddHandler Pst.FolderRemove, AddressOf Pst_FolderRemove

            ' New folders created directly under the default store's root reach
            ' myOlFolders_FolderAdd. A Nothing parent skips this hook.
            MyFolder = [NameSpace].GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts).Parent
            If MyFolder IsNot Nothing Then
                If gDevelopper Then objFLog.Addlog(" ==> PST of DefaultContactFolder : " & MyFolder.FolderPath)
                myOlFolders = MyFolder.Folders
                AddHandler myOlFolders.FolderAdd, AddressOf myOlFolders_FolderAdd
            End If

            'Set flag to restore the access of other PIMphony synchros...
            If gDevelopper Then objFLog.Addlog("======= SYNCHRO FLAG RESET =======")
            APIWin32.UpdateKey(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "SynchroInProgress", "0")
            APIWin32.UpdateKey(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup\drvout00folder", "AddinRestart", "0")

            ' The cache and namespace globals are released here. Each later item event makes its
            ' own DataCache.
            gDataCache = Nothing
            gNameSpace = Nothing
            MyFolder = Nothing

        Catch ex As Exception
            ' Unlike the success path, this path also releases Pst and myOlFolders. After a
            ' failure, store events and new root folders are therefore no longer watched.
            If gDevelopper Then objFLog.Addlog(" =====> Error(InitHandler): Error in " & Err.Source & ": " & ex.Message & vbCrLf)
            If gDevelopper Then objFLog.Addlog("======= SYNCHRO FLAG RESET =======")
            APIWin32.UpdateKey(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "SynchroInProgress", "0")
            APIWin32.UpdateKey(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup\drvout00folder", "AddinRestart", "0")
            gDataCache = Nothing
            gNameSpace = Nothing
            MyFolder = Nothing
            myOlFolders = Nothing
            Pst = Nothing
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' ItemRemove passes no item, so the cache is told only that a removal happened.
    ''' </summary>
    Private Sub Items_ItemRemove()
        RemoveContactItem()
    End Sub

    ''' <summary>
    ''' Nothing items are ignored here and in Items_ItemAdd, so DataCache never receives Nothing.
    ''' </summary>
    Private Sub Items_ItemChange(ByVal item As Object)
        If Not (item Is Nothing) Then
            ChangeContactItem(item)
        End If
    End Sub

    Private Sub Items_ItemAdd(ByVal item As Object)
        If Not (item Is Nothing) Then
            AddContactItem(item)
        End If
    End Sub

    ''' <summary>
    ''' Only the tree of the store that holds the default Inbox is walked, starting at that store's
    ''' root. Its StoreID is kept in gstrPersPSTStoreID. myOlFolders_FolderAdd calls this again in
    ''' all-folders mode, and WatchContactItems prevents double hooks on the rescan.
    ''' </summary>
    Public Sub CreateCacheForAllPst()

        Dim i, j, Index1 As Integer
        Dim Folder As Outlook.MAPIFolder

        Try
            If gDevelopper Then objFLog.Addlog("==== Scanning ALL PST (AllFoldersSelected)")
            gNameSpace = Application.Session

            ' Resetting ContactFoldersNb to 1 makes every scan count contact folders from the
            ' start, against the limit tested in SetFolder.
            ContactFoldersNb = 1
            j = 1
            i = gNameSpace.Folders.Count

            If gDevelopper Then objFLog.Addlog(" Number of PST files opened : " & i)
            i = LimitPstNumber(i)

            Folder = gNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)

            If Not Folder Is Nothing Then
                Folder = Folder.Parent
                gstrPersPSTStoreID = Folder.StoreID
                If gDevelopper Then objFLog.Addlog(" --- PST : '" & Folder.FolderPath & " ---")
                j = SetFolder(Folder, j)
                Index1 = 1
            End If
        Catch ex As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(CreateCacheForAllPst): " & ex.Message & " in " & Err.Source & "")
        Finally
            Folder = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Watches the contact folders selected in the registry, as SetFolder does in all-folders mode.
    ''' </summary>
    Private Sub SetEventsOnFolderSelected()
        Dim i As Integer
        Dim Folder As Outlook.MAPIFolder

        Try
            ' The Try encloses the whole loop, so one failing GetFolderFromID or FolderPath stops
            ' the watching of every folder after it.
            For i = 1 To NbFoldersSelected
                Folder = gNameSpace.GetFolderFromID(EntryIDSelected(i), StoreIDSelected(i))
                If gDevelopper Then objFLog.Addlog("SetEventsOnFolderSelected : '" & Folder.FolderPath & "' selected" & " (no " & i & ").")
                WatchContactItems(Folder)
            Next
        Catch ex As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(SetEventsOnFolderSelected): " & ex.Message & " in " & Err.Source)
        Finally
            Folder = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Hooks the add, change and remove events of the folder's items, once for each folder.
    ''' </summary>
    Private Sub WatchContactItems(ByVal Folder As Outlook.MAPIFolder)
        If OutlookContactItems.ContainsKey(Folder.EntryID) Then Exit Sub
        OutlookContactItems.Add(Folder.EntryID, Folder.Items)
        AddHandler OutlookContactItems(Folder.EntryID).ItemAdd, AddressOf Items_ItemAdd
        AddHandler OutlookContactItems(Folder.EntryID).ItemChange, AddressOf Items_ItemChange
        AddHandler OutlookContactItems(Folder.EntryID).ItemRemove, AddressOf Items_ItemRemove
    End Sub

    ''' <summary>
    ''' Walks a folder tree depth first. It threads a running index of selected folders through the
    ''' calls: each child receives the value returned by the previous child. ContactFoldersNb counts
    ''' every contact folder met, whether selected or not. Once the count exceeds 16, no further
    ''' folders are entered. Example: the root is not a contact folder, so it keeps Index 1. Its
    ''' child Contacts is selected, so it is watched, returns 2, and ContactFoldersNb goes from 1 to
    ''' 2.
    ''' </summary>
    Private Function SetFolder(ByVal Folder As Outlook.MAPIFolder, ByVal Index As Integer) As Integer

        Dim Folders As Outlook.Folders
        Dim Folder2 As Outlook.MAPIFolder
        Dim myitems As Outlook.Items
        Dim i As Integer
        SetFolder = 0
        Try
            If ContactFoldersNb <= 16 Then

                If Folder.DefaultItemType = Outlook.OlItemType.olContactItem Then
                    ContactFoldersNb = ContactFoldersNb + 1

                    If Not IsContactFolderSelected(Folder) Then
                        If gDevelopper Then objFLog.Addlog("SetFolder : '" & Folder.FolderPath & "' not selected.")
                    Else
                        If gDevelopper Then objFLog.Addlog("SetFolder : '" & Folder.FolderPath & "' selected" & " (no " & Index & ").")
                        ' Each selected folder is watched along with the ones before it.
                        WatchContactItems(Folder)
                        Index = Index + 1
                    End If
                Else
                    If gDevelopper Then objFLog.Addlog("SetFolder : '" & Folder.FolderPath & "' not a contact folder")
                End If
                ' The running index is set before the children are visited. A folder with no
                ' subfolders therefore returns its own index.
                SetFolder = Index
                Folders = Folder.Folders

                For i = 1 To Folders.Count
                    SetFolder = SetFolder(Folders.Item(i), SetFolder)
                Next
                Folders = Nothing
            End If
        Catch ex As Exception
            ' On an error the folder's current index is returned, so the caller's loop goes on
            ' with the remaining siblings.
            If gDevelopper Then objFLog.Addlog(" =====> Error(SetFolder): " & ex.Message & " in " & Err.Source & vbLf & vbCr & "Init: Going on execution...")
            SetFolder = Index
        End Try

    End Function

    ''' <summary>
    ''' Each change builds a new DataCache in gDataCache, replacing any earlier one. An exception is
    ''' logged and not passed back into Outlook's event. AddContactItem and RemoveContactItem follow
    ''' the same pattern.
    ''' </summary>
    Private Sub ChangeContactItem(ByVal Item As Object)
        Try
            If gDevelopper Then objFLog.Addlog("ChangeContactItem")
            gDataCache = New DataCache
            gDataCache.ItemChange(Item)
        Catch ex As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(Contacts_ItemChange): " & ex.Message & " in " & Err.Source)
        Finally
        End Try
    End Sub

    Private Sub RemoveContactItem()
        Try
            If gDevelopper Then objFLog.Addlog("RemoveContactItem")
            gDataCache = New DataCache
            gDataCache.ItemRemove()
        Catch ex As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(Contacts_Remove): " & ex.Message & " in " & Err.Source)
        Finally
        End Try
    End Sub


    Private Sub AddContactItem(ByVal Item As Object)
        Try

            If gDevelopper Then objFLog.Addlog("Contacts_ItemAdd")
            gDataCache = New DataCache
            gDataCache.ItemAdd(Item)
        Catch ex As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(Contacts_ItemAdd): " & ex.Message & " in " & Err.Source)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' A folder is watched only if it is a contact folder. In all-folders mode, a contact folder
    ''' instead triggers a full rescan. Otherwise it is watched only when the IsNewSBCFolder value
    ''' is non-empty and not "0". That value is then set back to "0", so the next new folder is not
    ''' watched unless the value is raised again.
    ''' </summary>
    Private Sub myOlFolders_FolderAdd(ByVal Folder As Outlook.MAPIFolder)

        Dim IsNewSBCFolder As String
        If gDevelopper Then objFLog.Addlog("*** FolderAdd() ***")
        If Not (Folder Is Nothing) Then
            If Folder.DefaultItemType = Outlook.OlItemType.olContactItem Then
                If AllFoldersSelected Then
                    CreateCacheForAllPst()
                Else
                    If gDevelopper Then objFLog.Addlog("  Test if it is SBC one...")
                    IsNewSBCFolder = APIWin32.GetKeyValue(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup\outlook98", "IsNewSBCFolder")
                    If Len(IsNewSBCFolder) > 0 Then
                        If IsNewSBCFolder <> "0" Then
                            If gDevelopper Then objFLog.Addlog("    Set event on SBC contacts folder...")
                            WatchContactItems(Folder)
                            APIWin32.UpdateKey(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup\outlook98", "IsNewSBCFolder", "0")
                        End If
                    End If
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Records a newly added store in the first gPstFiles slot (1 to 100) whose StoreID is empty.
    ''' It inserts a TStoreID row and copies back the Index the database gave it. When all 100 slots
    ''' are filled, nothing is recorded.
    ''' </summary>
    Private Sub Pst_FolderAdd(ByVal Folder As Outlook.MAPIFolder)

        Dim i As Integer
        Dim rs As DataSet = New DataSet
        Dim DR As DataRow
        Dim dataAdapter As System.Data.Odbc.OdbcDataAdapter

        Try
            If gDevelopper Then objFLog.Addlog("Pst_FolderAdd")
            For i = 1 To 100
                If gPstFiles(i).StoreID = "" Then

                    ' The connection may have been closed since InitHandler, so it is reopened
                    ' with the same DSN string.
                    If cnODBC.State = ConnectionState.Closed Then
                        cnODBC.ConnectionString = "DSN=connec00;UID=admin;PWD=;"
                        cnODBC.Open()
                    End If

                    dataAdapter = New OdbcDataAdapter("SELECT * FROM TStoreID", cnODBC)
                    dataAdapter.Fill(rs, "TStoreID")
                    If Not IsDBNull(rs) And rs.Tables.Count > 0 Then
                        Dim builder As OdbcCommandBuilder
                        DR = rs.Tables("TStoreID").NewRow()
                        DR("StoreID") = Folder.StoreID
                        rs.Tables("TStoreID").Rows.Add(DR)
                        ' The command builder has to exist before Update, because it supplies the
                        ' INSERT command that the adapter uses for the new row.
                        builder = New OdbcCommandBuilder(dataAdapter)
                        dataAdapter.Update(rs, "TStoreID")
                        ' A new DataSet keeps the refill from merging with the row just added. The
                        ' Index the database assigned is then read from the row with the highest
                        ' Index.
                        rs = New DataSet
                        dataAdapter.Fill(rs, "TStoreID")
                        ' Example: the table held Index 1 and 2 and the new row got 3. Sorting by
                        ' Index descending puts 3 first, and "3" is stored in the slot.
                        gPstFiles(i).Index = Convert.ToString(rs.Tables("TStoreID").Select("", "[Index] DESC")(0)("Index"))
                        gPstFiles(i).StoreID = Folder.StoreID

                        Exit For
                    End If


                End If
            Next
        Catch ex As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(Pst_FolderAdd): " & ex.Message & " in " & Err.Source)
        Finally
            rs = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Only logs the event. Store changes do not touch the cache.
    ''' </summary>
    Private Sub Pst_FolderChange(ByVal Folder As Outlook.MAPIFolder)
        Try
            If gDevelopper Then objFLog.Addlog("Pst_FolderChange")
        Catch ex As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(Pst_FolderChange): " & ex.Message & " in " & Err.Source)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Only logs the event. A removed store keeps its gPstFiles slot.
    ''' </summary>
    Private Sub Pst_FolderRemove()
        Try
            If gDevelopper Then objFLog.Addlog("Pst_FolderRemove")
        Catch ex As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(Pst_FolderRemove): " & ex.Message & " in " & Err.Source)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Called when Outlook quits. OnBeginShutdown already resets the flag under the same StopAddin
    ''' condition, so the second write stores the same "0".
    ''' </summary>
    Private Sub Application_Quit() Handles Application.Quit
        Try

            If gDevelopper Then objFLog.Addlog("IDTExtensibility2_OnDisconnection")
            OnBeginShutdown()
            If (StopAddin() = False) Then APIWin32.UpdateKey(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "SynchroInProgress", "0")
        Catch ex As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(OnDisconnection). Error - " & ex.Message)
        Finally

        End Try

    End Sub


End Class
