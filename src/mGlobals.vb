Imports System
Imports Microsoft.Office.Tools

Module mGlobals

    'Registry
    Public Const CfgPath As String = "\Wizards"

    'Registry
    Public Const A4902RegistryKey = "Software\Lormevan\4902\Popup"
    Public Const DevelopperKey As String = "Developper"
    Public Const ChangeNumberKey As String = "ChangeNumber"
    Public Const ApproxSearchKey As String = "Approximation"
    Public Const LastModifKey As String = "LastModification"
    Public Const lblNewAction As String = "No Name"

    Public Const UseCacheKey As String = "UseCache"
    Public Const ChangeValue As String = "ConfigChanged"
    Public Const PSTnumber As String = "InitPSTnumber"
    Public Const EnablePopupKey As String = "EnablePopup"

    Public Const PhoneConfigKey As String = "Software\Lormevan\4902\AOCPhone\Settings"
    Public Const LimitPST As String = "LimitPST"
    Public Const DisableAddinMsg As String = "DisableAddinMsg"
    Public Const KEY_NO_EMAIL_ADDRESS_ACCESS As String = "NoEmailAddressAccess"


    Public Const SECRETNUMBER = "***"
    Public Const INTERNALSECRETNUMBER = "****"

    Public Const CALLSTART As String = "START="
    Public Const DURATION As String = "DURATION="
    Public Const DIALABLENUMBER As String = "DIALABLE="
    Public Const SEARCHNUMBER As String = "SEARCH="
    Public Const CALLTYPE As String = "TYPE="
    Public Const OUTGOING As String = "outgoing"
    Public Const INCOMING As String = "incoming"
    Public Const CALLORIGIN As String = "ORIGIN="
    Public Const EXTERNAL As String = "EXT"
    Public Const INTERNAL As String = "INT"
    Public Const LOCALNUMBER As String = "LOCALNUMBER="
    Public Const PhoneNumber As String = "PHONENUMBER="
    Public Const SEPARATOR As String = ";"

    'Registry roots, as APIWin32 takes them
    Public Const HKEY_CURRENT_USER As Long = -2147483647
    Public Const HKEY_LOCAL_MACHINE As Long = -2147483646

    ''' <summary>
    ''' One store known to TStoreID: its Index in the table and its Outlook StoreID.
    ''' </summary>
    Public Structure PstFile
        Public Index As String
        Public StoreID As String
    End Structure

    'Shared state of the add-in
    Public gDevelopper As Boolean
    Public gNameSpace As Microsoft.Office.Interop.Outlook.NameSpace
    Public cnODBC As New System.Data.Odbc.OdbcConnection
    Public mvarRecord As DataSet
    Public gRecords As DataSet
    Public gDataCache As DataCache
    Public gFirstTime As Boolean
    Public strPIMphonyCompleteName As String
    Public strPIMphonyShortName As String
    Public AllFoldersSelected As Boolean
    Public NbFoldersSelected As Integer
    Public EntryIDSelected(16) As String
    Public StoreIDSelected(16) As String
    Public gPstFiles(100) As PstFile
    Public ContactFoldersNb As Integer

    ''' <summary>
    ''' The add-in's per-user data folder, created when missing, without a trailing separator.
    ''' </summary>
    Public Function DataPath() As String
        DataPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OutlookAddin")
        System.IO.Directory.CreateDirectory(DataPath)
    End Function

    ''' <summary>
    ''' The folder of the add-in's DLL, where the template connect2013.etf lies.
    ''' </summary>
    Public Function AppPath() As String
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    ''' <summary>
    ''' Grants Everyone full control of the file. Where the platform refuses, the error is logged
    ''' and the caller goes on.
    ''' </summary>
    Public Sub SetFileEveryoneAccess(ByVal FilePath As String)
        Try
            Dim Security As System.Security.AccessControl.FileSecurity = System.IO.File.GetAccessControl(FilePath)
            Security.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing), System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.AccessControlType.Allow))
            System.IO.File.SetAccessControl(FilePath, Security)
        Catch ex As Exception
            If gDevelopper Then objFLog.Addlog(" =====> Error(SetFileEveryoneAccess). Error: " & ex.Message)
        End Try
    End Sub

    Public Function GetFieldValue(data As String, Field As String) As String
        ' extract value for a field from a string having format
        ' 'Field1= value1; Field2= value2; ...;
        ' e.g. get value for Field2 found with the string 'Field2='
        Dim position As Integer
        Dim endpos As Integer
        Dim value As String

        ' The first occurrence wins and is a plain substring match. A field name must not appear
        ' earlier inside another field's name or value. Example: "START=12;DURATION=30;" with
        ' "DURATION=" gives "30".
        position = InStr(data, Field)           ' search field in data
        If (position = 0) Then
            value = ""           ' field not found
        Else
            position = position + Len(Field)    ' first char of value
            endpos = InStr(position, data, SEPARATOR)  ' last char of value
            If (endpos = 0) Then
                endpos = Len(data) + 1           ' separator not found
            End If

            value = Mid$(data, position, endpos - position)	' return value
        End If

        GetFieldValue = value
    End Function

    ''' <summary>
    ''' Wraps #, [, ? and * in brackets so they match literally in pattern syntax that treats them as
    ''' wildcards, as VB Like does. Example: "12#3" becomes "12[#]3".
    ''' </summary>
    Public Function sTradSqlStr(sNumber As String) As String
        Dim iPos As Integer
        Dim a As String
        Dim s As String = ""

        On Error Resume Next

        For iPos = 1 To Len(sNumber)
            a = Mid$(sNumber, iPos, 1)
            If a = "#" Then
                s &= "[#]"
            ElseIf a = "[" Then
                s &= "[[]"
            ElseIf a = "?" Then
                s &= "[?]"
            ElseIf a = "*" Then
                s &= "[*]"
            Else
                s &= a
            End If
        Next iPos

        Return s

    End Function

    Public Sub SelectCtrlText(frm As System.Windows.Forms.Form)

        ' Other active control types are left untouched.
        If TypeOf frm.ActiveControl Is System.Windows.Forms.TextBox Then
            With CType(frm.ActiveControl, System.Windows.Forms.TextBox)
                .SelectionStart = 0
                .SelectionLength = Len(.Text)
            End With
        End If

    End Sub


End Module
