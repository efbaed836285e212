Imports System.Data.Odbc
Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' Runs the add-in's start, the host example, as a user does, with a home of its own: its own
''' registry (HKCU and HKLM), ~/.odbc.ini, data folder and log files (Developper=2, Install Path
''' set to the home).
''' </summary>
Public Class HostRun
    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "pimtest-" & Guid.NewGuid.ToString("N"))
    ''' <summary>The host's file, beside the tests, and its locale (LC_ALL) when set.</summary>
    Public Program As String = "OutlookHost.exe"
    Public Locale As String

    Public Const Mailbox As String =
        "store | Personal Folders" & vbLf &
        "folder | \\Personal Folders\Inbox | mail" & vbLf &
        "folder | \\Personal Folders\Contacts | contacts" & vbLf &
        "folder | \\Personal Folders\Contacts\Family | contacts" & vbLf &
        "contact | \\Personal Folders\Contacts | FullName=Anne Martin | LastNameAndFirstName=Martin, Anne | LastName=Martin | BusinessTelephoneNumber=+33 (1) 23-45 | MobileTelephoneNumber=06 12" & vbLf &
        "contact | \\Personal Folders\Contacts | FullName=Paul Durand | LastName=Durand | HomeTelephoneNumber=01.98 | PagerNumber=none" & vbLf &
        "contact | \\Personal Folders\Contacts\Family | FileAs=Reception | CompanyMainTelephoneNumber=0800" & vbLf &
        "store | Archives" & vbLf &
        "folder | \\Archives\Contacts | contacts" & vbLf &
        "contact | \\Archives\Contacts | FullName=Louis Petit | LastName=Petit | CarTelephoneNumber=555" & vbLf

    ''' <summary>The registry values of each test: the add-in enabled, logging to files in the home.</summary>
    Public ReadOnly Property Settings As String
        Get
            Return "Windows Registry Editor Version 5.00" & vbLf &
                "[HKEY_CURRENT_USER\Software\Lormevan\4902\Popup]" & vbLf &
                """PIMdriver""=""C:\\Lormevan\\drvout00.dll""" & vbLf &
                """Developper""=""2""" & vbLf &
                "[HKEY_CURRENT_USER\Software\Lormevan\4902\Popup\drvout00folder]" & vbLf &
                """ConfigChanged""=""0""" & vbLf &
                "[HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Lormevan\4902\Install]" & vbLf &
                """Path""=""" & Home & "/""" & vbLf
        End Get
    End Property

    Public ReadOnly Property DataFolder As String
        Get
            Return Path.Combine(Home, ".local/share/OutlookAddin")
        End Get
    End Property

    Public Sub New()
        Directory.CreateDirectory(Home)
    End Sub

    ''' <summary>
    ''' Starts the host and waits until the log shows the marker once more.
    ''' </summary>
    Public Function Start(ByVal mailboxText As String, ByVal regText As String, ByVal marker As String) As Process
        File.WriteAllText(Path.Combine(Home, "mailbox.txt"), mailboxText)
        File.WriteAllText(Path.Combine(Home, "settings.reg"), regText)
        Dim markersBefore As Integer = Count(marker)
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Program) & """ mailbox.txt settings.reg")
        info.WorkingDirectory = Home
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.EnvironmentVariables("HOME") = Home
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Home, "machine")
        info.EnvironmentVariables("ODBCINI") = Path.Combine(Home, ".odbc.ini")
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        If Locale IsNot Nothing Then info.EnvironmentVariables("LC_ALL") = Locale
        Start = Process.Start(info)
        Dim limit As Date = Now.AddSeconds(60)
        Do While Count(marker) = markersBefore
            If Start.HasExited OrElse Now > limit Then Throw New TimeoutException("no """ & marker & """ in the log: " & ReadLog("PIMP_log.log"))
            Threading.Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>
    ''' Types the lines into the host, then "quit", and waits for its end: its exit code, which is
    ''' not 0 when it had to be killed.
    ''' </summary>
    Public Function Finish(ByVal host As Process, ByVal ParamArray lines As String()) As Integer
        For Each line As String In lines
            host.StandardInput.WriteLine(line)
        Next
        host.StandardInput.WriteLine("quit")
        If Not host.WaitForExit(60000) Then host.Kill()
        host.WaitForExit()
        Finish = host.ExitCode
        host.Dispose()
    End Function

    Public Sub Run(ByVal mailboxText As String, ByVal regText As String, ByVal marker As String, ByVal ParamArray lines As String())
        Finish(Start(mailboxText, regText, marker), lines)
    End Sub

    ''' <summary>The display's windows, as xwininfo lists them.</summary>
    Public Shared Function Windows() As String
        Dim xwininfo As Process = Process.Start(New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Return xwininfo.StandardOutput.ReadToEnd
    End Function

    Public Function ReadLog(ByVal name As String) As String
        Dim file As String = Path.Combine(Home, name)
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    Private Function Count(ByVal marker As String) As Integer
        Return Split(ReadLog("PIMP_log.log"), marker).Length - 1
    End Function

    ''' <summary>A value of HKEY_CURRENT_USER\Software\Lormevan\4902\Popup (or of a subkey), Nothing when missing.</summary>
    Public Function Reg(ByVal name As String, Optional ByVal subkey As String = "") As String
        Dim file As String = Path.Combine(Home, ".mono/registry/CurrentUser/software/lormevan/4902/popup", subkey.ToLower, "values.xml")
        If Not IO.File.Exists(file) Then Return Nothing
        Return XDocument.Load(file).Root.Elements("value").Where(Function(v) v.Attribute("name").Value = name).Select(Function(v) v.Value).FirstOrDefault
    End Function

    ''' <summary>The rows of a query on connec00.mdb, each as its values joined by "|".</summary>
    Public Function Rows(ByVal query As String) As List(Of String)
        Rows = New List(Of String)
        Using connection As New OdbcConnection("Driver=SQLite3;Database=" & Path.Combine(DataFolder, "connec00.mdb"))
            connection.Open()
            Using reader As OdbcDataReader = New OdbcCommand(query, connection).ExecuteReader
                Do While reader.Read
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    Rows.Add(String.Join("|", values))
                Loop
            End Using
        End Using
    End Function

    Public Function Cache() As List(Of String)
        Return Rows("SELECT PhoneNumber, EntryID, StoreID, Name FROM TCache ORDER BY rowid")
    End Function
End Class
