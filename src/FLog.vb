' Keeps a diagnostic log. Every message goes to a fixed file in the install directory, and a
' per-user registry setting also sends it either to a rotated file or to a list box on this form.
' The constructor must call GetParameters before InitLog, because InitLog relies on the DevFile
' and gDevelopper flags that GetParameters sets.
Imports System.IO

Public Class FLog

    Dim mvarTime As Date
    ''' <summary>
    ''' True sends messages to the rotated file named in fileLog; False sends them to the list box.
    ''' </summary>
    Dim DevFile As Boolean
    Dim fileLog As String

    Private Sub GetParameters()
        Dim mstrDeveloper As String

        ' A value of 1 selects list-box logging and 2 selects file logging; any other value leaves
        ' gDevelopper and DevFile unchanged.
        mstrDeveloper = GetKeyValue(HKEY_CURRENT_USER, "Software\Lormevan\4902\Popup", "Developper")
        If mstrDeveloper = "1" Then
            gDevelopper = True
            DevFile = False
            Me.Show()

        ElseIf mstrDeveloper = "2" Then
            gDevelopper = True
            DevFile = True
            Return
        End If

    End Sub

    Public Sub Addlog(ByVal s As String)
        Try
            ' Every message reaches the fixed install-directory log first, whatever the mode.
            funDeveloperLog(s)
            If DevFile = True Then

                Dim fic As IO.StreamWriter
                fic = File.AppendText(fileLog)
                fic.WriteLine(Now & ": " & s)
                fic.Flush()
                fic.Close()
                fic = Nothing

            Else
                LLog.Items.Add(Now & ": " & s)
                LLog.SelectedIndex = LLog.Items.Count - 1
                Me.Show()
                ' Restoring the window and briefly setting TopMost brings the form to the front
                ' without leaving it above other windows.
                MyBase.WindowState = FormWindowState.Normal
                MyBase.TopMost = True
                MyBase.TopMost = False
            End If
        Catch ex As Exception
            ' Failures such as a locked log file are shown to the user, not thrown to the caller.
            MessageBox.Show(ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub

    Public Sub funDeveloperLog(ByVal s As String)
        Dim Path As String
        ' The registry path is joined without a separator, so it must end with one.
        Path = Trim(GetKeyValue(HKEY_LOCAL_MACHINE, "SOFTWARE\Lormevan\4902\Install", "Path"))

        Dim fic As IO.StreamWriter
        fic = File.AppendText(Path & "PIMP_log.log")
        fic.WriteLine(Now & ": " & s)
        fic.Flush()
        fic.Close()
        fic = Nothing
    End Sub

    Public Sub AddSimpleLog(ByVal s As String)
        Dim pos As Integer

        ' Unlike Addlog, this writes no timestamp and has no error handling, so exceptions reach
        ' the caller.
        If DevFile = True Then
            File.AppendAllText(fileLog, s & Environment.NewLine)
        Else
            pos = LLog.Items.Add(s)
            LLog.SelectedIndex = pos
        End If
    End Sub


    Public Sub InitLog()
        Try
            If gDevelopper = True Then
                If DevFile = True Then

                    Dim Path As String
                    Path = Trim(GetKeyValue(HKEY_LOCAL_MACHINE, "SOFTWARE\Lormevan\4902\Install", "Path"))

                    fileLog = Path & "addin.log"
                    Dim secondfile As String = Path & "addin_o.log"

                    ' Keeps one previous run: the old backup is deleted, the current file is
                    ' copied over it, and then the current file is emptied.
                    If System.IO.File.Exists(secondfile) Then System.IO.File.Delete(secondfile)
                    If System.IO.File.Exists(fileLog) Then
                        Dim info As New System.IO.FileInfo(fileLog)
                        info.CopyTo(secondfile, True)

                        System.IO.File.WriteAllText(fileLog, "")
                    End If

                Else
                    LLog.Items.Clear()
                End If
            End If
            mvarTime = Now
        Catch mErr As Exception
            MessageBox.Show("Error - Flog - New = " & mErr.Message)
        End Try

    End Sub

    Private Sub CloseLog()
        If gDevelopper = True Then
            If DevFile = True Then
                Me.Close()
            End If
        End If
    End Sub

    Private Sub FLog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        MyBase.Text = "PIMDriver Log"

    End Sub

    Private Sub FLog_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' The list fills the form within fixed margins; for example, a 300 by 200 form gives a 280
        ' by 165 list at (2, 3).
        LLog.Size = New System.Drawing.Size(Me.Width - 20, Me.Height - 35)
        LLog.Location = New System.Drawing.Point(2, 3)
    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        GetParameters()
        InitLog()

    End Sub

    Private Sub FLog_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        CloseLog()
    End Sub
End Class
