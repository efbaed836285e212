' Builds the contacts cache from Outlook and then reloads the cache table through ODBC. Load only
' enables the timer, and its tick calls Start, so the work begins once the form is up. Start fills
' a new shared gDataCache from the default store root or from each selected folder. Whether or not
' that succeeds, Start sets StartDone and closes the form. The closing handler then refills
' mvarRecord from TCache and calls RefreshPst.
Imports System.Windows.Forms
Imports System.Data.Odbc
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class frmCreateCache
    ''' <summary>
    ''' Holds the time Start began; it is declared without a type, so it is an Object.
    ''' </summary>
    Private deb
    Public NewCache As Boolean
    ''' <summary>
    ''' Set when Start closes the form: a close called from code also reports UserClosing.
    ''' </summary>
    Private StartDone As Boolean

    Private Sub frmCreateCache_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' A user close is cancelled, so the refresh below runs only when Start or the system closes
        ' the form.
        If e.CloseReason = CloseReason.UserClosing And Not StartDone Then
            ' The form is closing due to the user clicking X.
            e.Cancel = True
        Else

            Try
                ' The shared connection is closed and replaced before its connection string is
                ' set, so no earlier state carries over.
                If Not cnODBC Is Nothing Then
                    cnODBC.Close()
                    cnODBC = New OdbcConnection
                End If

                If gDevelopper = True Then
                    objFLog.Addlog("cnADODB closed !")
                End If


                cnODBC.ConnectionString = "DSN=connec00;UID=admin;PWD=;"
                If cnODBC.State = ConnectionState.Closed Then cnODBC.Open()

                Dim mDataAdapter As New OdbcDataAdapter("SELECT * FROM TCache", cnODBC)
                ' Fill adds the TCache rows to the shared mvarRecord data set under that table
                ' name before RefreshPst is called.
                mDataAdapter.Fill(mvarRecord, "TCache")
                gDataCache.RefreshPst()

            Catch mErr As Exception

                If gDevelopper = True Then
                    objFLog.Addlog(" =====> Error: " & mErr.Message & " In " & Err.Source)
                End If
            Finally
                ' This cleanup runs whether or not the reload succeeded, so the shared connection
                ' is always left closed.
                If Not cnODBC Is Nothing Then
                    cnODBC.Close()
                    cnODBC = New OdbcConnection
                End If
            End Try


        End If
    End Sub

    Private Sub Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer.Tick
        ' Disabling the timer before Start stops a later tick from starting Start again while it
        ' is still running.
        Me.Timer.Enabled = False
        Me.Start()
    End Sub

    Private Sub frmCreateCache_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Try
            Me.Timer.Enabled = True
        Catch ex As Exception

            If gDevelopper = True Then
                objFLog.Addlog(" =====> Error: " & ex.Message & " In " & Err.Source)
            End If
        End Try
    End Sub

    Public Sub Start()
        Dim cFolder As Outlook.MAPIFolder, colfolder As Outlook.MAPIFolder, i As Integer
        Try

            ' The namespace is kept in the shared gNameSpace until the Finally block clears it.
            Dim app As Outlook.Application = New Outlook.Application
            gNameSpace = app.GetNamespace("MAPI")
            SetForegroundWindow(Me)
            Me.ProgressBar.PerformStep()
            deb = Now

            Me.Visible = True

            If gDevelopper = True Then
                objFLog.Addlog("==== frmCreateCache START ====")
            End If
            If AllFoldersSelected = True Then    'All contacts folders
                If gDevelopper = True Then
                    objFLog.Addlog("Creating cache for ALL contacts folders (AllFoldersSelected)...")
                End If

                Dim NbPst As Integer, indexFolder As Integer
                NbPst = gNameSpace.Folders.Count
                NbPst = LimitPstNumber(NbPst)

                colfolder = gNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)

                If Not colfolder Is Nothing Then
                    ' The Inbox's parent is the root of the default store, so AddContacts starts
                    ' from the whole store; its index comes from that store's StoreID.
                    colfolder = CType(colfolder.Parent, Outlook.MAPIFolder)
                    gDataCache = New DataCache

                    If gDevelopper = True Then
                        objFLog.Addlog("--- PST : '" & colfolder.FolderPath & " ------------")
                    End If

                    gDataCache.AddContacts(colfolder, gDataCache.GetIndexFromStoreID(colfolder.StoreID))
                    indexFolder = 1
                    Me.ProgressBar.PerformStep()
                End If

            Else    ' Specific contacts folder

                gDataCache = New DataCache

                ' The selection arrays are read from index 1 to NbFoldersSelected; with a count of
                ' zero the new cache stays empty.
                For i = 1 To NbFoldersSelected
                    cFolder = gNameSpace.GetFolderFromID(EntryIDSelected(i), StoreIDSelected(i))
                    gDataCache.AddContactsOfFolder(cFolder, gDataCache.GetIndexFromStoreID(StoreIDSelected(i)))
                Next

            End If

            Me.Visible = False
        Catch ex As Exception

            If gDevelopper = True Then
                objFLog.Addlog(" =====> Error(frmCreateCache-START):" & ex.Message & " in line = " & Err.Erl.ToString())
            End If

        Finally
            ' Setting this before Close makes FormClosing treat the close as Start's and run the
            ' reload, even when building the cache failed.
            StartDone = True
            ' Close raises FormClosing at once, so the reload finishes before gNameSpace is
            ' cleared below.
            Me.Close()
            Application.DoEvents()
            cFolder = Nothing
            colfolder = Nothing
            gNameSpace = Nothing
            If gDevelopper = True Then
                objFLog.Addlog("End of frmCreateCache.start()")
            End If

        End Try

    End Sub

End Class
