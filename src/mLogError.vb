' Appends one tab-separated line per reported error to a per-user log file in the Documents
' folder. Each line combines the current VB Err state, the last Win32 error decoded to text, and
' context supplied by the caller. LogError builds the line and, on first use, caches the file name
' in sLogErrorFileName from GetMyDocumentPath and GetUserName. DecodeAPIErrors turns the Win32
' code into a message. Option Compare Binary makes string comparisons in this file case-sensitive.
Option Compare Binary

Imports System
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic
Imports Microsoft.Office.Tools
Imports Microsoft.Office.Interop
Imports System.ComponentModel
Imports System.Security.Principal


Module mLogError

    Private Const MODULE_NAME = "mLogError."

    ' Warning: Very important
    ' Log errors only on fixed drives and avoid troubles related to network paths
    ' and CD/DVD! If network access is down the application experiences long time out
    ' periods which effectively looks like freshing to the user.
    Private Const LOGERROR_PATH = ""        '=> log errors on \Documents and Settings\[UserName]\LocalSettings\Application Data\OutlookAddin
    Private Const LOGERROR_NAME = "error_"
    Private Const LOGERROR_EXT = ".log"

    Private Const DEBUGSTRING_SEPARATOR = " # "
    Private Const LOGERROR_SEPARATOR = vbTab
    ''' <summary>
    ''' Written in place of any empty field so that every line keeps five columns.
    ''' </summary>
    Private Const LOGERROR_EMPTY = "-"

    Private Const MAX_PATH As Integer = 260

    Private sLogErrorFileName As String

    Private bOutputDebugString As Boolean

    ''' <summary>
    ''' The columns are time, location, ParamString, VB error and API error. The location reads
    ''' "Err: &lt;source or addin&gt;[.&lt;Caption&gt;] - &lt;ProcName&gt;[ line &lt;n&gt;]".
    ''' FormObject is accessed late-bound and must expose Caption. Any failure while writing is
    ''' swallowed.
    ''' </summary>
    Public Sub LogError(ProcName As String, Optional FormObject As Object = Nothing, Optional ParamString As String = "", Optional sErrDateTime As String = "")
        Dim FFile As Integer
        Dim lAPIerror As Long
        Dim lLine As Long
        Dim lVBerror As Long
        Dim sAPIerror As String
        Dim sVBerror As String
        Dim sLocation As String
        Dim sErrSource As String

        ' Err is copied first, before any later call can reset it.
        sVBerror = Err.Description
        lAPIerror = Err.LastDllError
        lVBerror = Err.Number
        sErrSource = Err.Source
        lLine = Erl

        Try

            If Len(sErrDateTime) = 0 Then
                sErrDateTime = Format(Now(), "dd/MM/yyyy HH:mm:ss")
            End If

            If lVBerror Then
                ' Example: Err.Number 53 gives "<description> - 53 (0x35)".
                sVBerror = sVBerror & " - " & lVBerror & " (0x" & Hex$(lVBerror) & ")"
            Else
                sVBerror = LOGERROR_EMPTY
            End If

            If lAPIerror Then
                sAPIerror = DecodeAPIErrors(lAPIerror) & " - " & lAPIerror & " (0x" & Hex$(lAPIerror) & ")"
            Else
                sAPIerror = LOGERROR_EMPTY
            End If

            sLocation = "Err: "

            If Len(sErrSource) Then
                sLocation = sLocation & sErrSource
            Else
                sLocation = sLocation & "addin"
            End If

            If (FormObject IsNot Nothing) Then
                sLocation = sLocation & "." & FormObject.Caption
            End If

            sLocation = sLocation & " - " & ProcName

            If lLine Then
                sLocation = sLocation & " line " & lLine
            End If

            If Len(sLocation) = 0 Then
                sLocation = LOGERROR_EMPTY
            End If

            If Len(ParamString) = 0 Then
                ParamString = LOGERROR_EMPTY
            End If

            FFile = FreeFile()

            If Len(sLogErrorFileName) = 0 Then
                sLogErrorFileName = GetMyDocumentPath() & "\" & LOGERROR_NAME & Replace(GetUserName(), "\", "_") & LOGERROR_EXT
            End If

            FileOpen(FFile, sLogErrorFileName, OpenMode.Append)
            PrintLine(FFile, sErrDateTime & LOGERROR_SEPARATOR & sLocation & LOGERROR_SEPARATOR & ParamString & LOGERROR_SEPARATOR & sVBerror & LOGERROR_SEPARATOR & sAPIerror)

            FileClose(FFile)

        Catch ex As Exception
            ' The file is closed even when the write failed. A close that fails too is ignored.
            Try
                FileClose(FFile)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Returns the system message for the code, "Unknown Error." when that message is empty, or an
    ''' empty string when building it throws, for example for a code outside Integer range.
    ''' </summary>
    Public Function DecodeAPIErrors(ByVal errorCode As Long) As String
        Dim output As String = String.Empty
        Dim errMsg As String = String.Empty

        Try
            errMsg = (New Win32Exception(CInt(errorCode))).Message

            If errMsg IsNot String.Empty Then
                output = errMsg
            Else
                output = "Unknown Error."
            End If

        Catch
            'do nothing
        End Try
        Return output
    End Function

    Private Function GetMyDocumentPath() As String
        Dim sTemp As String = String.Empty
        Try
            sTemp = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)

            ' When the path has no null character, InStr returns 0 and Left$ is given -1, which
            ' throws. The Catch then leaves sTemp as the full folder path, and that path is
            ' returned.
            sTemp = Left$(sTemp, InStr(1, sTemp, vbNullChar) - 1)
            GetMyDocumentPath = sTemp

        Catch ex As Exception

        End Try
        Return sTemp
    End Function

    ''' <summary>
    ''' Returns an empty string when the identity cannot be read, which gives a log file named
    ''' "error_.log".
    ''' </summary>
    Private Function GetUserName() As String
        Dim sUserName As String = String.Empty

        Try
            sUserName = WindowsIdentity.GetCurrent.Name

        Catch ex As Exception

        End Try

        Return sUserName
    End Function

End Module
