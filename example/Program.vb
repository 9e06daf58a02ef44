' The start of the add-in here: it does SolidWorks' part over the stand-in in stubs/, and no more.
'   register | unregister                      what regasm does at install
'   MODEL [REVISION [CALLBACK]]                load the add-in on MODEL, as SolidWorks does
Imports Microsoft.Win32
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

''' <summary>
''' Runs the add-in outside SolidWorks, playing the host's part against the stub classes. A lone
''' register or unregister argument calls the add-in's shared registration method, then prints the
''' two registry keys named by the add-in's GUID so the effect can be checked. Any other arguments
''' open MODEL, connect the add-in with cookie 1 and list the menu items it added, and a third
''' argument picks one of them by callback name. The document is then closed before the add-in is
''' disconnected, and the menus are listed again. Exit codes are 0 on success, 1 when the model
''' cannot be opened and 2 for the usage message.
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim addinType As Type = GetType(GarroVik.SwAddin)
        ' "register" followed by a second argument is not taken as a command; it falls through and
        ' is opened as a model path.
        If args.Length = 1 AndAlso (args(0) = "register" OrElse args(0) = "unregister") Then
            If args(0) = "register" Then
                GarroVik.SwAddin.RegisterFunction(addinType)
            Else
                GarroVik.SwAddin.UnregisterFunction(addinType)
            End If
            Dim guid As String = "{" & addinType.GUID.ToString() & "}"
            ' A key that registration did not create, or that unregistration removed, prints as
            ' none.
            PrintKey(Registry.LocalMachine, "SOFTWARE\SolidWorks\Addins\" & guid)
            PrintKey(Registry.CurrentUser, "Software\SolidWorks\AddInsStartup\" & guid)
            Return 0
        End If
        If args.Length = 0 Then
            Console.WriteLine("usage: register | unregister | MODEL [REVISION [CALLBACK]]")
            Return 2
        End If

        ' The SolidWorks revision; 32 (SolidWorks 2024) is one the add-in supports.
        Dim app As New SldWorks(If(args.Length > 1, args(1), "32.1.0"))
        Dim errors, warnings As Integer
        ' The stub picks the document class from the file itself, so a part file passed here still
        ' loads as a part despite the assembly type.
        Dim doc As ModelDoc2 = app.OpenDoc6(args(0), swDocumentTypes_e.swDocASSEMBLY, 0, "", errors, warnings)
        If doc Is Nothing Then
            Console.WriteLine("cannot open " & args(0) & " (error " & errors & ")")
            Return 1
        End If
        Console.WriteLine("SolidWorks " & app.RevisionNumber() & ", opened " & doc.GetTitle())

        Dim addin As New GarroVik.SwAddin
        Console.WriteLine("ConnectToSW: " & addin.ConnectToSW(app, 1))
        PrintMenus(app)
        If args.Length > 2 Then
            Console.WriteLine(args(2) & ": " & If(app.PickMenu(args(2)), "called", "the add-in added no menu with this callback"))
        End If

        ' Closing raises the document's DestroyNotify, so any handler the add-in attached runs
        ' while the add-in is still connected.
        app.CloseDoc(doc.GetTitle())
        Console.WriteLine("closed " & doc.GetTitle())
        Console.WriteLine("DisconnectFromSW: " & addin.DisconnectFromSW())
        PrintMenus(app)
        Return 0
    End Function

    Sub PrintKey(ByVal root As RegistryKey, ByVal name As String)
        Dim key As RegistryKey = root.OpenSubKey(name)
        If key Is Nothing Then
            Console.WriteLine(root.Name & "\" & name & ": none")
            Return
        End If
        Console.WriteLine(root.Name & "\" & name)
        For Each value As String In key.GetValueNames()
            Console.WriteLine("  " & If(value = "", "(default)", value) & " = " & CStr(key.GetValue(value)))
        Next
    End Sub

    ''' <summary>The menus the add-in adds items to.</summary>
    Sub PrintMenus(ByVal app As SldWorks)
        Dim count As Integer = 0
        For Each docType As swDocumentTypes_e In {swDocumentTypes_e.swDocNONE, swDocumentTypes_e.swDocASSEMBLY}
            For Each menu As String In {"ﾕｰﾃｨﾘﾃｨ", "ｺﾚｸｼｮﾝｷｯﾄ"}
                ' GetSubMenus gives an empty array for a menu with no items, so no Nothing check
                ' is needed; items added for other document types are not listed.
                For Each item As String In CType(app.Frame().GetSubMenus(docType, menu), String())
                    Console.WriteLine("  menu " & item & "@" & menu & " (" & docType.ToString() & ")")
                    count += 1
                Next
            Next
        Next
        Console.WriteLine("  " & count & " menu item(s)")
    End Sub
End Module
