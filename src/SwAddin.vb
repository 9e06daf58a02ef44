' Implements the SolidWorks add-in entry points and wires its menus, events and licence gate.
' RegisterFunction and UnregisterFunction run at COM registration to create or delete the registry
' keys through which SolidWorks finds and auto-loads the class. ConnectToSW keeps the SldWorks
' object and hooks application events and per-document handlers held in openDocs. It then rejects
' unsupported revisions, runs MTimeCheck.LicCheck, and adds menu items whose callbacks are the
' methods named by string in AddMenuItem3. DisconnectFromSW undoes the menu and event setup, using
' g_AddinMenuSW to know whether this add-in owns the licence menu items.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
<Guid("98ea8c8c-fced-4653-b6c8-4e2c8c3928f5")> _
<SwAddinAttribute(Description:="GarroVik description", Title:="GarroVik", LoadAtStartup:=True)> _
<ComVisible(True)> _
Partial Public Class SwAddin
    Implements SolidWorks.Interop.swpublished.SwAddin

#Region "Local Variables"
    Dim WithEvents iSwApp As SldWorks
    Dim iCmdMgr As ICommandManager
    Dim addinID As Integer

    ''' <summary>
    ''' Maps each open ModelDoc2 to its DocumentEventHandler, so a document is hooked once and can
    ''' be unhooked on disconnect; ConnectToSW creates it before any handler is attached.
    ''' </summary>
    Dim openDocs As Hashtable
    Dim SwEventPtr As SldWorks

#End Region

#Region "Tookbar/Popupmenu"

    Sub RemoveCommandMgr()
        iCmdMgr.RemoveCommandGroup(1)
    End Sub

#End Region

#Region "AddinInfo"

    Public ReadOnly Property SwApp() As SldWorks
        Get
            SwApp = iSwApp
        End Get
    End Property

    Public ReadOnly Property CmdMgr() As ICommandManager
        Get
            CmdMgr = iCmdMgr
        End Get
    End Property

#End Region

