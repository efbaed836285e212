' Holds language constants, works out the font character set for the user's chosen language and
' fills "%n" placeholders in strings. ReadLanguageChoice supplies a list of
' "index,path,resource,charset" entries separated by semicolons. SplitLanguageChoice turns that
' list into tLanguageInfo, indexed by language number, and sets bLanguageInfo. GetChartset parses
' the list on first use and then looks up the user's lang value in it. InitFontChartSet caches
' that result in mFontChartset, and SetFontChartset passes each of a form's controls to
' SetFontCharsetToControl.
Imports System
Imports System.Windows.Forms
Imports System.Drawing

Module localize
    Private Const MODULE_NAME = "localize."

    Public Const PHONECONFIG_KEY = "\4902\AOCPhone"
    Private Const PHONE_PARAM_SUBKEY = "Settings"

    Public Const LANG_VALUE = "lang"

    Public Const HELPNAME = "\aochelp.chm"
    Public Const HELPNAME_PDF = "\aochelp.pdf"

    Public Const Section = "Settings"
    Public Const ProviderSection = "Provider"

    Public Const DIALRESDLL = "\dialRes.dll"
    Public Const PHONERESDLL = "\PhoneRes.dll"
    Public Const DRVRESDLL = "\drvRes.dll"
    Public Const POPUPRESDLL = "\PopupRes.dll"
    Public Const AOCWIZRESDLL = "\WizInt.dll"

    Public Const ENGLISH = "us"
    Public Const FRENCH = "fr"
    Public Const SPANISH = "sp"
    Public Const GERMAN = "ger"
    Public Const HUNGARIAN = "hun"
    Public Const POLISH = "plk"
    Public Const CZECH = "csy"
    Public Const DUTCH = "nl"
    Public Const ITALIAN = "it"

    ''' <summary>
    ''' These values match the first field of the language list entries; I_MAXLANG is the highest of
    ''' them.
    ''' </summary>
    Public Const I_ENGLISH = 0
    Public Const I_FRENCH = 1
    Public Const I_GERMAN = 2
    Public Const I_SPANISH = 3
    Public Const I_HUNGARIAN = 4
    Public Const I_POLISH = 5
    Public Const I_CZECH = 6
    Public Const I_DUTCH = 7
    Public Const I_ITALIAN = 8

    Public Const I_MAXLANG = 8

    Private mFontChartset As Integer
    Public bLanguageInfo As Boolean

    ''' <summary>
    ''' One parsed language entry: sPath holds the second field (a language code in the default
    ''' list), lRessource the third and lCharset the fourth.
    ''' </summary>
    Public Structure udtLanguageInfo
        Dim sPath As String
        Dim lRessource As Long
        Dim lCharset As Long
    End Structure

    Public tLanguageInfo() As udtLanguageInfo

    ''' <summary>
    ''' Returns 0 when the lang value is outside the table's range, when its slot has no path, or on
    ''' any error. Example with the default list: lang "4" gives 238, lang "6" hits the empty slot
    ''' left by the missing index 6 and gives 0, and an absent value reads as 0 through Val.
    ''' </summary>
    Private Function GetChartset() As Integer
        On Error GoTo ErrorHandler

        Dim strLang As String
        Dim lLangNo As Long
        Dim lCharset As Integer
        Dim strSection As String
        Dim strValue As String

        strSection = "Software\Lormevan" & PHONECONFIG_KEY & "\" & PHONE_PARAM_SUBKEY
        strValue = Trim(APIWin32.GetKeyValue(HKEY_CURRENT_USER, strSection, LANG_VALUE))
        lLangNo = Val(strValue)

        lCharset = 0

        If bLanguageInfo = False Then
            ' The table is parsed once per session; later calls reuse tLanguageInfo.
            SplitLanguageChoice(ReadLanguageChoice())
        End If

        If lLangNo >= LBound(tLanguageInfo) And lLangNo <= UBound(tLanguageInfo) Then
            If Len(tLanguageInfo(lLangNo).sPath) <> 0 Then
                lCharset = tLanguageInfo(lLangNo).lCharset
            End If
        End If

ExitProc:
        GetChartset = lCharset
        Exit Function

ErrorHandler:
        LogError("localize.GetChartset")
        lCharset = 0
        Resume ExitProc

    End Function

    Public Sub InitFontChartSet()
        mFontChartset = GetChartset
    End Sub

    ''' <summary>
    ''' Visits only the form's direct child controls, so controls inside containers are not reached
    ''' by this loop; errors are ignored.
    ''' </summary>
    Public Function SetFontChartset(ByVal frm As Form)
        On Error Resume Next

        '- Set fong charset to form and all controls
        Dim ctl As Control
        Dim pict As pictureBox
        Dim txt As TextBox
        Dim llbl As Label
        Dim ncom As ComboBox
        Dim nlis As ListBox
        Dim nchk As CheckBox
        Dim cmd As Button
        Dim frd As RadioButton
        Dim tabs As TabControl
        Dim tpg As TabPage
        Dim dgrid As DataGridView
        Dim ucTree As UserControl
        Dim rch As RichTextBox
        Dim lvw As ListView
        Dim tvw As TreeView
        Dim cdlg As CommonDialog
        Dim uc As UserControl


        For Each ctl In frm.Controls
            SetFontCharsetToControl(ctl)

        Next

    End Function

    Public Sub SetFontCharsetToControl(ByVal ctl As Control)
        On Error Resume Next

        Dim originalFont As System.Drawing.Font
        originalFont = ctl.Font

        ctl.Font = originalFont

    End Sub

    ''' <summary>
    ''' Replaces "%n" with the argument at position n, counted from 0. For example,
    ''' ReplaceHolders("Dial %0 from %1", "12", "34") gives "Dial 12 from 34". Indexes run from
    ''' highest to lowest so that "%1" is not replaced inside "%10" or "%12" before those are
    ''' handled.
    ''' </summary>
    Public Function ReplaceHolders(ByVal sString As String, ByVal ParamArray avReplace() As String) As String
        Dim iLoop As Integer
        Dim bFound As Boolean
        Dim iPos As Integer
        Dim sHolder As String

        For iLoop = UBound(avReplace) To LBound(avReplace) Step -1
            bFound = False
            iPos = 1
            Do While Not bFound
                sHolder = "%" & iLoop
                ' After a replacement the search resumes at the same position, so every occurrence
                ' is replaced. Text inserted for a higher index that contains a lower placeholder
                ' is replaced in turn.
                iPos = InStr(iPos, sString, sHolder)
                If iPos <> 0 Then
                    sString = Left$(sString, iPos - 1) & avReplace(iLoop - LBound(avReplace)) & Mid$(sString, iPos + Len(sHolder))
                Else
                    bFound = True
                End If
            Loop
        Next iLoop
        ReplaceHolders = sString

    End Function

    ''' <summary>
    ''' Works in two passes: the first finds the highest index to size tLanguageInfo, and the second
    ''' fills entries that have exactly four comma-separated fields. Example: " 4,hun,5904,238"
    ''' fills slot 4 with path "hun", resource 5904 and charset 238, after Trim removes the leading
    ''' space. A repeated index overwrites the earlier entry, and an entry without a path is zeroed
    ''' and logged. Always returns 0.
    ''' </summary>
    Public Function SplitLanguageChoice(ByVal strChoice As String) As Long
        On Error GoTo ErrorHandler

        Dim iLang As Long
        Dim iLangMax As Long
        Dim asLanguages() As String
        Dim avParam() As String

        iLangMax = 0
        asLanguages = Split(strChoice, ";")

        For iLang = LBound(asLanguages) To UBound(asLanguages)
            avParam = Split(asLanguages(iLang), ",")
            If Trim(avParam(0)) > iLangMax Then
                iLangMax = Trim(avParam(0))
            End If
        Next

        ReDim tLanguageInfo(iLangMax)
        ' Set before the table is filled, so GetChartset does not reparse even when the second
        ' pass stops on an error.
        bLanguageInfo = True

        For iLang = LBound(asLanguages) To UBound(asLanguages)
            avParam = Split(asLanguages(iLang), ",")
            If LBound(avParam) = 0 And UBound(avParam) = 3 Then
                iLangMax = Trim$(avParam(0))
                With tLanguageInfo(iLangMax)
                    .sPath = Trim$(avParam(1))
                    If Len(.sPath) = 0 Then
                        LogError("localize.SplitLanguageChoice", , "Wrong language string (no path): >" & asLanguages(iLang) & "<")
                        .lRessource = 0
                        .lCharset = 0
                    Else
                        .lRessource = Trim$(avParam(2))
                        If .lRessource = 0 Then
                            LogError("localize.SplitLanguageChoice", , "Wrong language string (ressource = null): >" & asLanguages(iLang) & "<")
                        End If
                        .lCharset = Trim$(avParam(3))
                    End If
                End With
            Else
                LogError("localize.SplitLanguageChoice", , "Wrong language string (incorrect param number): >" & asLanguages(iLang) & "<")
            End If
        Next
ExitProc:
        SplitLanguageChoice = 0
        Exit Function

ErrorHandler:
        LogError("localize.SplitLanguageChoice")
        Resume ExitProc


    End Function

    ''' <summary>
    ''' Reads the machine-wide LanguageChoice value; a blank value or a read error yields the
    ''' built-in list, which has no entry for index 6.
    ''' </summary>
    Public Function ReadLanguageChoice() As String
        On Error GoTo ErrorHandler

        Dim strChoice As String
        Dim hKeyApp As Long
        Dim hKeySection As Long
        Dim strSection As String
        Dim strValue As String
        Dim strReplace As String

        strSection = "Software\Lormevan\4902\Install"
        strValue = Trim(APIWin32.GetKeyValue(HKEY_LOCAL_MACHINE, strSection, "LanguageChoice"))

        If Len(strValue) = 0 Then
            strValue = "0,us,5900,0; 1,fr,5901,0; 2,ger,5902,0; 3,sp,5903,0; 4,hun,5904,238; 5,plk,5905,238; 7,nl,5907,0; 8,it,5909,0"
        End If

        ReadLanguageChoice = strValue

ExitProc:
        Exit Function

ErrorHandler:
        LogError("localize.ReadLanguageChoice")
        ReadLanguageChoice = "0,us,5900,0; 1,fr,5901,0; 2,ger,5902,0; 3,sp,5903,0; 4,hun,5904,238; 5,plk,5905,238; 7,nl,5907,0; 8,it,5909,0"
        Resume ExitProc
    End Function
End Module
