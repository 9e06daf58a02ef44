' Gates the add-in on a licence held by a native library and keeps the check state in a per-user
' registry key named after PROGRAM_ID. LicCheck creates or reads three values there: the last
' check time, a pass/fail status string and the last countdown time. It then asks the library to
' initialise and validate the licence, and shows the library's countdown dialog at most once per
' calendar day. Lkcheck and Henkyaku wrap the dialog and the licence return for menu callbacks,
' and both report a failure or an exception with the same message box.
Option Strict On
Imports Microsoft.Win32
Module MTimeCheck


    '-------------------------------------------------------
    ' ■BDE_API宣言
    '-------------------------------------------------------
    Private Declare Function sShowCountDownDialog Lib "btm64si.dll" (ByVal szProgramID As String, ByVal sMode As String) As Boolean
    ''' <summary>
    ''' Declare without a charset modifier marshals these strings as ANSI, and each entry reports
    ''' success as a Boolean.
    ''' </summary>
    Private Declare Function swRegularLicenseCheck2 Lib "btm64si.dll" (ByVal szProgramID As String) As Boolean
    ''' <summary>
    ''' LicCheck passes a trial flag of "0", a slash-separated target list and "30" as the use-day
    ''' argument.
    ''' </summary>
    Private Declare Function sEnviromentInitialize Lib "btm64si.dll" (ByVal szProgramID As String, ByVal szTrialOnly As String, ByVal szTarget As String, ByVal szUseDay As String) As Boolean
    ' Returns this program's licence. The first commit does not name this entry, so its name here is assumed.
    Private Declare Function sReturnLicense Lib "btm64si.dll" (ByVal szProgramID As String) As Boolean

    ''' <summary>
    ''' Serves both as the registry subkey name and as the identifier handed to every library call.
    ''' </summary>
    Public Const PROGRAM_ID As String = "BTKIT0010100SWCK2010"
    ''' <summary>
    ''' Used as the fallback when a registry date value is absent, and as the countdown date for a
    ''' newly created key, so the first check after creation shows the dialog unless the clock is
    ''' set before it.
    ''' </summary>
    Public ReadOnly DefautDate As Date = CDate("2010/03/01")
    '-------------------------------------------------------------------------------
    ' 機能      : ライセンスチェック関数
    ' 返り値    : TRUE / FALSE
    '-------------------------------------------------------------------------------
    Public Function LicCheck(ByVal isBootSequence As Boolean) As Boolean
        ' Returns True only when both library checks pass and either no countdown is due or the
        ' countdown dialog succeeds; every other path, including an exception, returns False.
        ' Finally stamps value "01" on every path where the key exists, so it always holds the
        ' latest attempt.
        Try

            Dim readDate As String
            ' Opened writable because later steps update the status and timestamps in place.
            Dim regActKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\CKIT\" & GarroVik.MTimeCheck.PROGRAM_ID, True)
            Dim regExist As Boolean = (regActKey IsNot Nothing)

            ' A missing key is created with the status already set to the pass string and both
            ' timestamps at now, and the countdown date falls back to DefautDate.
            If regExist = False Then
                regActKey = Registry.CurrentUser.CreateSubKey("Software\CKIT\" & GarroVik.MTimeCheck.PROGRAM_ID)
                ' Dates use a fixed yyyy/MM/dd HH:mm:ss pattern so CDate can parse them back;
                ' sub-second precision is dropped.
                regActKey.SetValue("01", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                regActKey.SetValue("02", "Collection Kit")
                regActKey.SetValue("03", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                readDate = CStr(GarroVik.MTimeCheck.DefautDate)
            Else
                Dim status As String
                Dim lastCheckDate As String
                Dim continuous As String
                lastCheckDate = CStr(regActKey.GetValue("01", GarroVik.MTimeCheck.DefautDate))
                status = CStr(regActKey.GetValue("02", "Colection Kit"))
                continuous = CStr(regActKey.GetValue("03", GarroVik.MTimeCheck.DefautDate))
                Dim lastCheck As Date = CDate(lastCheckDate)
                ' The current time goes through the same format so both sides carry whole seconds.
                Dim nowTick As TimeSpan = CDate(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")) - lastCheck
                readDate = continuous

                ' At startup, if the previous attempt ended with the fail string 0 to 30 seconds
                ' ago, the check is refused without calling the library; e.g. a failure stamped
                ' 12:00:00 and a reload at 12:00:20 gives 20 s and returns False, while 12:00:40
                ' retries. The pass and fail strings differ only in spelling, so both must stay
                ' exact.
                If isBootSequence AndAlso status = "Colection Kit" AndAlso nowTick.TotalSeconds >= 0.0 And nowTick.TotalSeconds <= 30.0 Then
                    LicCheck = False
                    Exit Function
                End If
            End If

            ' Either library failure writes the fail string, which arms the startup refusal above
            ' for the next 30 seconds.
            If Not GarroVik.MTimeCheck.sEnviromentInitialize(GarroVik.MTimeCheck.PROGRAM_ID, "0", "SW2020/SW2021/SW2022", "30") Then
                regActKey.SetValue("02", "Colection Kit")
                LicCheck = False
                Exit Function
            End If

            If Not GarroVik.MTimeCheck.swRegularLicenseCheck2(GarroVik.MTimeCheck.PROGRAM_ID) Then
                regActKey.SetValue("02", "Colection Kit")
                LicCheck = False
                Exit Function
            End If
            ' CreateDirectory does nothing if the folder already exists, so running this on every
            ' successful check is harmless.
            My.Computer.FileSystem.CreateDirectory("c:\Pririmex_SWUtility")

            regActKey.SetValue("02", "Collection Kit")

            ' Value "03" is refreshed only when the dialog is due, which limits the dialog to once
            ' per calendar day.
            If NeedShowCountDown(CDate(readDate)) = False Then
                LicCheck = True
                Exit Function
            End If

            regActKey.SetValue("03", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))

            ' The dialog's result becomes the check result, so a False there fails the check even
            ' after both library checks passed.
            LicCheck = GarroVik.MTimeCheck.sShowCountDownDialog(GarroVik.MTimeCheck.PROGRAM_ID, "0")
        Catch ex As Exception
            ' regActKey is scoped to the Try block, so the key is reopened here and again in
            ' Finally.
            Dim regErrKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\CKIT\" & GarroVik.MTimeCheck.PROGRAM_ID, True)
            If regErrKey IsNot Nothing Then
                regErrKey.SetValue("02", "Colection Kit")
            End If
            LicCheck = False
        Finally
            Dim subRegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\CKIT\" & GarroVik.MTimeCheck.PROGRAM_ID, True)
            If subRegKey IsNot Nothing Then
                subRegKey.SetValue("01", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
            End If
        End Try
    End Function

    '-------------------------------------------------------------------------------
    ' 機能      : 残期間表示
    '-------------------------------------------------------------------------------
    Public Sub Lkcheck()
        Try
            ' True from the dialog ends quietly; False or an exception falls through to the
            ' message below.
            If GarroVik.MTimeCheck.sShowCountDownDialog(GarroVik.MTimeCheck.PROGRAM_ID, "0") Then
                Exit Sub
            End If
        Catch ex As Exception
            ' The library can't be reached, which the user is told below.
        End Try
        MsgBox("ライセンスの取得ができないため実行できません。", vbExclamation, "ＣＡＤ便利ツール")
    End Sub

    '-------------------------------------------------------------------------------
    ' 機能      : ライセンス返却
    '-------------------------------------------------------------------------------
    Public Sub Henkyaku()
        Try
            ' Only a True return is reported as a successful return; otherwise the same failure
            ' message as Lkcheck is shown.
            If GarroVik.MTimeCheck.sReturnLicense(GarroVik.MTimeCheck.PROGRAM_ID) Then
                MsgBox("ライセンスを返却しました。", vbInformation, "ＣＡＤ便利ツール")
                Exit Sub
            End If
        Catch ex As Exception
            ' The library can't be reached, which the user is told below.
        End Try
        MsgBox("ライセンスの取得ができないため実行できません。", vbExclamation, "ＣＡＤ便利ツール")
    End Sub

    Private Function NeedShowCountDown(ByVal lastCheckdate As Date) As Boolean
        ' Subtracts the stored date's midnight from now, so Days counts calendar-day boundaries
        ' crossed. A stored 23:50 yesterday with now at 00:05 gives 1 day and shows the dialog,
        ' any time earlier today gives 0, and a future date gives a negative count and no dialog.
        Dim dif As Integer = (CDate(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")) - lastCheckdate.Date).Days
        Return (dif > 0)
    End Function
End Module