#Region "Attach/Detach Event Handlers"
    ' Each handler is made once, so that RemoveHandler is given the delegate that AddHandler was.
    Dim activeDocChangeHandler As DSldWorksEvents_ActiveDocChangeNotifyEventHandler = AddressOf SldWorks_ActiveDocChangeNotify
    Dim documentLoadHandler As DSldWorksEvents_DocumentLoadNotify2EventHandler = AddressOf SldWorks_DocumentLoadNotify2
    Dim fileNewHandler As DSldWorksEvents_FileNewNotify2EventHandler = AddressOf SldWorks_FileNewNotify2
    Dim activeModelDocChangeHandler As DSldWorksEvents_ActiveModelDocChangeNotifyEventHandler = AddressOf SldWorks_ActiveModelDocChangeNotify

    Sub AttachSWEvents()
        AddHandler iSwApp.ActiveDocChangeNotify, activeDocChangeHandler
        AddHandler iSwApp.DocumentLoadNotify2, documentLoadHandler
        AddHandler iSwApp.FileNewNotify2, fileNewHandler
        AddHandler iSwApp.ActiveModelDocChangeNotify, activeModelDocChangeHandler
    End Sub

    ''' <summary>
    ''' Must run against the same iSwApp as AttachSWEvents, since the stored delegates identify what
    ''' is removed.
    ''' </summary>
    Sub DetachSWEvents()
        RemoveHandler iSwApp.ActiveDocChangeNotify, activeDocChangeHandler
        RemoveHandler iSwApp.DocumentLoadNotify2, documentLoadHandler
        RemoveHandler iSwApp.FileNewNotify2, fileNewHandler
        RemoveHandler iSwApp.ActiveModelDocChangeNotify, activeModelDocChangeHandler
    End Sub

    ''' <summary>
    ''' Hooks the application first, then walks the open documents through GetFirstDocument/GetNext
    ''' and adds a handler for each one not yet in openDocs, so documents already open at load are
    ''' covered.
    ''' </summary>
    Sub AttachEventHandlers()
        AttachSWEvents()
        Dim swModDoc As ModelDoc2
        swModDoc = iSwApp.GetFirstDocument

        While Not swModDoc Is Nothing
            If Not openDocs.Contains(swModDoc) Then
                AttachModelDocEventHandler(swModDoc)
            End If

            swModDoc = swModDoc.GetNext
        End While

    End Sub

    Sub DetachEventHandlers()
        DetachSWEvents()

        'Clean up open documents
        Dim count As Integer
        ' key(count - 1) needs count > 0, so an empty table does nothing. Copying the keys to an
        ' array lets the loop continue even if entries leave openDocs while handlers detach, which
        ' would break a live enumeration of the Hashtable's keys.
        count = openDocs.Count
        If count > 0 Then
            Dim key(count - 1), nKey As Object
            openDocs.Keys.CopyTo(key, 0)
            Dim de As DocumentEventHandler
            For Each nKey In key
                de = CType(openDocs(nKey), DocumentEventHandler)
                de.DetachEventHandlers() 'Release SW event hooks
                de = Nothing
            Next
        End If
    End Sub

    Function AttachModelDocEventHandler(ByVal modDoc As ModelDoc2) As Boolean
        ' Returns False for Nothing; otherwise the membership test keeps each document to one
        ' handler.
        If modDoc Is Nothing Then
            Return False
        End If

        Dim docHandler As DocumentEventHandler = Nothing

        If Not openDocs.Contains(modDoc) Then
            ' The document type picks the handler class; the handler receives the application,
            ' this add-in and the document, attaches its own events, and is stored keyed by the
            ' document object.
            Select Case modDoc.GetType
                Case Is = swDocumentTypes_e.swDocPART
                    docHandler = New PartEventHandler
                Case Is = swDocumentTypes_e.swDocASSEMBLY
                    docHandler = New AssemblyEventHandler
                Case Is = swDocumentTypes_e.swDocDRAWING
                    docHandler = New DrawingEventHandler
            End Select
            docHandler.Init(iSwApp, Me, modDoc)
            docHandler.AttachEventHandlers()
            openDocs.Add(modDoc, docHandler)
        End If
    End Function

    Sub DetachModelEventHandler(ByVal modDoc As ModelDoc2)
        ' Dropping the entry lets a later load attach a fresh handler for the same document.
        openDocs.Remove(modDoc)
        modDoc = Nothing
    End Sub

#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' This handler and the two other empty ones are hooked so SolidWorks can call them; they do
    ''' nothing and return 0.
    ''' </summary>
    Function SldWorks_ActiveDocChangeNotify() As Integer
    End Function

    Function SldWorks_DocumentLoadNotify2(ByVal docTitle As String, ByVal docPath As String) As Integer
        Dim modDoc As ModelDoc2
        ' SolidWorks reports only a title and path, so the open documents are scanned for a
        ' matching title, and every unhooked match gets a handler.
        modDoc = iSwApp.GetFirstDocument

        While Not modDoc Is Nothing
            If modDoc.GetTitle = docTitle AndAlso Not openDocs.Contains(modDoc) Then
                AttachModelDocEventHandler(modDoc)
            End If

            modDoc = modDoc.GetNext
        End While
    End Function

    Function SldWorks_FileNewNotify2(ByVal newDoc As Object, ByVal doctype As Integer, ByVal templateName As String) As Integer
    End Function

    Function SldWorks_ActiveModelDocChangeNotify() As Integer
    End Function
#End Region

#Region "SolidWorks Registration"
    ''' <summary>
    ''' Runs when the assembly is registered for COM; t is the class being registered, and its GUID
    ''' names both keys.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal t As Type)

        Dim guid As String = t.GUID.ToString
        Dim keyname As String

        Dim attributes() As Object
        Dim addinattr As SwAddinAttribute = Nothing
        ' Title, Description and LoadAtStartup come from the SwAddinAttribute on this class;
        ' addinattr is used below without a Nothing test, so the attribute has to stay on the
        ' class.
        attributes = System.Attribute.GetCustomAttributes(GetType(SwAddin), GetType(SwAddinAttribute))

        If attributes.Length > 0 Then
            addinattr = CType(attributes(0), SwAddinAttribute)
        End If

        Dim hklm As RegistryKey = Registry.LocalMachine
        Dim hkcu As RegistryKey = Registry.CurrentUser

        ' The machine-wide Addins key lists the add-in in SolidWorks with a default value of 0
        ' plus its description and title.
        keyname = "SOFTWARE\SolidWorks\Addins\{" & guid & "}"
        Dim regKey As RegistryKey = hklm.CreateSubKey(keyname)

        regKey.SetValue(Nothing, 0)
        regKey.SetValue("Description", addinattr.Description)
        regKey.SetValue("Title", addinattr.Title)
        regKey.Close()


        ' The per-user AddInsStartup default value, written as a DWORD from LoadAtStartup, decides
        ' whether SolidWorks loads the add-in at startup.
        keyname = "Software\SolidWorks\AddInsStartup\{" & guid & "}"

        regKey = hkcu.CreateSubKey(keyname)
        regKey.SetValue(Nothing, addinattr.LoadAtStartup, RegistryValueKind.DWord)
        regKey.Close()


    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal t As Type)
        Dim guid As String = t.GUID.ToString
        Dim keyname As String

        Dim hklm As RegistryKey = Registry.LocalMachine
        Dim hkcu As RegistryKey = Registry.CurrentUser

        keyname = "SOFTWARE\SolidWorks\Addins\{" & guid & "}"
        ' DeleteSubKey with no second argument raises an exception when the key is absent, so
        ' unregistering twice fails at this first delete.
        hklm.DeleteSubKey(keyname)


        keyname = "Software\SolidWorks\AddInsStartup\{" & guid & "}"
        hkcu.DeleteSubKey(keyname)

    End Sub
