' Stand-in for the Outlook object model (Microsoft.Office.Interop.Outlook). There is no Outlook and
' no COM here: stores, folders and contacts are held in memory and filled by the host example. It
' gives the members the add-in calls, and the few the host uses to act as a user (Folders.Add and
' Remove, Items.Add, ContactItem.Save and Delete), which raise the events Outlook raises.
' Ids are plain text: a store's StoreID is its name, a folder's EntryID is its FolderPath
' (\\Store\Folder\Subfolder), a contact's EntryID is its folder's EntryID, "#" and its number in
' that folder (\\Store\Contacts#2).
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlDefaultFolders
        olFolderInbox = 6
        olFolderContacts = 10
    End Enum

    Public Enum OlItemType
        olMailItem = 0
        olContactItem = 2
    End Enum

    Public Enum OlObjectClass
        olNamespace = 1
        olFolder = 2
        olContact = 40
    End Enum

    ''' <summary>Outlook runs once: every New Application attaches to the running one's session.</summary>
    Public Class Application
        Private Shared Running As Application
        Private ReadOnly mSession As [NameSpace]

        Public Event Quit()

        Public Sub New()
            If Running Is Nothing Then
                Running = Me
                mSession = New [NameSpace](Me)
            Else
                mSession = Running.mSession
            End If
        End Sub

        ''' <summary>The running Outlook, as GetObject finds it; Nothing before one starts.</summary>
        Public Shared ReadOnly Property RunningApplication As Application
            Get
                Return Running
            End Get
        End Property

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return mSession
            End Get
        End Property

        Public Function GetNamespace(ByVal Type As String) As [NameSpace]
            Return mSession
        End Function

        Public ReadOnly Property Assistant As Microsoft.Office.Core.Assistant
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>The user closes Outlook.</summary>
        Public Sub Close()
            RaiseEvent Quit()
        End Sub
    End Class

    Public Class [NameSpace]
        Public ReadOnly Application As Application
        Public ReadOnly [Class] As OlObjectClass = OlObjectClass.olNamespace
        ''' <summary>The root folder of each store; the first store is the default one.</summary>
        Public ReadOnly Folders As Folders

        Friend Sub New(ByVal Application As Application)
            Me.Application = Application
            Folders = New Folders(Me)
        End Sub

        ''' <summary>The default store's first top-level folder of that kind, or Nothing.</summary>
        Public Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As MAPIFolder
            Dim wanted As OlItemType = If(FolderType = OlDefaultFolders.olFolderContacts, OlItemType.olContactItem, OlItemType.olMailItem)
            If Folders.Count = 0 Then Return Nothing
            Return Folders(1).Folders.List.Find(Function(f) f.DefaultItemType = wanted)
        End Function

        Public Function GetFolderFromID(ByVal EntryIDFolder As String, Optional ByVal EntryIDStore As Object = Nothing) As MAPIFolder
            Dim found As MAPIFolder = Find(Folders, EntryIDFolder)
            If found Is Nothing OrElse (EntryIDStore IsNot Nothing AndAlso found.StoreID <> CStr(EntryIDStore)) Then
                Throw New ArgumentException("The folder " & EntryIDFolder & " could not be found.")
            End If
            Return found
        End Function

        Public Function GetItemFromID(ByVal EntryIDItem As String) As Object
            Dim cut As Integer = EntryIDItem.LastIndexOf("#")
            Dim found As ContactItem = Nothing
            If cut > 0 Then found = GetFolderFromID(EntryIDItem.Substring(0, cut)).Items.List.Find(Function(c) c.EntryID = EntryIDItem)
            If found Is Nothing Then Throw New ArgumentException("The item " & EntryIDItem & " could not be found.")
            Return found
        End Function

        Private Function Find(ByVal Folders As Folders, ByVal EntryID As String) As MAPIFolder
            For Each folder As MAPIFolder In Folders.List
                If folder.EntryID = EntryID Then Return folder
                Dim inside As MAPIFolder = Find(folder.Folders, EntryID)
                If inside IsNot Nothing Then Return inside
            Next
            Return Nothing
        End Function
    End Class

    Public Class MAPIFolder
        ''' <summary>The parent folder, or the NameSpace for a store's root.</summary>
        Public ReadOnly Parent As Object
        Public ReadOnly [Class] As OlObjectClass = OlObjectClass.olFolder
        Public ReadOnly DefaultItemType As OlItemType
        Public ReadOnly FolderPath As String
        Public ReadOnly EntryID As String
        Public ReadOnly StoreID As String
        Public ReadOnly Folders As Folders
        Public ReadOnly Items As Items
        ''' <summary>How many contacts this folder has numbered.</summary>
        Friend Numbered As Integer

        Friend Sub New(ByVal Name As String, ByVal Parent As Object, ByVal DefaultItemType As OlItemType)
            Me.Parent = Parent
            Me.DefaultItemType = DefaultItemType
            If TypeOf Parent Is MAPIFolder Then
                FolderPath = Parent.FolderPath & "\" & Name
                StoreID = Parent.StoreID
            Else
                FolderPath = "\\" & Name
                StoreID = Name
            End If
            EntryID = FolderPath
            Folders = New Folders(Me)
            Items = New Items(Me, New List(Of ContactItem))
        End Sub
    End Class

    Public Class Folders
        Private ReadOnly mParent As Object
        Friend ReadOnly List As New List(Of MAPIFolder)

        Public Event FolderAdd(ByVal Folder As MAPIFolder)
        Public Event FolderChange(ByVal Folder As MAPIFolder)
        Public Event FolderRemove()

        Friend Sub New(ByVal Parent As Object)
            mParent = Parent
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As MAPIFolder
            Get
                Return List(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Adds a folder of that kind; in the session's Folders, a store of that name. A
        ''' folder added under a store's root changes that root, in the session's Folders.</summary>
        Public Function Add(ByVal Name As String, Optional ByVal Type As OlDefaultFolders = OlDefaultFolders.olFolderInbox) As MAPIFolder
            Dim folder As New MAPIFolder(Name, mParent, If(Type = OlDefaultFolders.olFolderContacts, OlItemType.olContactItem, OlItemType.olMailItem))
            List.Add(folder)
            RaiseEvent FolderAdd(folder)
            Dim session As [NameSpace] = If(TypeOf mParent Is MAPIFolder, TryCast(mParent.Parent, [NameSpace]), Nothing)
            If session IsNot Nothing Then session.Folders.Changed(mParent)
            Return folder
        End Function

        ''' <summary>Removes the folder; in the session's Folders, closes that store.</summary>
        Public Sub Remove(ByVal Index As Integer)
            List.RemoveAt(Index - 1)
            RaiseEvent FolderRemove()
        End Sub

        Friend Sub Changed(ByVal Folder As MAPIFolder)
            RaiseEvent FolderChange(Folder)
        End Sub
    End Class

    Public Class Items
        Private ReadOnly mFolder As MAPIFolder
        Friend ReadOnly List As List(Of ContactItem)

        Public Event ItemAdd(ByVal Item As Object)
        Public Event ItemChange(ByVal Item As Object)
        Public Event ItemRemove()

        Friend Sub New(ByVal Folder As MAPIFolder, ByVal List As List(Of ContactItem))
            mFolder = Folder
            Me.List = List
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                Return List(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>A new contact of this folder, stored by its Save.</summary>
        Public Function Add() As Object
            Return New ContactItem(mFolder)
        End Function

        ''' <summary>The items whose property is later than the time, for a filter such as
        ''' "[LastModificationTime] > '12/31/2026 23:59'".</summary>
        Public Function Restrict(ByVal Filter As String) As Items
            Dim m As Match = Regex.Match(Filter, "^\[(\w+)\]\s*>\s*'([^']*)'$")
            If Not m.Success Then Throw New ArgumentException("Cannot parse condition. Error at """ & Filter & """.")
            Dim limit As Date = Date.ParseExact(m.Groups(2).Value, "MM/dd/yyyy HH:mm", Globalization.CultureInfo.InvariantCulture)
            Return New Items(mFolder, List.FindAll(Function(c) CDate(CallByName(c, m.Groups(1).Value, CallType.Get)) > limit))
        End Function

        Friend Sub Saved(ByVal Item As ContactItem)
            If List.Contains(Item) Then
                RaiseEvent ItemChange(Item)
            Else
                List.Add(Item)
                RaiseEvent ItemAdd(Item)
            End If
        End Sub

        Friend Sub Deleted(ByVal Item As ContactItem)
            List.Remove(Item)
            RaiseEvent ItemRemove()
        End Sub
    End Class

    Public Class ContactItem
        Public ReadOnly [Class] As OlObjectClass = OlObjectClass.olContact
        Public ReadOnly Parent As MAPIFolder
        Public EntryID As String
        Public LastModificationTime As Date
        Public FullName, LastNameAndFirstName, LastName, FileAs As String
        Public AssistantTelephoneNumber, BusinessFaxNumber, BusinessTelephoneNumber, Business2TelephoneNumber,
            CallbackTelephoneNumber, CarTelephoneNumber, CompanyMainTelephoneNumber, HomeFaxNumber,
            HomeTelephoneNumber, Home2TelephoneNumber, ISDNNumber, MobileTelephoneNumber, OtherTelephoneNumber,
            OtherFaxNumber, PagerNumber, PrimaryTelephoneNumber, RadioTelephoneNumber, TelexNumber,
            TTYTDDTelephoneNumber As String

        Friend Sub New(ByVal Parent As MAPIFolder)
            Me.Parent = Parent
        End Sub

        ''' <summary>Stores the contact: ItemAdd the first time, ItemChange after that.</summary>
        Public Sub Save()
            If EntryID Is Nothing Then
                Parent.Numbered += 1
                EntryID = Parent.EntryID & "#" & Parent.Numbered
            End If
            Parent.Items.Saved(Me)
        End Sub

        Public Sub Delete()
            Parent.Items.Deleted(Me)
        End Sub
    End Class

End Namespace

''' <summary>
''' Stand-in for Visual Basic's GetObject, which needs COM to reach a running program: it finds the
''' running stand-in Outlook. Being a module of the global namespace, it is found before
''' Microsoft.VisualBasic's.
''' </summary>
Public Module RunningObjects
    Public Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal [Class] As String = Nothing) As Object
        If [Class] = "Outlook.Application" AndAlso Microsoft.Office.Interop.Outlook.Application.RunningApplication IsNot Nothing Then
            Return Microsoft.Office.Interop.Outlook.Application.RunningApplication
        End If
        Throw New Exception("Cannot create ActiveX component.")
    End Function
End Module
