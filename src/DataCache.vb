' Keeps an ODBC cache of Outlook contact phone numbers (table TCache) in step with the user's
' contact folders, along with a TStoreID table that gives each mail store an Index. CreateCache
' copies an empty template database into place, CreatePst records the stores, and the cache window
' takes over from there. Later, CheckAndDoUpdate compares contacts' LastModificationTime against a
' timestamp kept in the registry. When something changed, UpdateCache re-adds those contacts and
' UpdateKeyChange stamps the current time. The methods share cnODBC, mvarRecord, gPstFiles and
' mvarRestrictString, and every phone number becomes its own digits-only row.
Imports Microsoft.Office.Interop
Imports System.Data.Odbc
Imports System.IO

Public Class DataCache

    ''' <summary>
    ''' Outlook Restrict filter built by ReadModificationDate and read by CheckAndDoUpdate,
    ''' UpdateCache and AddContactsOfFolder. RefreshPst clears it, after which AddContactsOfFolder
    ''' takes every item in a folder instead of only the changed ones.
    ''' </summary>
    Private mvarRestrictString As String
    ''' <summary>
    ''' Registry timestamp after normalisation; it should have the form MM/dd/yyyy HH:mm so that
    ''' ReadModificationDate can validate it.
    ''' </summary>
    Private mvarModificationDate As String
    ''' <summary>
    ''' Counts the contact folders AddContacts has visited so it can stop after a fixed number;
    ''' CreateCache resets it to 1.
    ''' </summary>
    Private ContactFoldersNb As Integer
    ''' <summary>
    ''' Single cache window for this object; NewCache is True for a full build (CreateCache) and
    ''' False for an incremental update (UpdateFolders).
    ''' </summary>
    Private objFrmCreateCache As New frmCreateCache
    Private Delegate Sub LabelUpdateDelegate1(ByVal sText As String)

    ''' <summary>
    ''' Reloads gPstFiles from the TStoreID rows already in the database. Rows fill slots 1, 2, 3…
    ''' in the order the SELECT returns them, which matches the slot numbers CreatePst gave them
    ''' only if the database keeps that order.
    ''' </summary>
    Friend Sub RefreshPst()
        Dim i As Integer
        Dim dSet2 As New DataSet
        Try
            If gDevelopper Then objFLog.Addlog("RefreshPst(): read from connec00.mdb TStoreID table")

            ' The SELECT has no ORDER BY, so the row order is whatever the driver returns.
            Dim dAdapter As New OdbcDataAdapter("SELECT * FROM TStoreID", cnODBC)
            dAdapter.Fill(dSet2, "TStoreID")

            ' An empty TStoreID table leaves gPstFiles untouched.
            If Not IsDBNull(dSet2) And dSet2.Tables.Count > 0 And dSet2.Tables("TStoreID").Rows.Count > 0 Then
                'i = 1 is for personal pst
                i = 1
                ' There is no upper bound check, so the table must not hold more rows than
                ' gPstFiles has slots above 0.
                For j As Integer = 0 To dSet2.Tables(0).Rows.Count - 1
                    gPstFiles(i).Index = Convert.ToString(dSet2.Tables("TStoreID").Rows(j).Item("Index"))
                    gPstFiles(i).StoreID = Convert.ToString(dSet2.Tables("TStoreID").Rows(j).Item("StoreID"))
                    If gDevelopper Then objFLog.Addlog("  i = " & CStr(i))
                    If gDevelopper Then objFLog.Addlog("    EntryId=" & gPstFiles(i).Index)
                    If gDevelopper Then objFLog.Addlog("    StoreId=" & gPstFiles(i).StoreID)
                    i = i + 1
                Next
            End If
        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(RefreshPst): " & oErr.Message & " in " & Err.Source)
        Finally
            ' Runs even on success: after a refresh, AddContactsOfFolder no longer filters by
            ' modification time until ReadModificationDate runs again.
            mvarRestrictString = Nothing
            dSet2 = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the cache is up to date, meaning no selected contact folder holds a
    ''' contact changed since the registry timestamp. When Update is True and something changed, it
    ''' also rebuilds the changed entries and advances the timestamp. Any exception leaves the
    ''' result at False without updating.
    ''' </summary>
    Friend Function CheckAndDoUpdate(ByVal Update As Boolean) As Boolean

        Dim mvarMAPIFolder As Outlook.MAPIFolder
        Dim j As Integer

        Try
            CheckAndDoUpdate = False
            ' Must run first, because both branches below filter with the mvarRestrictString it
            ' builds.
            ReadModificationDate()
            If gDevelopper Then objFLog.Addlog("Testing cache change...")
            ' With all folders selected, the default store is walked recursively; otherwise only
            ' the explicitly selected folders are checked, each on its own without subfolders.
            If AllFoldersSelected Then
                CheckAndDoUpdate = Not GetModified(mvarRestrictString)
            Else
                CheckAndDoUpdate = True
                ' EntryIDSelected and StoreIDSelected are read in parallel from index 1 up to
                ' NbFoldersSelected.
                For j = 1 To NbFoldersSelected
                    mvarMAPIFolder = gNameSpace.GetFolderFromID(EntryIDSelected(j), StoreIDSelected(j))
                    If gDevelopper Then objFLog.Addlog(" Verify folder ===>>>> " & mvarMAPIFolder.FolderPath)
                    ' The first folder with a change settles the answer, so the remaining folders
                    ' are not opened.
                    If GetModifiedFromOneFolder(mvarMAPIFolder, mvarRestrictString) Then
                        CheckAndDoUpdate = False
                        Exit For
                    End If
                Next j
                mvarMAPIFolder = Nothing
            End If

            If gDevelopper Then objFLog.Addlog("Is up to date: " & CheckAndDoUpdate)
            ' Example: with Update False, a detected change only makes the function return False;
            ' nothing is written.
            If (Not CheckAndDoUpdate) And Update Then
                If gDevelopper Then objFLog.Addlog("Updating Cache...")
                UpdateCache()
                ' The timestamp is written after the update, so the next check only looks at
                ' contacts changed after this moment. If UpdateCache fails partway, the key still
                ' moves forward.
                UpdateKeyChange()
            Else
                If gDevelopper Then objFLog.Addlog("No cache Update...")
            End If

            ' The cursor is reset on both the normal path and the error path.
            Cursor.Current = Cursors.Default

        Catch oErr As Exception
            Cursor.Current = Cursors.Default
            If gDevelopper Then objFLog.Addlog(" =====> Error (IsUptoDate): " & oErr.Message & " in " & Err.Source)
        End Try
    End Function 'CheckAndDoUpdate

    ''' <summary>
    ''' Reads the last-update timestamp from the registry and turns it into the Restrict filter. A
    ''' missing value is seeded with a fixed early default and written back, so on first use every
    ''' contact counts as changed.
    ''' </summary>
    Private Sub ReadModificationDate()
        Try
            If gDevelopper Then objFLog.Addlog("Reading registry...")

            mvarModificationDate = GetKeyValue(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "LastModification")
            If gDevelopper Then objFLog.Addlog("LastModifKey = " & mvarModificationDate)

            ' An empty registry value, meaning never updated, gets the default.
            If mvarModificationDate = "" Then
                mvarModificationDate = "01/01/1900 00:00"
                UpdateKey(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "LastModification", mvarModificationDate)
            End If
            ' Lets a value stored with dashes in the same field order pass the slash-based format
            ' check below.
            mvarModificationDate = mvarModificationDate.Replace("-", "/")

            ' The parsed value is not kept; the call only checks the format. A mismatch throws,
            ' which skips the next line and leaves mvarRestrictString with its earlier value.
            Date.ParseExact(mvarModificationDate, "MM/dd/yyyy HH:mm", Globalization.CultureInfo.InvariantCulture)
            ' The result looks like [LastModificationTime] > 'MM/dd/yyyy HH:mm', so Items.Restrict
            ' keeps only items modified after that minute.
            mvarRestrictString = "[LastModificationTime] > '" & mvarModificationDate & "'"

            If gDevelopper Then objFLog.Addlog("Restrict String = " & mvarRestrictString)

        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error (ReadModificationDate): " & oErr.Message & " in " & Err.Source)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True if any selected contact folder anywhere under the default store's root holds an
    ''' item matching RestrictString. As a side effect it records that root's StoreID in
    ''' gstrPersPSTStoreID.
    ''' </summary>
    Private Function GetModified(ByVal RestrictString As String) As Boolean
        Dim oMAPIFolder As Outlook.MAPIFolder
        Dim oFolders As Outlook.Folders

        Try
            GetModified = False
            ' The Inbox is used only to find its parent, the root folder of the default store,
            ' where the recursive scan begins.
            oMAPIFolder = gNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
            If Not oMAPIFolder Is Nothing Then

                oMAPIFolder = oMAPIFolder.Parent
                gstrPersPSTStoreID = oMAPIFolder.StoreID
                If gDevelopper Then objFLog.Addlog(" Scanning PST ===>>>> " & oMAPIFolder.FolderPath)
                If GetModifiedFromFolder(oMAPIFolder, RestrictString) Then
                    GetModified = True
                End If
            End If

            oMAPIFolder = Nothing
            oFolders = Nothing
        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error (GetModified) : " & oErr.Message & " in " & Err.Source)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only if Folder is itself a contact folder with at least one item matching
    ''' RestrictString. Non-contact folders and errors both give False, and subfolders are not
    ''' looked at.
    ''' </summary>
    Private Function GetModifiedFromOneFolder(ByVal Folder As Outlook.MAPIFolder, ByVal RestrictString As String) As Boolean
        Dim oRestrictItems

        GetModifiedFromOneFolder = False

        Try
            ' Restrict is applied only to contact folders; other folder types count as unchanged.
            If Folder.DefaultItemType = Outlook.OlItemType.olContactItem Then
                If gDevelopper Then objFLog.Addlog(" ContactFolder  : " & Folder.FolderPath)
                oRestrictItems = Folder.Items.Restrict(RestrictString)
            Else
                If gDevelopper Then objFLog.Addlog(" NoContactFolder: " & Folder.FolderPath)
                oRestrictItems = Nothing
            End If

            ' AndAlso keeps Count from being read when no restriction was made.
            If IsNothing(oRestrictItems) = False AndAlso oRestrictItems.Count > 0 Then
                GetModifiedFromOneFolder = True
            End If
            oRestrictItems = Nothing
        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error (GetModifiedFromOneFolder): " & oErr.Message & " in " & Err.Source)
        End Try
    End Function

    ''' <summary>
    ''' Depth-first search below Folder that stops at the first selected contact subfolder
    ''' containing a matching item. Folder's own items are never tested, only those of its
    ''' descendants, which is why GetModified can pass in a store root.
    ''' </summary>
    Private Function GetModifiedFromFolder(ByVal Folder As Outlook.MAPIFolder, ByVal RestrictString As String) As Boolean
        Dim oFolders As Outlook.Folders
        Dim oRestrictItems

        Try
            GetModifiedFromFolder = False
            oFolders = Folder.Folders
            ' Outlook folder collections are 1-based, so the loop runs from 1 to Count.
            For i As Integer = 1 To oFolders.Count
                'en a t-il trop ou pas assez
                Try
                    ' Folder.Folders(i) and oFolders.Item(i) refer to the same child.
                    If oFolders.Item(i).DefaultItemType = Outlook.OlItemType.olContactItem Then
                        If IsContactFolderSelected(Folder.Folders(i)) Then
                            oRestrictItems = oFolders.Item(i).Items.Restrict(RestrictString)
                        Else
                            oRestrictItems = Nothing
                        End If
                    Else
                        If gDevelopper Then objFLog.Addlog("  NoContactFolder: " & oFolders.Item(i).FolderPath)
                        oRestrictItems = Nothing
                    End If

                    ' Example: one selected contact child with two changed contacts gives Count 2,
                    ' so True is returned before any recursion into that child.
                    If IsNothing(oRestrictItems) = False AndAlso oRestrictItems.Count > 0 Then
                        GetModifiedFromFolder = True
                        oRestrictItems = Nothing
                        Folder = Nothing
                        Exit Function
                    End If

                Catch oErr As Exception
                    If gDevelopper Then objFLog.Addlog(" =====> Error (inner GetModifiedFromFolder): " & oErr.Message & " in " & Err.Source)
                End Try


                ' Recursion into the child still happens when the inner Try failed, so an
                ' unreadable folder does not hide changes in its subfolders. The assignment can
                ' only be False when the loop continues, since True exits.
                GetModifiedFromFolder = GetModifiedFromFolder(oFolders.Item(i), RestrictString)
                'si c'est trouvé on sort
                If GetModifiedFromFolder Then
                    oRestrictItems = Nothing
                    Folder = Nothing
                    Exit Function
                End If
            Next
            oFolders = Nothing
            oRestrictItems = Nothing
            Folder = Nothing
        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error (GetModifiedFromFolder): " & oErr.Message & " in " & Err.Source)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the cache rows of changed contacts. The timestamp is re-read so the filter is
    ''' current even when called without CheckAndDoUpdate. It does not advance the registry key
    ''' itself.
    ''' </summary>
    Public Sub UpdateCache()
        Try
            ReadModificationDate()

            ' cnODBC is shared and may have been closed elsewhere, so it is reopened here before
            ' any adapter uses it.
            If cnODBC.State = ConnectionState.Closed Then
                cnODBC.ConnectionString = "DSN=connec00;UID=admin;PWD=;"
                cnODBC.Open()
            End If
            ' mvarRecord is replaced with a fresh snapshot of TCache; AddPhoneNumber reloads it
            ' again for each number it writes.
            mvarRecord = New DataSet
            Dim dAdapter As New OdbcDataAdapter("SELECT * FROM TCache", cnODBC)
            dAdapter.Fill(mvarRecord, "TCache")

            ' UpdateFolders filters by the restriction read above, so only contacts modified after
            ' the stored minute are rewritten.
            UpdateFolders(mvarRestrictString)

        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(UpdateCache): " & oErr.Message & " in " & Err.Source)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the cache rows of every contact that RestrictString matches, as AddContact does for
    ''' one contact: in the selected folders, or with all folders selected in the selected contact
    ''' folders of the default store, walked as GetModified walks them.
    ''' </summary>
    Private Sub UpdateFolders(ByVal RestrictString As String)
        Dim oMAPIFolder As Outlook.MAPIFolder

        Try
            ' Marks the shared window as being in incremental mode rather than a full build.
            objFrmCreateCache.NewCache = False
            If AllFoldersSelected Then
                ' Starting from the Inbox's parent means the default store's root is walked, but
                ' the root's own items are not examined.
                oMAPIFolder = gNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
                If Not oMAPIFolder Is Nothing Then UpdateSubFolders(oMAPIFolder.Parent, RestrictString)
            Else
                For j As Integer = 1 To NbFoldersSelected
                    ' Selected folders are updated on their own; their subfolders are not visited
                    ' on this path.
                    UpdateContactsOfFolder(gNameSpace.GetFolderFromID(EntryIDSelected(j), StoreIDSelected(j)), RestrictString)
                Next j
            End If
            oMAPIFolder = Nothing
        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(UpdateFolders): " & oErr.Message & " in " & Err.Source)
        End Try
    End Sub

    ''' <summary>
    ''' Visits every descendant of Folder, updating those that IsContactFolderSelected accepts.
    ''' There is no local error handling, so an exception stops the walk and reaches UpdateFolders'
    ''' handler.
    ''' </summary>
    Private Sub UpdateSubFolders(ByVal Folder As Outlook.MAPIFolder, ByVal RestrictString As String)
        Dim oFolders As Outlook.Folders = Folder.Folders

        For i As Integer = 1 To oFolders.Count
            ' UpdateContactsOfFolder checks the folder type itself, so a selected non-contact
            ' folder is harmless.
            If IsContactFolderSelected(oFolders.Item(i)) Then UpdateContactsOfFolder(oFolders.Item(i), RestrictString)
            ' Recursion happens for every child, selected or not, so selected folders nested under
            ' unselected ones are still found.
            UpdateSubFolders(oFolders.Item(i), RestrictString)
        Next
    End Sub

    ''' <summary>
    ''' Re-caches every contact in Folder matching RestrictString, deleting each contact's old rows
    ''' first through AddContact. Folders whose default item type is not contact are ignored.
    ''' </summary>
    Private Sub UpdateContactsOfFolder(ByVal Folder As Outlook.MAPIFolder, ByVal RestrictString As String)
        Dim oRestrictItems

        If Folder.DefaultItemType = Outlook.OlItemType.olContactItem Then
            ' Restrict returns a filtered live Items collection; it is indexed from 1 below.
            oRestrictItems = Folder.Items.Restrict(RestrictString)
            If gDevelopper Then objFLog.Addlog("UpdateContactsOfFolder: '" & Folder.FolderPath & "' with " & oRestrictItems.Count & " changed contacts.")
            For j As Integer = 1 To oRestrictItems.Count
                ' Distribution lists and other non-contact items in a contact folder are skipped.
                If oRestrictItems.Item(j).Class = Outlook.OlObjectClass.olContact Then AddContact(oRestrictItems.Item(j), True)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stores the current local time, to the minute, as the last-update timestamp read by
    ''' ReadModificationDate.
    ''' </summary>
    Friend Sub UpdateKeyChange()
        Dim Date1 As Date
        Dim strkeyChange As String

        Try
            Date1 = New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.Hour, DateTime.Now.Minute, DateTime.Now.Second)
            ' The invariant culture keeps the separators as slashes whatever the user's locale is,
            ' which is what ReadModificationDate's ParseExact expects. Seconds are dropped by the
            ' format.
            strkeyChange = Date1.ToString("MM/dd/yyyy HH:mm", Globalization.CultureInfo.InvariantCulture)
            UpdateKey(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "LastModification", strkeyChange)
        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error (UpdateKeyChange): " & oErr.Message & " in " & Err.Source)
        End Try
    End Sub

    ''' <summary>
    ''' Full-build walk: adds every contact of each selected contact folder under Folder and
    ''' recurses into all subfolders. No rows are deleted first, so it expects an empty TCache.
    ''' StoreID is written unchanged into each row.
    ''' </summary>
    Friend Sub AddContacts(ByVal Folder As Outlook.MAPIFolder, ByVal StoreID As String)
        Dim oFolders As Outlook.Folders
        Dim oItems As Outlook.Items
        Dim oContactItem As Outlook.ContactItem

        Try
            ' Once the counter passes 16, the whole walk stops, including non-contact folders.
            ' Starting from the 1 that CreateCache sets, 16 contact folders are handled.
            If ContactFoldersNb > 16 Then
                Exit Sub
            End If
            If Folder.DefaultItemType = Outlook.OlItemType.olContactItem Then


                ' The counter also rises for contact folders that are not selected.
                ContactFoldersNb += 1

                If IsContactFolderSelected(Folder) Then
                    If gDevelopper Then objFLog.Addlog("AddContacts: folder '" & Folder.FolderPath & "' selected with " & Folder.Items.Count & " contacts.")
                    oItems = Folder.Items
                    ' oItems(i) is indexed from 1; only items whose Class is olContact are cast to
                    ' ContactItem.
                    For i As Integer = 1 To oItems.Count
                        If oItems(i).Class = Outlook.OlObjectClass.olContact Then
                            oContactItem = oItems(i)
                            AddPhoneNumbers(oContactItem, StoreID)
                        End If
                    Next
                    oItems = Nothing
                Else
                    If gDevelopper Then objFLog.Addlog("AddContacts: folder '" & Folder.FolderPath & "' not selected.")
                End If

                ' Subfolders of a contact folder are searched too, so nested contact folders are
                ' reached.
                oFolders = Folder.Folders
                For j As Integer = 1 To oFolders.Count
                    AddContacts(oFolders(j), StoreID)
                Next j
                oFolders = Nothing
            Else
                ' Non-contact folders are only traversed, which lets the walk reach contact
                ' folders below mail folders or store roots.
                If Not Folder.Folders Is Nothing Then
                    oFolders = Folder.Folders
                    For j As Integer = 1 To oFolders.Count
                        ' serial recursive call 
                        AddContacts(oFolders(j), StoreID)
                    Next
                    oFolders = Nothing
                End If
            End If
        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error (AddContacts): " & oErr.Message & " in " & Err.Source)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the TStoreID Index recorded for StoreID by scanning gPstFiles slots 0 to 99 and
    ''' taking the first match. It returns an empty string when nothing matches or when an exception
    ''' occurs.
    ''' </summary>
    Friend Function GetIndexFromStoreID(ByVal StoreID As String) As String
        Dim i As Integer

        GetIndexFromStoreID = String.Empty
        Try
            ' Slot 0 is scanned even though RefreshPst and CreatePst start filling at slot 1.
            For i = 0 To 99
                If gPstFiles(i).StoreID = StoreID Then
                    GetIndexFromStoreID = gPstFiles(i).Index
                    Exit Function
                End If
            Next i
        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(GetIndexFromStoreID): " & oErr.Message & " in " & Err.Source)
        End Try
    End Function

    ''' <summary>
    ''' Adds rows for every contact in Folder, or only for changed contacts while mvarRestrictString
    ''' is set. Nothing is deleted first, so a contact already in the cache gets duplicate rows.
    ''' </summary>
    Friend Sub AddContactsOfFolder(ByVal Folder As Outlook.MAPIFolder, ByVal StoreID As String)
        Dim oContactItem As Outlook.ContactItem
        Dim oRestrictItems
        Dim j As Integer
        Try
            If gDevelopper Then objFLog.Addlog("+++ AddContactsOfFolder '" & Folder.FolderPath & "' containing " & Folder.Items.Count & " contacts.")
            ' In VB, comparing a string with = Nothing is also true for an empty string, so both
            ' cases take the unfiltered branch.
            If Not mvarRestrictString = Nothing Then
                oRestrictItems = Folder.Items.Restrict(mvarRestrictString)
            Else
                oRestrictItems = Folder.Items
            End If
            ' Non-contact items in the folder are skipped.
            For j = 1 To oRestrictItems.Count
                If oRestrictItems.Item(j).Class = Outlook.OlObjectClass.olContact Then
                    oContactItem = oRestrictItems.Item(j)
                    AddPhoneNumbers(oContactItem, StoreID)
                End If
            Next
            If gDevelopper Then objFLog.Addlog("AddContactsOfFolder():completed")

        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error (AddContactsOfFolder): " & oErr.Message & " in " & Err.Source)
        Finally
            ' Runs on success and on failure alike.
            Folder = Nothing
            oRestrictItems = Nothing
        End Try
    End Sub

    Private Sub AddPhoneNumber(ByVal Item As Outlook.ContactItem, ByVal StoreID As String)
        With Item
            Try
                If Len(.AssistantTelephoneNumber) Then
                    AddPhoneNumber(.AssistantTelephoneNumber, Item, StoreID)
                End If
                If Len(.BusinessFaxNumber) Then
                    AddPhoneNumber(.BusinessFaxNumber, Item, StoreID)
                End If
                If Len(.BusinessTelephoneNumber) Then
                    AddPhoneNumber(.BusinessTelephoneNumber, Item, StoreID)
                End If
                If Len(.Business2TelephoneNumber) Then
                    AddPhoneNumber(.Business2TelephoneNumber, Item, StoreID)
                End If
                If Len(.CallbackTelephoneNumber) Then
                    AddPhoneNumber(.CallbackTelephoneNumber, Item, StoreID)
                End If
                If Len(.CarTelephoneNumber) Then
                    AddPhoneNumber(.CarTelephoneNumber, Item, StoreID)
                End If
                If Len(.CompanyMainTelephoneNumber) Then
                    AddPhoneNumber(.CompanyMainTelephoneNumber, Item, StoreID)
                End If
                If Len(.HomeFaxNumber) Then
                    AddPhoneNumber(.HomeFaxNumber, Item, StoreID)
                End If
                If Len(.HomeTelephoneNumber) Then
                    AddPhoneNumber(.HomeTelephoneNumber, Item, StoreID)
                End If
                If Len(.Home2TelephoneNumber) Then
                    AddPhoneNumber(.Home2TelephoneNumber, Item, StoreID)
                End If
                If Len(.ISDNNumber) Then
                    AddPhoneNumber(.ISDNNumber, Item, StoreID)
                End If
                If Len(.MobileTelephoneNumber) Then
                    AddPhoneNumber(.MobileTelephoneNumber, Item, StoreID)
                End If
                If Len(.OtherTelephoneNumber) Then
                    AddPhoneNumber(.OtherTelephoneNumber, Item, StoreID)
                End If
                If Len(.OtherFaxNumber) Then
                    AddPhoneNumber(.OtherFaxNumber, Item, StoreID)
                End If
                If Len(.PagerNumber) Then
                    AddPhoneNumber(.PagerNumber, Item, StoreID)
                End If
                If Len(.PrimaryTelephoneNumber) Then
                    AddPhoneNumber(.PrimaryTelephoneNumber, Item, StoreID)
                End If
                If Len(.RadioTelephoneNumber) Then
                    AddPhoneNumber(.RadioTelephoneNumber, Item, StoreID)
                End If
                If Len(.TelexNumber) Then
                    AddPhoneNumber(.TelexNumber, Item, StoreID)
                End If
                If Len(.TTYTDDTelephoneNumber) Then
                    AddPhoneNumber(.TTYTDDTelephoneNumber, Item, StoreID)
                End If
            Catch oErr As Exception
                If gDevelopper Then objFLog.Addlog(" =====> Error (AddPhoneNumber(s): " & oErr.Message & " in " & Err.Source)
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Writes one cache row for each non-empty phone field of Item, checking 19 fields in a fixed
    ''' order. All fields share one Try, so an exception while reading one field skips the fields
    ''' after it for that contact.
    ''' </summary>
    Private Sub AddPhoneNumbers(ByVal Item As Outlook.ContactItem, ByVal StoreID As String)
        With Item
            Try
                ' Len of an empty or Nothing field is 0, which VB treats as False; any other
                ' length counts as True.
                If Len(.AssistantTelephoneNumber) Then
                    AddPhoneNumber(.AssistantTelephoneNumber, Item, StoreID)
                End If
                If Len(.BusinessFaxNumber) Then
                    AddPhoneNumber(.BusinessFaxNumber, Item, StoreID)
                End If
                If Len(.BusinessTelephoneNumber) Then
                    AddPhoneNumber(.BusinessTelephoneNumber, Item, StoreID)
                End If
                If Len(.Business2TelephoneNumber) Then
                    AddPhoneNumber(.Business2TelephoneNumber, Item, StoreID)
                End If
                If Len(.CallbackTelephoneNumber) Then
                    AddPhoneNumber(.CallbackTelephoneNumber, Item, StoreID)
                End If
                If Len(.CarTelephoneNumber) Then
                    AddPhoneNumber(.CarTelephoneNumber, Item, StoreID)
                End If
                If Len(.CompanyMainTelephoneNumber) Then
                    AddPhoneNumber(.CompanyMainTelephoneNumber, Item, StoreID)
                End If
                If Len(.HomeFaxNumber) Then
                    AddPhoneNumber(.HomeFaxNumber, Item, StoreID)
                End If
                If Len(.HomeTelephoneNumber) Then
                    AddPhoneNumber(.HomeTelephoneNumber, Item, StoreID)
                End If
                If Len(.Home2TelephoneNumber) Then
                    AddPhoneNumber(.Home2TelephoneNumber, Item, StoreID)
                End If
                If Len(.ISDNNumber) Then
                    AddPhoneNumber(.ISDNNumber, Item, StoreID)
                End If
                If Len(.MobileTelephoneNumber) Then
                    AddPhoneNumber(.MobileTelephoneNumber, Item, StoreID)
                End If
                If Len(.OtherTelephoneNumber) Then
                    AddPhoneNumber(.OtherTelephoneNumber, Item, StoreID)
                End If
                If Len(.OtherFaxNumber) Then
                    AddPhoneNumber(.OtherFaxNumber, Item, StoreID)
                End If
                If Len(.PagerNumber) Then
                    AddPhoneNumber(.PagerNumber, Item, StoreID)
                End If
                If Len(.PrimaryTelephoneNumber) Then
                    AddPhoneNumber(.PrimaryTelephoneNumber, Item, StoreID)
                End If
                If Len(.RadioTelephoneNumber) Then
                    AddPhoneNumber(.RadioTelephoneNumber, Item, StoreID)
                End If
                If Len(.TelexNumber) Then
                    AddPhoneNumber(.TelexNumber, Item, StoreID)
                End If
                If Len(.TTYTDDTelephoneNumber) Then
                    AddPhoneNumber(.TTYTDDTelephoneNumber, Item, StoreID)
                End If
            Catch oErr As Exception
                If gDevelopper Then objFLog.Addlog(" =====> Error (AddPhoneNumber(s): " & oErr.Message & " in " & Err.Source)
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Adds one TCache row holding Phone reduced to its digits, together with the contact's
    ''' EntryID, a name and StoreID. The whole TCache table is reloaded on every call so that NewRow
    ''' has the table's schema and the command builder has a SELECT to derive its INSERT from.
    ''' </summary>
    Private Sub AddPhoneNumber(ByVal Phone As String, ByVal Item As Outlook.ContactItem, ByVal StoreID As String)
        Dim mvarNumber As Long
        Dim mvarPhone As String = ""
        Try
            ' Add millenium operation START
            Dim i As Integer

            ' Each call may run after the cache window closed the connection, so it reopens it
            ' here.
            If cnODBC.State = ConnectionState.Closed Then
                cnODBC.ConnectionString = "DSN=connec00;UID=admin;PWD=;"
                cnODBC.Open()
            End If
            ' This replaces the shared mvarRecord, so after the call it holds TCache including the
            ' new row.
            mvarRecord = New DataSet
            Dim dAdapter As New OdbcDataAdapter("SELECT * FROM TCache", cnODBC)
            dAdapter.Fill(mvarRecord, "TCache")

            If Not IsDBNull(mvarRecord) And mvarRecord.Tables.Count > 0 Then
                ' update the database table with the EntryID and StoreID Last values
                Dim row As DataRow

                ' NewRow only creates a detached row with the table's columns; the row is written
                ' when Update runs.
                row = mvarRecord.Tables("TCache").NewRow()

                ' 29/06  avoid extended characters in phone number
                For i = 1 To Len(Phone)
                    ' Only ASCII codes 48 to 57, the digits 0 to 9, are kept. For example, "+1
                    ' (20) 30-4" becomes "120304". A number with no digits gives an empty
                    ' PhoneNumber, and the row is still written.
                    mvarNumber = Asc(Mid(Phone, i, 1))
                    ' digit char = add it to the string
                    If mvarNumber >= 48 And mvarNumber <= 57 Then
                        mvarPhone = mvarPhone & Chr(mvarNumber)
                    End If

                Next i

                row("PhoneNumber") = mvarPhone
                row("EntryID") = Item.EntryID
                row("StoreID") = StoreID
                ' Name falls back from LastNameAndFirstName to LastName to FileAs, and finally to
                ' a single space so the column is never left empty.
                If Len(Item.LastNameAndFirstName) Then
                    row("Name") = Item.LastNameAndFirstName
                ElseIf Len(Item.LastName) Then
                    row("Name") = Item.LastName
                ElseIf Len(Item.FileAs) Then
                    row("Name") = Item.FileAs
                Else
                    row("Name") = " "
                End If

                ' Rows loaded by Fill are unchanged, so Update below sends only this added row as
                ' an INSERT.
                mvarRecord.Tables("TCache").Rows.Add(row)

                ' Creating the builder attaches it to dAdapter, which gives Update an INSERT
                ' command generated from the SELECT.
                Dim cb As New OdbcCommandBuilder(dAdapter)
                dAdapter.Update(mvarRecord, "TCache")

            End If
            ' Add millenium operation END

        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error:(AddPhoneNumber) StoreID = " & StoreID & " Error= " & oErr.Message & " in " & Err.Source)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new cache from scratch. The template database is copied over the data file,
    ''' TStoreID is filled by CreatePst, and the cache window is opened in full-build mode. The
    ''' timestamp is then set to now, so later checks only look at contacts changed after this
    ''' point.
    ''' </summary>
    Public Sub CreateCache()
        Try
            If gDevelopper Then objFLog.Addlog("+++++++++ CreateCache +++++++++++ ")

            Dim mvarDataPath As String
            Dim etfPath As String
            Dim mdbPath As String

            ' The template comes from the application folder, while the live database goes to the
            ' data folder.
            etfPath = AppPath() & "\connect2013.etf"

            mvarDataPath = DataPath()
            mdbPath = mvarDataPath & "\connec00.mdb"

            If File.Exists(etfPath) Then
                'if connec00 exists then empty tables connec00
                If gDevelopper Then objFLog.Addlog("Creating mdb file...!!!")
                ' Overwrite is True, so any existing cache file is replaced by the template and
                ' its rows are lost.
                File.Copy(etfPath, mdbPath, True)
                ' The copied file gets access for every user, so the database is not tied to the
                ' account that created it.
                SetFileEveryoneAccess(mdbPath)

                If cnODBC.State = ConnectionState.Closed Then
                    cnODBC.ConnectionString = "DSN=connec00;UID=admin;PWD=;"
                    If gDevelopper Then objFLog.Addlog("Opening Database Connection...!!!")
                    cnODBC.Open()
                    If gDevelopper Then objFLog.Addlog("Database Connection succesful...!!!")
                End If
                ' Loads TCache from the freshly copied file into the shared mvarRecord.
                mvarRecord = New DataSet
                Dim dAdapter As New OdbcDataAdapter("SELECT * FROM TCache", cnODBC)
                dAdapter.Fill(mvarRecord, "TCache")
            Else
                ' Without the template, nothing else runs: no store table, no window and no
                ' timestamp.
                MessageBox.Show("Critical Error: File " & etfPath & " doesn't exist anymore." & Chr(10) & Chr(13) & "Popup can't function correctly without it.", "Critical Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If


            ' TStoreID and gPstFiles must be filled before any contacts are added, since
            ' AddContact looks up store indexes through GetIndexFromStoreID.
            CreatePst()

            If gDevelopper Then objFLog.Addlog("---- Loading create cache window...")
            ' Resets the folder limit counter used by AddContacts.
            ContactFoldersNb = 1
            objFrmCreateCache.NewCache = True
            objFrmCreateCache.Show()
            ' The stamp is written when the window is shown, not when it finishes, so contacts
            ' changed while it runs have modification times before the stamp.
            UpdateKeyChange()
        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(CreateCache): " & oErr.Message & " in " & Err.Source)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds TStoreID and gPstFiles. All rows are deleted, then the default store is inserted at
    ''' slot 1 and every other top-level store follows at 2, 3, and so on, up to slot 100. After
    ''' each insert the table is re-read to get the Index the database assigned.
    ''' </summary>
    Private Sub CreatePst()
        Dim i As Integer
        Dim j As Integer
        Dim oMAPIFolder As Outlook.MAPIFolder
        Dim NbPstFolders As Integer
        Dim dSet2 As New DataSet
        Dim oPersonalStoreID As String = String.Empty
        Dim oCmd As OdbcCommand
        Dim mDataAdapter2 As OdbcDataAdapter
        Dim cb2 As OdbcCommandBuilder
        Dim oRow As DataRow

        If gDevelopper Then objFLog.Addlog("CreatePst(): write in connec00 TStoreID table")
        Try
            If cnODBC.State = ConnectionState.Closed Then
                cnODBC.ConnectionString = "DSN=connec00;UID=admin;PWD=;"
                cnODBC.Open()
            End If

            ' Delete records in TStoreID
            oCmd = New OdbcCommand()
            ' Clearing the table first means the Index values read back below belong to this run's
            ' rows only.
            oCmd.CommandText = "Delete * From TStoreID"
            oCmd.CommandType = CommandType.Text
            oCmd.Connection = cnODBC

            oCmd.ExecuteNonQuery()

            ' The initial fill gives the adapter and dataset the table schema for the first
            ' NewRow.
            mDataAdapter2 = New OdbcDataAdapter("SELECT * FROM TStoreID", cnODBC)
            mDataAdapter2.Fill(dSet2, "TStoreID")

            ' i = 1 is for personal pst
            i = 1
            ' Each top-level folder of the namespace is the root of one store.
            NbPstFolders = gNameSpace.Folders.Count
            Try
                oMAPIFolder = gNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)

                ' With no default Inbox, no personal slot is written and the loop below starts at
                ' slot 1 with no store excluded.
                If Not oMAPIFolder Is Nothing Then
                    oMAPIFolder = oMAPIFolder.Parent
                    oPersonalStoreID = oMAPIFolder.StoreID
                    If gDevelopper Then objFLog.Addlog("  CreatePst for personal folder=" & oMAPIFolder.FolderPath)

                    ' Only StoreID is set; the Index column is left for the database to fill.
                    oRow = dSet2.Tables("TStoreID").NewRow()
                    oRow("StoreID") = oPersonalStoreID
                    dSet2.Tables("TStoreID").Rows.Add(oRow)

                    ' The builder must exist before Update so the adapter has an INSERT command to
                    ' use.
                    cb2 = New OdbcCommandBuilder(mDataAdapter2)
                    mDataAdapter2.Update(dSet2, "TStoreID")

                    ' The dataset is reloaded because the new Index exists only in the database
                    ' after the insert.
                    dSet2 = New DataSet
                    mDataAdapter2 = New OdbcDataAdapter("SELECT * FROM TStoreID", cnODBC)
                    mDataAdapter2.Fill(dSet2, "TStoreID")

                    ' The row just inserted is the one with the highest Index, wherever the SELECT
                    ' returns it.
                    gPstFiles(i).Index = Convert.ToString(dSet2.Tables("TStoreID").Select("", "[Index] DESC")(0).Item("Index"))
                    gPstFiles(i).StoreID = Convert.ToString(dSet2.Tables("TStoreID").Select("", "[Index] DESC")(0).Item("StoreID"))

                    If gDevelopper Then objFLog.Addlog("    Index  =" & gPstFiles(i).Index)
                    If gDevelopper Then objFLog.Addlog("    StoreId=" & gPstFiles(i).StoreID)

                    i = i + 1
                End If

                ' Add contacts in Caches for all folder except personal pst
                j = 3
                ' A failure on one store is logged and the loop moves on to the next store, so
                ' slot numbers stay contiguous among the stores that succeed.
                For k As Integer = 1 To NbPstFolders
                    Try
                        ' Exit Sub leaves through the Finally below, so the cleanup still runs
                        ' when the limit is reached.
                        If i > 100 Then
                            If gDevelopper Then objFLog.Addlog("  CreatePst: Limit of max pst files reached.")
                            Exit Sub
                        End If
                        ' The default store was already recorded at slot 1; this skips it when it
                        ' appears again among the namespace folders.
                        If gNameSpace.Folders(k).StoreID = oPersonalStoreID And Not oMAPIFolder Is Nothing Then
                            If gDevelopper Then objFLog.Addlog("  Dont't use personal pst twice. Name=" & gNameSpace.Folders(k).FolderPath)
                            Continue For
                        End If
                        If gDevelopper Then objFLog.Addlog("  CreatePst: nb=" & CStr(i))
                        If gDevelopper Then objFLog.Addlog("    Pst name=" & gNameSpace.Folders(k).FolderPath)

                        ' Same insert, reload and read-back sequence as for the personal store,
                        ' using the highest Index to find the new row.
                        oRow = dSet2.Tables("TStoreID").NewRow()
                        oRow("StoreID") = gNameSpace.Folders(k).StoreID
                        dSet2.Tables("TStoreID").Rows.Add(oRow)

                        cb2 = New OdbcCommandBuilder(mDataAdapter2)
                        mDataAdapter2.Update(dSet2, "TStoreID")

                        dSet2 = New DataSet
                        mDataAdapter2 = New OdbcDataAdapter("SELECT * FROM TStoreID", cnODBC)
                        mDataAdapter2.Fill(dSet2, "TStoreID")

                        gPstFiles(i).Index = Convert.ToString(dSet2.Tables("TStoreID").Select("", "[Index] DESC")(0).Item("Index"))
                        gPstFiles(i).StoreID = Convert.ToString(dSet2.Tables("TStoreID").Select("", "[Index] DESC")(0).Item("StoreID"))

                        If gDevelopper Then objFLog.Addlog("    Index  =" & gPstFiles(i).Index)
                        If gDevelopper Then objFLog.Addlog("    StoreId=" & gPstFiles(i).StoreID)

                        i = i + 1
                    Catch oErr As Exception
                        If gDevelopper Then objFLog.Addlog(" =====> Error:(CreatePst) in " & Err.Source & ". " & oErr.Message & " (" & Hex(Err.Number) & ") at line " & CStr(Erl))
                        If j > 0 Then
                            j = j - 1
                        Else
                            j = 3
                            Continue For
                        End If
                    End Try
                Next
            Catch oErr As Exception
                If gDevelopper Then objFLog.Addlog(" =====> CreatePst for personal folder: Error in " & Err.Source & ". " & oErr.Message & " (" & Hex(Err.Number) & ") at line " & CStr(Erl))
            Finally
                ' Runs on every exit from the inner block, including the early Exit Sub.
                dSet2 = Nothing
                oMAPIFolder = Nothing
                oPersonalStoreID = ""
            End Try

        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> CreatePst: in " & Err.Source & ". " & oErr.Message & " (" & Hex(Err.Number) & ") at line " & CStr(Erl))
        End Try
    End Sub


    ''' <summary>
    ''' Event handler for a newly added item. Non-contact items are ignored, and contacts are cached
    ''' with DeleteBefore True, which matters if rows with the same EntryID already exist.
    ''' </summary>
    Public Sub ItemAdd(ByVal Item)
        Try
            If gDevelopper Then objFLog.Addlog("ItemAdd")
            If Item.Class = Outlook.OlObjectClass.olContact Then
                If gDevelopper Then objFLog.Addlog("Adding " & Convert.ToString(Item.FullName))
                AddContact(Item, True)
            End If
        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(ItemAdd): " & oErr.Message & " in " & Err.Source)
        End Try
    End Sub

    ''' <summary>
    ''' Event handler for a changed item. It has no handler of its own, so an exception while
    ''' reading Item.Class or FullName reaches the caller; AddContact catches its own errors.
    ''' </summary>
    Public Sub ItemChange(ByVal Item)
        If Item.Class = Outlook.OlObjectClass.olContact Then
            If gDevelopper Then objFLog.Addlog("Changing " & Convert.ToString(Item.FullName))
            AddContact(Item, True)
        End If
    End Sub

    Public Sub ItemRemove()
        If gDevelopper Then objFLog.Addlog("Removing...")
    End Sub

    ''' <summary>
    ''' Writes Item's phone numbers to TCache, optionally deleting all its existing rows first. The
    ''' StoreID column receives the store's TStoreID Index, not the raw StoreID, and it is empty
    ''' when the store is not in gPstFiles.
    ''' </summary>
    Public Sub AddContact(ByVal Item As Outlook.ContactItem, ByVal DeleteBefore As Boolean)
        Try
            Dim oStoreID As String = GetStoreIDFromContact(Item)
            ' Deleting the contact's old rows first stops a changed contact from keeping numbers
            ' it no longer has. cnODBC is opened here when closed, as the cache window closes it.
            If DeleteBefore Then
                Dim oCmd As OdbcCommand

                If cnODBC.State = ConnectionState.Closed Then
                    cnODBC.ConnectionString = "DSN=connec00;UID=admin;PWD=;"
                    cnODBC.Open()
                End If

                'Delete contact first
                oCmd = New OdbcCommand()
                oCmd.CommandText = "Delete * From TCache Where EntryID = ?"
                ' ODBC binds ? placeholders by position, so the parameter name here is not used
                ' for matching.
                oCmd.Parameters.AddWithValue("@EntryID", Item.EntryID)
                oCmd.CommandType = CommandType.Text
                oCmd.Connection = cnODBC

                oCmd.ExecuteNonQuery()
            End If

            ' The index lookup depends on gPstFiles having been filled by CreatePst or RefreshPst.
            AddPhoneNumbers(Item, GetIndexFromStoreID(oStoreID))

        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error (AddContactToCache): " & oErr.Message & " in " & Err.Source)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the StoreID of the store that holds Contact by climbing the Parent chain until it
    ''' reaches the Namespace, then reading StoreID from the last object before it, which is the
    ''' store's root folder. Any failure returns an empty string.
    ''' </summary>
    Private Function GetStoreIDFromContact(ByVal Contact As Outlook.ContactItem) As String
        Dim myParent As Object
        Dim oLastParent As Object

        GetStoreIDFromContact = String.Empty
        Try
            oLastParent = Contact
            myParent = Contact.Parent
            ' Example: contact, then a Contacts folder, then the store root, then the Namespace;
            ' the loop stops with oLastParent on the store root.
            Do While myParent.Class <> Outlook.OlObjectClass.olNamespace
                oLastParent = myParent
                myParent = myParent.Parent
            Loop

            If myParent.Class = Outlook.OlObjectClass.olNamespace Then
                GetStoreIDFromContact = oLastParent.StoreID
            End If
            myParent = Nothing
            oLastParent = Nothing
        Catch oErr As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(GetStoreIDFromContact): " & oErr.Message & " in " & Err.Source)
            myParent = Nothing
            oLastParent = Nothing
        End Try
    End Function

End Class