#End Region

#Region "SolidWorks Add-in Callbacks"

    Public Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.ConnectToSW
        ' SolidWorks passes the application object and the cookie that identifies this add-in in
        ' later menu and callback calls. Returns True only after the revision and licence checks
        ' pass and the menus are added.
        Dim Index1 As Integer
        Dim Ver As String
        Dim Lic As Boolean
        Dim sMsgText As String
        Dim MenuCount As Integer
        Dim MenuItem As Object
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim regValue As String
        '//2010.02.25 保留中処理スルー
        Dim lastdate As DateTime = GarroVik.MTimeCheck.DefautDate
        iSwApp = CType(ThisSW, SldWorks)
        swApplication = CType(ThisSW, SldWorks)
        addinID = Cookie

        'ｱﾄﾞｲﾝ情報設定
        iSwApp.SetAddinCallbackInfo(0, Me, addinID)

        SwEventPtr = iSwApp
        ' openDocs must exist before AttachEventHandlers, which reads it while walking the
        ' documents.
        openDocs = New Hashtable
        AttachEventHandlers()

        '-------------------------------------------------------------------------------
        ' VERSION CHECK BEGIN
        ' 20240726 
        ' Add 2024
        '-------------------------------------------------------------------------------
        Ver = iSwApp.RevisionNumber
        ' Takes the first two characters of RevisionNumber as the major revision, e.g. "31.2.0"
        ' gives 31; only 30 to 32 pass.
        G_SWVER = Val(Left(Ver, 2))
        If G_SWVER < 30 Or G_SWVER > 32 Then
            Dim lastCheckDate As String
            ' Value "99" holds the time the unsupported-version message was last shown; when it is
            ' absent the default is now, which gives zero seconds and no suppression.
            Dim regActKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\CKIT\" & GarroVik.MTimeCheck.PROGRAM_ID, True)
            If regActKey IsNot Nothing Then
                lastCheckDate = CStr(regActKey.GetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")))
                lastdate = CDate(lastCheckDate)

                Dim nowTick As TimeSpan = CDate(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")) - lastdate

                ' A repeat load 0.5 to 30 seconds after the last message returns False without
                ' showing it again; e.g. a message stamped at 09:00:00 and a reload at 09:00:10
                ' gives 10 s and stays silent.
                If nowTick.TotalSeconds >= 0.5 And nowTick.TotalSeconds <= 30.0 Then
                    ConnectToSW = False
                    Exit Function
                End If
            End If

            sMsgText = "現在、使用中のツールはSolidWorks2024対応版です。" + vbCr + vbCr
            ' Revision 33 gets a message naming that release; every other unsupported revision
            ' gets the generic text.
            If G_SWVER = 33 Then
                sMsgText = sMsgText + "SolidWorks2025は、未対応バージョンのため、組込を中止します。"
            Else
                sMsgText = sMsgText + "未対応バージョンのため、組込を中止します。"
            End If
            MsgBox(sMsgText, vbExclamation, "ＣＡＤ便利ツール")

            ' The timestamp goes into the existing key when one was found, and otherwise the key
            ' is created, so the suppression above works on the next load.
            If regActKey IsNot Nothing Then
                regActKey.SetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
            Else
                regKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\CKIT\" + GarroVik.MTimeCheck.PROGRAM_ID)
                regKey.SetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
            End If
            ConnectToSW = False
            Exit Function
        End If
        '-------------------------------------------------------------------------------
        ' VERSION CHECK END
        '-------------------------------------------------------------------------------

        ' LICENSE CHECK BEGIN
        ' Add 2020
        '-------------------------------------------------------------------------------
        Lic = GarroVik.MTimeCheck.LicCheck(True)
        ' LicCheck(True) applies the 30-second startup refusal after a recent failure; on False,
        ' ConnectToSW returns before any menu is added.
        If Lic = False Then
            ConnectToSW = False
            Exit Function
        End If
        '-------------------------------------------------------------------------------
        ' LICENSE CHECK END
        '-------------------------------------------------------------------------------

        'ﾒﾆｭｰ設定
        ' ●●ツール
        '  ├リプレースボルト径チェック
        iSwApp.AddMenuItem3(swDocumentTypes_e.swDocASSEMBLY, addinID, "ボルト径ﾁｪｯｸ@ﾕｰﾃｨﾘﾃｨ", 0, "BoltCkType", "", "ボルト径ﾁｪｯｸ", "p")

        '-------------------------------------------------------------------------------
        ' START ADD コレクションキット
        '20081108コレクションキット追加し
        '-------------------------------------------------------------------------------
        regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\CKIT\" & GarroVik.MTimeCheck.PROGRAM_ID, True)
        ' Value "08" records a label and this DLL's path and is rewritten only when it differs.
        ' LicCheck has already created the key if it was missing, so regKey is not tested for
        ' Nothing.
        regValue = CStr(regKey.GetValue("08", ""))
        If regValue <> ("ボルト径チェック," & My.Application.Info.DirectoryPath & "\GarroVik.dll") Then
            regKey.SetValue("08", ("ボルト径チェック," & My.Application.Info.DirectoryPath & "\GarroVik.dll"))
        End If

        ' A value of 1 means this add-in adds, and later removes, the two licence menu items; it
        ' is cleared when they are provided elsewhere.
        g_AddinMenuSW = 1

        ' When the submenu already holds the licence-return item, the items are not added a second
        ' time.
        MenuCount = iSwApp.Frame.GetSubMenuCount(swDocumentTypes_e.swDocNONE, "ｺﾚｸｼｮﾝｷｯﾄ")
        If MenuCount > 0 Then
            MenuItem = iSwApp.Frame.GetSubMenus(swDocumentTypes_e.swDocNONE, "ｺﾚｸｼｮﾝｷｯﾄ")
            For Index1 = 0 To MenuCount - 1
                If MenuItem(Index1) = "ライセンス返却" Then
                    g_AddinMenuSW = 0   'メニューの重複登録を回避する。
                    Exit For
                End If
            Next Index1
        End If
        If g_AddinMenuSW = 1 Then
            ' Value "06" names a folder. The items are added when it is empty or when the named
            ' DLL is missing there (Dir returns an empty string for no match), and are left to
            ' that DLL when it is present.
            regValue = CStr(regKey.GetValue("06", ""))
            If regValue = "" Then
                iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLHenkyaku", "", "コレクションキットツール", "")
                iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "残期間表示@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLkcheck", "", "コレクションキットツール", "")
            ElseIf Dir(regValue & "\PririmexSWCKit.dll", vbNormal) = "" Then
                iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLHenkyaku", "", "コレクションキットツール", "")
                iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "残期間表示@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLkcheck", "", "コレクションキットツール", "")
            Else
                g_AddinMenuSW = 0   'メニューの重複登録を回避する。
            End If
        End If
        '-------------------------------------------------------------------------------
        ' END ADD コレクションキット
        '-------------------------------------------------------------------------------

        ConnectToSW = True

    End Function

    Public Function DisconnectFromSW() As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.DisconnectFromSW

        Dim regKey As Microsoft.Win32.RegistryKey
        Dim regValue As String

        'ﾒﾆｭｰ削除
        ' ●●ツール
        '  ├リプレースボルト径チェック
        iSwApp.RemoveMenu(swDocumentTypes_e.swDocASSEMBLY, "ボルト径ﾁｪｯｸ@ﾕｰﾃｨﾘﾃｨ", "")

        '-------------------------------------------------------------------------------
        ' START ADD コレクションキット
        '20081108コレクションキット追加し
        '-------------------------------------------------------------------------------
        If g_AddinMenuSW = 1 Then
            ' Repeats the connect-time test. If the named DLL now exists in the "06" folder, the
            ' flag is cleared and True is returned at once, before the licence items are removed
            ' and before DetachEventHandlers runs.
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\CKIT\" & GarroVik.MTimeCheck.PROGRAM_ID, True)
            regValue = CStr(regKey.GetValue("06", ""))
            If regValue <> "" Then
                If Dir(regValue & "\PririmexSWCKit.dll", vbNormal) <> "" Then
                    g_AddinMenuSW = 0   'スプリクトから支持があることを確認
                    DisconnectFromSW = True
                    Exit Function
                End If
            End If
            iSwApp.RemoveMenu(swDocumentTypes_e.swDocNONE, "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", "")
            iSwApp.RemoveMenu(swDocumentTypes_e.swDocNONE, "残期間表示@ｺﾚｸｼｮﾝｷｯﾄ", "")
        End If
        '-------------------------------------------------------------------------------
        ' END ADD コレクションキット
        '-------------------------------------------------------------------------------

        DetachEventHandlers()

        ' Dropping the reference and forcing a collection lets the runtime reclaim the COM wrapper
        ' for SolidWorks before the add-in unloads.
        iSwApp = Nothing

        GC.Collect()

        DisconnectFromSW = True

    End Function

