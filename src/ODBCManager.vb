''' <summary>
''' Reads and writes the user data source through the ODBC installer API, file "odbc.ini". On
''' Windows that is the registry key Software\ODBC\ODBC.INI\&lt;dsn&gt;, its Engines\Jet subkey
''' and its entry under "ODBC Data Sources". The String functions return String.Empty on success,
''' else the error text.
''' </summary>
Module ODBCManager
    ''' <summary>
    ''' Every read and write passes this file name to the installer functions, so each section name
    ''' below is either a data source name or "ODBC Data Sources".
    ''' </summary>
    Private Const ODBC_INI As String = "odbc.ini"
    ''' <summary>
    ''' Used both as the data source's Driver entry and as its value in the "ODBC Data Sources"
    ''' list, so the two stay the same.
    ''' </summary>
    Private Const ACCESS_DRIVER As String = "Microsoft Access Driver (*.mdb)"

    <DllImport("odbccp32.dll", CharSet:=CharSet.Ansi)>
    Private Function SQLWritePrivateProfileString(ByVal lpszSection As String, ByVal lpszEntry As String, ByVal lpszString As String, ByVal lpszFilename As String) As Boolean
    End Function

    <DllImport("odbccp32.dll", CharSet:=CharSet.Ansi)>
    Private Function SQLGetPrivateProfileString(ByVal lpszSection As String, ByVal lpszEntry As String, ByVal lpszDefault As String, ByVal RetBuffer As System.Text.StringBuilder, ByVal cbRetBuffer As Integer, ByVal lpszFilename As String) As Integer
    End Function

    <DllImport("odbccp32.dll", CharSet:=CharSet.Ansi)>
    Private Function SQLInstallerError(ByVal iError As Short, ByRef pfErrorCode As Integer, ByVal lpszErrorMsg As System.Text.StringBuilder, ByVal cbErrorMsgMax As Short, ByRef pcbErrorMsg As Short) As Short
    End Function

    ''' <summary>
    ''' True only when the Driver entry has text; a missing data source reads back as the empty
    ''' default and gives False.
    ''' </summary>
    Public Function CheckODBCDriverExist(ByVal DSN As String) As Boolean
        Return ReadEntry(DSN, "Driver").Length > 0
    End Function

    Public Function CheckODBCType(ByVal DSN As String) As String
        Return ReadEntry(DSN, "FIL")
    End Function

    Public Function CheckODBCDBQ(ByVal DSN As String) As String
        Return ReadEntry(DSN, "DBQ")
    End Function

    Public Function UpdateODBCDBQ(ByVal DSN As String, ByVal DBQ As String) As String
        Return WriteEntries(DSN, "DBQ", DBQ)
    End Function

    ''' <summary>
    ''' Writes the entries in this order and stops at the first failure, so entries written before
    ''' it stay in place.
    ''' </summary>
    Public Function CreateODBCDriver(ByVal DSN As String, ByVal DBQ As String, ByVal Type As String, ByVal UID As String, ByVal PWD As String) As String
        Return WriteEntries(DSN, "Driver", ACCESS_DRIVER, "DBQ", DBQ, "FIL", Type, "UID", UID, "PWD", PWD)
    End Function

    ''' <summary>
    ''' The section is nested under the data source, for example "Sales\Engines\Jet";
    ''' ImplicitCommitSync is written as an empty value.
    ''' </summary>
    Public Function CreateEngine(ByVal DSN As String) As String
        Return WriteEntries(DSN & "\Engines\Jet", "ImplicitCommitSync", "", "MaxBufferSize", "2048", "PageTimeout", "5", "Threads", "3", "UserCommitSync", "Yes")
    End Function

    Public Function CreateDataSourceRegistry(ByVal DSN As String) As String
        Return WriteEntries("ODBC Data Sources", DSN, ACCESS_DRIVER)
    End Function

    Private Function ReadEntry(ByVal Section As String, ByVal Entry As String) As String
        Dim Buffer As New System.Text.StringBuilder(1024)
        Try
            ' The empty default makes a missing section or entry return String.Empty. The returned
            ' count is ignored, and values longer than the buffer come back cut short.
            SQLGetPrivateProfileString(Section, Entry, "", Buffer, Buffer.Capacity, ODBC_INI)
        Catch ex As Exception
            ' The error is only logged, and only when gDevelopper is set; the caller then gets the
            ' buffer's contents, normally empty.
            If gDevelopper Then objFLog.Addlog(" =====> Error(ReadEntry). Error: " & ex.Message)
        End Try
        Return Buffer.ToString
    End Function

    ''' <summary>
    ''' Writes the entries, given as name and value pairs, into the section.
    ''' </summary>
    Private Function WriteEntries(ByVal Section As String, ByVal ParamArray Entries() As String) As String
        Try
            ' Entries alternate name and value, so CreateEngine's ten arguments give i = 0, 2, 4,
            ' 6, 8. An odd count makes Entries(i + 1) throw, and the Catch returns that as text.
            For i As Integer = 0 To Entries.Length - 1 Step 2
                If Not SQLWritePrivateProfileString(Section, Entries(i), Entries(i + 1), ODBC_INI) Then
                    Dim Message As New System.Text.StringBuilder(512)
                    ' Reads the first queued installer error record into a buffer of up to 512
                    ' characters; the code and length outputs are discarded.
                    SQLInstallerError(1, 0, Message, CShort(Message.Capacity), 0)
                    ' For example "Sales\Engines\Jet\Threads: " followed by the installer's
                    ' message.
                    Return Section & "\" & Entries(i) & ": " & Message.ToString
                End If
            Next
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Module
