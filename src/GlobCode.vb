' Decides from per-user registry values whether the add-in should run and which Outlook folders it
' watches, and shows Office Assistant balloon messages. isFolderConfigured checks that the first
' stored folder ID pair resolves in Outlook. GetContactFoldersSelected uses that result to fill
' the 1-based EntryIDSelected and StoreIDSelected tables, or to switch to all-folders mode.
' IsContactFolderSelected later reads that state, so GetContactFoldersSelected must run first.
' LimitPstNumber caps a store count by a fixed ceiling and a registry value. Logging goes through
' objFLog only when gDevelopper is set.
Imports System.ComponentModel
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Module GlobCode
    ''' <summary>
    ''' Store ID compared against each folder's StoreID in all-folders mode; in that mode a folder
    ''' matches only when its store equals this value exactly.
    ''' </summary>
    Public gstrPersPSTStoreID As String
    Public gStrFolderLb As String
    ''' <summary>
    ''' Shared logger; every call to it in these files is guarded by gDevelopper, so nothing is
    ''' written unless developer mode is on.
    ''' </summary>
    Public objFLog As New FLog

#Region "Test if addin must run"


    ''' <summary>
    ''' Test if the API and the folders are configured and can be accessed
    ''' </summary>
    ''' <returns>True if API is configured</returns>
    ''' <remarks></remarks>
    Public Function isFolderConfigured() As Boolean
        Try
            Dim objOutlook As Outlook.Application
            Dim oFolder As Outlook.MAPIFolder
            Dim entryId As String = String.Empty
            Dim storeId As String = String.Empty


            ' Only the first entry/store pair is checked; if either value is empty, no Outlook
            ' call is made and the result is False.
            entryId = APIWin32.GetKeyValue(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup\drvout00folder", "entryId1")
            storeId = APIWin32.GetKeyValue(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup\drvout00folder", "storeId1")

            If Not entryId Is String.Empty And Not storeId Is String.Empty Then

                ' Attaches to a running Outlook instance; when Err reports a failure, a new
                ' instance is created instead.
                objOutlook = GetObject(, "Outlook.Application")
                If Err.Number > 0 Then
                    If gDevelopper Then objFLog.Addlog("Creating object for Outlook application")
                    objOutlook = CreateObject("Outlook.Application")
                    Err.Clear()
                End If

                ' The folder counts as configured only when this lookup by the stored pair returns
                ' a folder; any exception here, such as an ID that no longer resolves, goes to the
                ' Catch and gives False.
                oFolder = objOutlook.Session.GetFolderFromID(entryId, storeId)

                If gDevelopper Then objFLog.Addlog("GFolder:")
                If Not oFolder Is Nothing Then
                    isFolderConfigured = True
                    oFolder = Nothing

                Else
                    isFolderConfigured = False
                End If
            Else
                isFolderConfigured = False
            End If

        Catch ex As System.Exception
            isFolderConfigured = False
            If gDevelopper Then objFLog.Addlog(" =====> Error(isFolderConfigured). Error in " & ex.Source & ": " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Returns False only when the file name at the end of the PIMdriver value equals the literal
    ''' DLL name below; returns True when the value is empty or names any other file.
    ''' </summary>
    Public Function StopAddin() As Boolean
        Dim iLen As Integer
        Dim i As Integer
        Dim strValue As String = String.Empty
        Dim bFound As Boolean

        StopAddin = False

        If gDevelopper Then
            objFLog.Addlog("Test if addin must continue")
        End If

        StopAddin = True
        strValue = APIWin32.GetKeyValue(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "PIMdriver")
        If Not strValue Is String.Empty Then
            iLen = Len(strValue) - 1
            bFound = False

            ' Scans leftwards for the last backslash so that only the file name is compared.
            ' Example: "C:\x\drv.dll" (12 chars) has its backslash at 5; iLen falls from 11 to 5,
            ' where InStr first finds it, and Right keeps 12-5 = 7 chars, "drv.dll". With no
            ' backslash the loop ends at 0 and the whole value is compared.
            Do While bFound = False And iLen > 0
                i = InStr(iLen, strValue, "\")
                If i > 0 Then
                    bFound = True
                    strValue = Right(strValue, Len(strValue) - iLen)
                Else
                    iLen = iLen - 1
                End If
            Loop

            If gDevelopper Then objFLog.Addlog("PIMphony driver selected in registry : " & strValue)
            If strValue = "drvout00.dll" Then
                'PComputer not installed
                StopAddin = False
            Else
                StopAddin = True
            End If
        End If
    End Function

#End Region

#Region "Test if item is in the watched folders"
    ''' <summary>
    ''' Fills the watched-folder tables read by IsContactFolderSelected, so call it before that
    ''' function. Under On Error Resume Next, a failing registry read or Outlook call skips that
    ''' statement and the loop goes on.
    ''' </summary>
    Public Sub GetContactFoldersSelected()
        On Error Resume Next

        Dim iLoop As Integer

        Dim strEntryID As String
        Dim strStoreID As String
        Dim strValue As String

        If gDevelopper Then
            objFLog.Addlog("GetContactFoldersSelected(): read from registry")
        End If

        ' When the first folder pair does not resolve, the add-in falls back to watching every
        ' folder of the single store held in gstrPersPSTStoreID.
        If isFolderConfigured() = True Then
            AllFoldersSelected = False
            NbFoldersSelected = 0

            ' Registry slots are numbered 1 to 16 and read in order; the first slot with both IDs
            ' empty ends the list, so slots after such a gap are never read.
            For iLoop = 1 To 16
                strEntryID = APIWin32.GetKeyValue(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup\drvout00folder", "entryId" & Format(iLoop, ""))
                strStoreID = APIWin32.GetKeyValue(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup\drvout00folder", "storeId" & Format(iLoop, ""))
                strValue = APIWin32.GetKeyValue(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup\drvout00folder", "selectId" & Format(iLoop, ""))

                If Len(strEntryID) = 0 And Len(strStoreID) = 0 Then
                    Exit For

                End If

                If gDevelopper Then
                    objFLog.Addlog("  i=" & iLoop)
                    objFLog.Addlog("    EntryId=" & strEntryID)
                    objFLog.Addlog("    StoreId=" & strStoreID)
                    objFLog.Addlog("    Select =" & strValue)
                End If

                ' Entries are stored compacted from index 1. For example, slot 1 selected, slot 2
                ' with selectId "0" and slot 3 selected give entries 1 and 2 and NbFoldersSelected
                ' = 2. A missing selectId counts as selected.
                If Len(strValue) = 0 Then
                    '=> support older version of the dll
                    NbFoldersSelected = NbFoldersSelected + 1 'listIdx
                    EntryIDSelected(NbFoldersSelected) = strEntryID
                    StoreIDSelected(NbFoldersSelected) = strStoreID

                ElseIf strValue <> "0" Then
                    'Received value 
                    NbFoldersSelected = NbFoldersSelected + 1 'listIdx
                    EntryIDSelected(NbFoldersSelected) = strEntryID
                    StoreIDSelected(NbFoldersSelected) = strStoreID

                End If
            Next

        Else
            If gDevelopper Then
                objFLog.Addlog("  all folders selected")
            End If

            AllFoldersSelected = True
            ' -1 marks all-folders mode for readers of the count. The PST count key is then
            ' rewritten with the namespace's top-level folder count.
            NbFoldersSelected = -1

            'update key to force driver calling code to reconfigure popup
            APIWin32.UpdateKey(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "InitPSTnumber", gNameSpace.Folders.Count)


        End If
    End Sub

    ''' <summary>
    ''' Read in the registry the max number of the pst file that can be created by the OutlookAddin. Don't go over 100 (outlook limitation)
    ''' </summary>
    ''' <param name="PSTcount">Number of pst files that would be created by the addin according to the outlook profiles</param>
    ''' <returns>The new value of pst files (can be changed by the registry)</returns>
    ''' <remarks></remarks>
    Public Function LimitPstNumber(ByVal PSTcount As Integer) As Integer
        ' Caps first at 100, then at the LimitPST registry value when that value is non-blank and
        ' smaller. Example: 120 becomes 100, and with LimitPST "50" it becomes 50. Val reads a
        ' non-numeric value as 0, so such a value caps any positive count at 0.
        Const LimitMaxPST = 100
        Dim strLimit As String

        'set a limit for the maximum pst number: 100
        If PSTcount > LimitMaxPST Then
            If gDevelopper Then objFLog.Addlog(" Limit of max pst files reached: " & LimitMaxPST)
            PSTcount = LimitMaxPST
        End If

        'read a limit in the registry
        strLimit = APIWin32.GetKeyValue(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "LimitPST")
        If Len(Trim(strLimit)) <> 0 Then
            If PSTcount > Val(strLimit) Then
                If gDevelopper Then objFLog.Addlog(" Limit number of pst files to " & strLimit)
                PSTcount = Val(strLimit)
            End If
        End If

        'return the new value
        Return PSTcount
    End Function

    ''' <summary>
    ''' In all-folders mode only the store is checked. Otherwise it scans the 1-based tables filled
    ''' by GetContactFoldersSelected and stops at the first empty entry ID. Any exception is logged
    ''' and gives False.
    ''' </summary>
    Public Function IsContactFolderSelected(ByVal Folder As Microsoft.Office.Interop.Outlook.MAPIFolder) As Boolean
        Dim iLen As Integer
        Dim iLoop As Integer
        Dim iStart As Integer
        Dim bFound As Boolean

        bFound = False

        Try
            If gDevelopper Then
                objFLog.Addlog("  IsContactFolderSelected() " & Folder.FolderPath)
            End If

            If AllFoldersSelected Then
                If Folder.StoreID = gstrPersPSTStoreID Then
                    bFound = True
                    If gDevelopper Then
                        objFLog.Addlog("  --> true (AllFoldersSelected)")
                    End If
                Else
                    If gDevelopper Then
                        objFLog.Addlog("  --> false (AllFoldersSelected)")
                    End If
                End If

            Else
                For iLoop = 1 To 16
                    If Len(EntryIDSelected(iLoop)) = 0 Then
                        Return bFound

                    Else
                        If Folder.EntryID = EntryIDSelected(iLoop) Then
                            ' A matching entry whose stored StoreID is empty ends the search with
                            ' False, even when a later slot would match.
                            If Len(StoreIDSelected(iLoop)) = 0 Then
                                Return bFound

                            Else
                                iLen = Len(Folder.StoreID)
                                ' Compares only as many characters as the folder's StoreID has, so
                                ' a stored StoreID that starts with the folder's one also matches.
                                ' For example, folder "AB12" against stored "AB12FF" compares
                                ' "AB12" with "AB12" and returns True.
                                bFound = (StrComp(Left(Folder.StoreID, iLen), Left(StoreIDSelected(iLoop), iLen)) = 0)

                                If bFound Then
                                    If gDevelopper Then
                                        objFLog.Addlog("  --> true (FoldersConfigured)")
                                    End If
                                    'Used for Pim passport management
                                    Return bFound

                                End If
                            End If
                        End If
                    End If
                Next

                If gDevelopper Then
                    objFLog.Addlog("  --> false (FoldersConfigured)")
                End If
            End If
        Catch ex As Exception
            If gDevelopper Then
                objFLog.Addlog(" =====> Error(IsContactFolderSelected). in " & ex.Message & " - error " & Err.Number & " : " & Err.Description)
            End If
        End Try

        Return bFound
    End Function


    ''' <summary>
    ''' Shows a balloon only when both a namespace and an Assistant exist; otherwise nothing
    ''' happens. The first checkbox is read after Show returns, and when it is ticked
    ''' DisableAddinMsg = 1 is stored in the popup key.
    ''' </summary>
    Public Sub ShowMessage(ByVal Message As String, ByVal CheckBoxMsg As String)
        If gNameSpace IsNot Nothing AndAlso gNameSpace.Application.Assistant IsNot Nothing Then
            Dim oBalloon As Balloon = gNameSpace.Application.Assistant.NewBalloon
            oBalloon.Animation = MsoAnimationType.msoAnimationGetAttentionMajor
            ' The short name is wrapped in balloon formatting codes that are opened before it and
            ' closed after it.
            oBalloon.Heading = "{cf 4}{ul}" & strPIMphonyShortName & "{ul 0}"
            oBalloon.Text = Message
            oBalloon.Icon = MsoIconType.msoIconTip

            oBalloon.Checkboxes(1).Text = CheckBoxMsg
            oBalloon.Show()
            If oBalloon.Checkboxes(1).Checked Then
                APIWin32.UpdateKey(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "DisableAddinMsg", 1)
            End If
        End If
    End Sub

    Public Sub ShowSimpleMessage(ByVal Message As String)
        ' gNameSpace must already be set before this is called; only the Assistant is checked for
        ' Nothing.
        If gNameSpace.Application.Assistant IsNot Nothing Then
            Dim oBalloon As Balloon = gNameSpace.Application.Assistant.NewBalloon
            oBalloon.Animation = MsoAnimationType.msoAnimationGetAttentionMajor
            oBalloon.Heading = "{cf 4}{ul}" & strPIMphonyShortName & "{ul 0}"
            oBalloon.Text = Message
            oBalloon.Icon = MsoIconType.msoIconTip
            oBalloon.Show()
        End If
    End Sub

#End Region

End Module