#End Region

#Region "UI Callbacks"
    Sub BoltCkType()
        Dim swModelDoc As ModelDoc2

        Dim boltTypeForm As Form_BoltType
        Dim LicStatus As Boolean
        Dim msgResult As Object
        Dim longstatus As Long

        ' This is not a startup check, so the 30-second refusal does not apply, but the daily
        ' countdown dialog may still appear before the command runs.
        LicStatus = GarroVik.MTimeCheck.LicCheck(False)     ' 解除チェック
        If LicStatus = False Then
            MsgBox("ライセンスの取得ができないため実行できません。", vbExclamation, "ＣＡＤ便利ツール")
            Exit Sub
        End If

        swModelDoc = iSwApp.ActiveDoc
        ' The command works only on an assembly.
        If swModelDoc.GetType <> swDocumentTypes_e.swDocASSEMBLY Then
            MsgBox("アセンブリではありません")
            swModelDoc = Nothing
            Exit Sub
        End If
        ' The assembly is reached late bound through CObj. Lightweight components must be resolved
        ' before the form runs, and declining the prompt ends the command with nothing changed.
        If CObj(swModelDoc).GetLightWeightComponentCount > 0 Then
            msgResult = MsgBox("対象アセンブリはライトウェイト構成部品を含んでいます。解除して処理を続行しますか？", MsgBoxStyle.YesNo, "解除確認")

            If msgResult <> vbYes Then
                Exit Sub
            Else
                longstatus = CObj(swModelDoc).ResolveAllLightWeightComponents(False)
            End If
        End If
        boltTypeForm = New Form_BoltType()
        ' The form is modal, so the callback returns only after it closes.
        boltTypeForm.ShowDialog()

    End Sub

    ''' <summary>
    ''' This callback and the next are the ones named for the two licence menu items, and they
    ''' forward to MTimeCheck.
    ''' </summary>
    Sub PririmexLkcheck()
        Call Lkcheck()
    End Sub

    Sub PririmexLHenkyaku()
        Call Henkyaku()
    End Sub

    Sub ShowPMP()

    End Sub

    Public Function PMPEnable() As Integer
        ' Returns 0 when no document is active and 1 otherwise.
        If iSwApp.ActiveDoc Is Nothing Then
            PMPEnable = 0
        Else
            PMPEnable = 1
        End If

    End Function

#End Region

End Class
