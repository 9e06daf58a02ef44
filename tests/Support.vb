Imports Microsoft.Win32
Imports SolidWorks.Interop.sldworks

' The tests share the registry and the add-in's module state, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts the add-in as SolidWorks does, over the stand-in, and reads what it shows.</summary>
Module Support
    Public Function ModelPath(ByVal name As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "models", name)
    End Function

    Public Function Open(ByVal app As SldWorks, ByVal name As String) As ModelDoc2
        Dim errors, warnings As Integer
        Return app.OpenDoc6(ModelPath(name), 0, 0, "", errors, warnings)
    End Function

    ''' <summary>Drops what the licence and version checks stored, so each test starts afresh.</summary>
    Public Sub ClearLicenceKey()
        Registry.CurrentUser.DeleteSubKeyTree("Software\CKIT\" & MTimeCheck.PROGRAM_ID, False)
    End Sub

    Public Function LicenceValue(ByVal name As String) As String
        Return CStr(Registry.CurrentUser.OpenSubKey("Software\CKIT\" & MTimeCheck.PROGRAM_ID).GetValue(name))
    End Function

    ''' <summary>A SolidWorks of that revision with the model open, and the add-in loaded into it.</summary>
    Public Function Load(ByVal name As String, ByRef app As SldWorks, Optional ByVal revision As String = "32.0.0") As SwAddin
        ClearLicenceKey()
        app = New SldWorks(revision)
        If name IsNot Nothing Then Open(app, name)
        Dim addin As New SwAddin
        Assert.False(addin.ConnectToSW(app, 1))
        Return addin
    End Function

    ''' <summary>Runs action and closes each message box it shows; returns their texts.</summary>
    Public Function Messages(ByVal action As Action) As List(Of String)
        Dim seen As New List(Of String)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           If box.GetType().Name = "MessageBoxForm" Then
                                               seen.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
                                               box.Close()
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return seen
    End Function

    ''' <summary>The value of a private field, such as the handlers an event holds.</summary>
    Public Function Field(ByVal owner As Object, ByVal name As String) As Object
        Return owner.GetType().GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(owner)
    End Function

    Public Function Selected(ByVal doc As ModelDoc2) As List(Of String)
        Dim sel As SelectionMgr = CType(doc.SelectionManager, SelectionMgr)
        Dim names As New List(Of String)
        For i As Integer = 1 To sel.GetSelectedObjectCount2(-1)
            Dim item As Object = sel.GetSelectedObject6(i, -1)
            names.Add(If(TypeOf item Is Component2, CType(item, Component2).Name2, CType(item, Feature).Name))
        Next
        Return names
    End Function

    Public Function Rows(ByVal form As Form_BoltType) As List(Of String)
        Return form.ListView1.Items.Cast(Of ListViewItem).Select(Function(item) String.Join("|", item.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))).ToList()
    End Function
End Module
