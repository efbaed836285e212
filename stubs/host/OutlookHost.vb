' Stand-in for Outlook as the add-in's host, and the add-in's start. It does what Outlook and the
' VSTO runtime do for the add-in and no more:  mono OutlookHost.exe MAILBOX [REGFILE]
' imports REGFILE ("Windows Registry Editor Version 5.00": keys, string and dword values) into the
' registry, loads the mailbox, constructs OutlookAddIn and runs its startup on a Windows Forms
' message loop. Each line of standard input is then done as an Outlook user does it, raising
' Outlook's events, until a line "quit" or the end of input: Outlook quits, the add-in shuts down.
' Mailbox and input lines, whose parts are separated by "|":
'   store | NAME                                a store; the first one is the default store
'   folder | \\STORE\PATH | contacts            a folder of contacts ("mail" for one of mail)
'   contact | \\STORE\PATH | Field=Value | ...   a contact in that folder
'   change | ENTRYID | Field=Value | ...         a change to a contact
'   remove | ENTRYID                             a contact deleted
'   close | NAME                                 a store closed
' Contacts loaded from the mailbox were last modified on 01/01/2000 00:00, those of the input at
' that moment, unless a LastModificationTime=MM/dd/yyyy HH:mm field says otherwise.
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Microsoft.Win32

Module OutlookHost

    ''' <summary>Set once the user quits: the message loop ends at its next idle moment, even
    ''' when the add-in's own DoEvents or a message box took the first request to end.</summary>
    Private Quitting As Boolean

    Private Class HostServices
        Implements IServiceProvider

        Private ReadOnly App As Outlook.Application

        Public Sub New(ByVal App As Outlook.Application)
            Me.App = App
        End Sub

        Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
            Return If(serviceType Is GetType(Outlook.Application), App, Nothing)
        End Function
    End Class

    <STAThread>
    Sub Main(ByVal args As String())
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: mono OutlookHost.exe MAILBOX [REGFILE]")
            Environment.Exit(2)
        End If
        If args.Length > 1 Then ImportRegistry(args(1))
        Dim app As New Outlook.Application
        For Each line As String In File.ReadAllLines(args(0))
            If line.Trim.Length > 0 AndAlso Not line.StartsWith("#") Then Act(app, line, #1/1/2000#)
        Next

        Dim ui As New WindowsFormsSynchronizationContext
        Dim addin As Microsoft.VisualStudio.Tools.Applications.Runtime.IEntryPoint =
            New PIMOutlookAddin.OutlookAddIn(New Microsoft.Office.Tools.Outlook.Factory, New HostServices(app))
        addin.Initialize()
        addin.InitializeDataBindings()
        addin.FinishInitialization()
        Dim input As New Thread(Sub() ReadInput(app, ui))
        input.IsBackground = True
        input.Start()
        AddHandler Application.Idle, Sub(sender, e) If Quitting Then Application.ExitThread()
        Application.Run()
        addin.OnShutdown()
    End Sub

    Private Sub ReadInput(ByVal app As Outlook.Application, ByVal ui As SynchronizationContext)
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing AndAlso line.Trim <> "quit"
            Dim current As String = line
            ui.Send(Sub(state) Act(app, current, Now), Nothing)
            line = Console.ReadLine()
        Loop
        ui.Send(Sub(state)
                    Quitting = True
                    app.Close()
                End Sub, Nothing)
    End Sub

    Private Sub Act(ByVal app As Outlook.Application, ByVal line As String, ByVal modified As Date)
        Dim parts As String() = line.Split("|"c).Select(Function(part) part.Trim).ToArray
        Try
            Select Case parts(0)
                Case "store"
                    app.Session.Folders.Add(parts(1))
                Case "folder"
                    Dim cut As Integer = parts(1).LastIndexOf("\")
                    app.Session.GetFolderFromID(parts(1).Substring(0, cut)).Folders.Add(parts(1).Substring(cut + 1),
                        If(parts(2) = "contacts", Outlook.OlDefaultFolders.olFolderContacts, Outlook.OlDefaultFolders.olFolderInbox))
                Case "contact"
                    Save(app.Session.GetFolderFromID(parts(1)).Items.Add(), parts, modified)
                Case "change"
                    Save(app.Session.GetItemFromID(parts(1)), parts, modified)
                Case "remove"
                    app.Session.GetItemFromID(parts(1)).Delete()
                Case "close"
                    Dim stores As Outlook.Folders = app.Session.Folders
                    For i As Integer = stores.Count To 1 Step -1
                        If stores(i).StoreID = parts(1) Then stores.Remove(i)
                    Next
                Case Else
                    Throw New ArgumentException("unknown line")
            End Select
        Catch ex As Exception
            Console.Error.WriteLine("OutlookHost: " & line & ": " & ex.Message)
        End Try
    End Sub

    Private Sub Save(ByVal contact As Outlook.ContactItem, ByVal parts As String(), ByVal modified As Date)
        contact.LastModificationTime = modified
        For Each field As String In parts.Skip(2)
            Dim cut As Integer = field.IndexOf("=")
            CallByName(contact, field.Substring(0, cut), CallType.Let, field.Substring(cut + 1))
        Next
        contact.Save()
    End Sub

    Private Sub ImportRegistry(ByVal regFile As String)
        Dim key As RegistryKey = Nothing
        For Each line As String In File.ReadAllLines(regFile).Select(Function(text) text.Trim)
            Dim value As Match = Regex.Match(line, "^""((?:[^""\\]|\\.)*)""=(?:""((?:[^""\\]|\\.)*)""|dword:([0-9a-fA-F]{8}))$")
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                If key IsNot Nothing Then key.Close()
                Dim path As String = line.Substring(1, line.Length - 2)
                Dim cut As Integer = path.IndexOf("\")
                Select Case path.Substring(0, cut)
                    Case "HKEY_CURRENT_USER" : key = Registry.CurrentUser.CreateSubKey(path.Substring(cut + 1))
                    Case "HKEY_LOCAL_MACHINE" : key = Registry.LocalMachine.CreateSubKey(path.Substring(cut + 1))
                    Case Else : Throw New ArgumentException("unknown registry root in " & line)
                End Select
            ElseIf value.Success AndAlso value.Groups(3).Success Then
                key.SetValue(Unescape(value.Groups(1).Value), Convert.ToInt32(value.Groups(3).Value, 16), RegistryValueKind.DWord)
            ElseIf value.Success Then
                key.SetValue(Unescape(value.Groups(1).Value), Unescape(value.Groups(2).Value))
            End If
        Next
        If key IsNot Nothing Then key.Close()
    End Sub

    Private Function Unescape(ByVal text As String) As String
        Return Regex.Replace(text, "\\(.)", "$1")
    End Function

End Module
