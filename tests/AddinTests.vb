Imports Microsoft.Win32
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Public Class AddinTests
    ''' <summary>
    ''' Every licence refusal is expected to show exactly this single text.
    ''' </summary>
    Const LicenceMessage As String = "ライセンスの取得ができないため実行できません。"

    <Fact>
    Sub RegisterWritesTheAddinKeysAndUnregisterRemovesThem()
        Dim guid As String = "{" & GetType(SwAddin).GUID.ToString() & "}"
        SwAddin.RegisterFunction(GetType(SwAddin))
        Dim addinKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\SolidWorks\Addins\" & guid)
        ' Registration is expected to write 0 as the Addins default value and 1 under the per-user
        ' AddInsStartup key.
        Assert.Equal(0, addinKey.GetValue(""))
        Assert.Equal("GarroVik description", addinKey.GetValue("Description"))
        Assert.Equal("GarroVik", addinKey.GetValue("Title"))
        Assert.Equal(1, Registry.CurrentUser.OpenSubKey("Software\SolidWorks\AddInsStartup\" & guid).GetValue(""))

        SwAddin.UnregisterFunction(GetType(SwAddin))
        Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\SolidWorks\Addins\" & guid))
        Assert.Null(Registry.CurrentUser.OpenSubKey("Software\SolidWorks\AddInsStartup\" & guid))
    End Sub

    <Fact>
    Sub UnsupportedVersionRefusesWithAMessageThenQuietlyWithin30Seconds()
        ClearLicenceKey()
        Dim app As New SldWorks("33.0.0")
        Dim shown As List(Of String) = Messages(Sub() Assert.False(New SwAddin().ConnectToSW(app, 1)))
        ' Revision 33.0.0 is expected to be named SolidWorks2025, and the refusal is expected to
        ' be stored under 99.
        Assert.Contains("SolidWorks2025は、未対応バージョンのため、組込を中止します。", Assert.Single(shown))
        Assert.NotEmpty(LicenceValue("99"))

        ' A connect 1.1 s later still fails but shows nothing, because it falls inside the quiet
        ' window the test name sets at 30 seconds.
        Threading.Thread.Sleep(1100)
        Assert.Empty(Messages(Sub() Assert.False(New SwAddin().ConnectToSW(app, 1))))

        ' Clearing the key ends that window, and revision 29.0.0 gets the text without a year.
        ClearLicenceKey()
        shown = Messages(Sub() Assert.False(New SwAddin().ConnectToSW(New SldWorks("29.0.0"), 1)))
        Assert.Contains("未対応バージョンのため", Assert.Single(shown))
        Assert.DoesNotContain("2025", shown(0))
    End Sub

    <Fact>
    Sub SupportedVersionRefusesAtTheLicenceAndAddsNoMenu()
        Dim app As SldWorks = Nothing
        Dim shown As List(Of String) = Messages(Sub() Load("check.sldasm", app))
        Assert.Empty(shown)
        Assert.Equal(0, app.Frame().GetSubMenuCount(swDocumentTypes_e.swDocASSEMBLY, "ﾕｰﾃｨﾘﾃｨ"))
        Assert.Equal(0, app.Frame().GetSubMenuCount(swDocumentTypes_e.swDocNONE, "ｺﾚｸｼｮﾝｷｯﾄ"))
        ' The failed licence check still stores Colection Kit under 02, spelled as the code stores
        ' it.
        Assert.Equal("Colection Kit", LicenceValue("02"))
    End Sub

    <Fact>
    Sub DisconnectRemovesTheMenuAndDetachesEveryHandler()
        Dim app As SldWorks = Nothing
        Dim addin As SwAddin = Load("check.sldasm", app)
        Dim doc As ModelDoc2 = CType(app.ActiveDoc, ModelDoc2)
        ' The menu as ConnectToSW adds it past the licence check.
        app.AddMenuItem3(swDocumentTypes_e.swDocASSEMBLY, 1, "ボルト径ﾁｪｯｸ@ﾕｰﾃｨﾘﾃｨ", 0, "BoltCkType", "", "ボルト径ﾁｪｯｸ", "p")
        ' Though ConnectToSW returned False, it left a load handler on the application and a
        ' destroy handler on the document.
        Assert.NotNull(Field(app, "DocumentLoadNotify2Event"))
        Assert.NotNull(Field(doc, "DestroyNotifyEvent"))

        ' Disconnect must remove the hand-added menu and leave the four application events and the
        ' document's event with no handlers.
        Assert.True(addin.DisconnectFromSW())
        Assert.Equal(0, app.Frame().GetSubMenuCount(swDocumentTypes_e.swDocASSEMBLY, "ﾕｰﾃｨﾘﾃｨ"))
        For Each name As String In {"ActiveDocChangeNotifyEvent", "DocumentLoadNotify2Event", "FileNewNotify2Event", "ActiveModelDocChangeNotifyEvent"}
            Assert.Null(Field(app, name))
        Next
        Assert.Null(Field(doc, "DestroyNotifyEvent"))
    End Sub

    <Fact>
    Sub ADocumentOpenedAfterConnectIsTrackedAndDroppedWhenItCloses()
        Dim app As SldWorks = Nothing
        Dim addin As SwAddin = Load(Nothing, app)
        ' Read by reflection, its keys are open documents and its values their handler objects,
        ' here a PartEventHandler.
        Dim tracked As Hashtable = CType(Field(addin, "openDocs"), Hashtable)
        Dim part As ModelDoc2 = Open(app, "plate.sldprt")
        Assert.IsType(Of PartEventHandler)(tracked(part))

        ' Closing by title is expected to drop the entry and detach its destroy handler.
        app.CloseDoc(part.GetTitle())
        Assert.False(tracked.Contains(part))
        Assert.Null(Field(part, "DestroyNotifyEvent"))
    End Sub

    <Fact>
    Sub BoltCheckMenuRefusesWithTheLicenceMessage()
        Dim app As SldWorks = Nothing
        Dim addin As SwAddin = Load("check.sldasm", app)
        ' Called directly, the menu handler shows only the licence message, as no licence is
        ' available.
        Assert.Equal({LicenceMessage}, Messages(AddressOf addin.BoltCkType))
    End Sub

    <Fact>
    Sub RemainingPeriodAndLicenceReturnEndInTheLicenceMessage()
        Dim app As SldWorks = Nothing
        Dim addin As SwAddin = Load(Nothing, app)
        Assert.Equal({LicenceMessage}, Messages(AddressOf addin.PririmexLkcheck))
        Assert.Equal({LicenceMessage}, Messages(AddressOf addin.PririmexLHenkyaku))
    End Sub

    <Fact>
    Sub EnableStateFollowsTheActiveDocument()
        Dim app As SldWorks = Nothing
        Dim addin As SwAddin = Load("check.sldasm", app)
        ' PMPEnable gives 1 while check.sldasm is active and 0 once it is closed.
        Assert.Equal(1, addin.PMPEnable())
        app.CloseDoc("check.sldasm")
        Assert.Equal(0, addin.PMPEnable())
    End Sub
End Class
