' Stand-in for SolidWorks' SolidWorks.Interop.sldworks (not SolidWorks): the application and its
' documents, menus and selection, over the plain model that Model.vb reads from a model file
' (format in README.md). It has no window and no geometry kernel. VB cannot declare an event whose
' delegate returns a value, so the events here are Subs where SolidWorks' return an Integer.
Imports System.IO
Imports SolidWorks.Interop.swconst

Namespace SolidWorks.Interop.sldworks

    Public Delegate Sub DSldWorksEvents_ActiveDocChangeNotifyEventHandler()
    Public Delegate Sub DSldWorksEvents_DocumentLoadNotify2EventHandler(ByVal docTitle As String, ByVal docPath As String)
    Public Delegate Sub DSldWorksEvents_FileNewNotify2EventHandler(ByVal NewDoc As Object, ByVal DocType As Integer, ByVal TemplateName As String)
    Public Delegate Sub DSldWorksEvents_ActiveModelDocChangeNotifyEventHandler()
    Public Delegate Sub DPartDocEvents_DestroyNotifyEventHandler()
    Public Delegate Sub DAssemblyDocEvents_DestroyNotifyEventHandler()
    Public Delegate Sub DDrawingDocEvents_DestroyNotifyEventHandler()

    Public Class SldWorks
        Public Event ActiveDocChangeNotify As DSldWorksEvents_ActiveDocChangeNotifyEventHandler
        Public Event DocumentLoadNotify2 As DSldWorksEvents_DocumentLoadNotify2EventHandler
        Public Event FileNewNotify2 As DSldWorksEvents_FileNewNotify2EventHandler
        Public Event ActiveModelDocChangeNotify As DSldWorksEvents_ActiveModelDocChangeNotifyEventHandler

        Private ReadOnly revision As String
        Private ReadOnly docs As New List(Of ModelDoc2)
        Private ReadOnly callbacks As New Dictionary(Of Integer, Object)
        ' Each entry: document type, add-in cookie, menu, item, callback.
        Friend ReadOnly Menus As New List(Of Object())
        Private active As ModelDoc2

        ''' <summary>revision is what RevisionNumber answers, such as "32.1.0".</summary>
        Public Sub New(ByVal revision As String)
            Me.revision = revision
        End Sub

        Public Function RevisionNumber() As String
            Return revision
        End Function

        Public ReadOnly Property ActiveDoc As Object
            Get
                Return active
            End Get
        End Property

        Public Function GetFirstDocument() As Object
            Return If(docs.Count = 0, Nothing, docs(0))
        End Function

        Friend Function NextDocument(ByVal doc As ModelDoc2) As ModelDoc2
            Dim i As Integer = docs.IndexOf(doc) + 1
            Return If(i = 0 OrElse i >= docs.Count, Nothing, docs(i))
        End Function

        Public Function GetMathUtility() As Object
            Return New MathUtility
        End Function

        Public Function SetAddinCallbackInfo(ByVal ModuleHandle As Integer, ByVal AddinCallbacks As Object, ByVal Cookie As Integer) As Boolean
            callbacks(Cookie) = AddinCallbacks
            Return True
        End Function

        ''' <summary>MenuItem is "item@menu". Items are listed in the order they were added.</summary>
        Public Function AddMenuItem3(ByVal DocType As Integer, ByVal Cookie As Integer, ByVal MenuItem As String, ByVal Position As Integer, ByVal CallbackFunction As String, ByVal CustomNames As String, ByVal HintString As String, ByVal BitmapFileName As String) As Integer
            Dim parts() As String = MenuItem.Split("@"c)
            If parts.Length <> 2 Then Return -1
            ' Position, hint and bitmap are not kept in this stub, so new items always go at the
            ' end; in SolidWorks, Position places the item within the menu.
            Menus.Add(New Object() {DocType, Cookie, parts(1), parts(0), CallbackFunction})
            Return Frame().GetSubMenuCount(DocType, parts(1)) - 1
        End Function

        Public Function RemoveMenu(ByVal DocType As Integer, ByVal MenuItemString As String, ByVal CallbackFcnAndModule As String) As Boolean
            Return Menus.RemoveAll(Function(m) m(0) = DocType AndAlso m(3) & "@" & m(2) = MenuItemString) > 0
        End Function

        Public Function Frame() As Frame
            Return New Frame(Me)
        End Function

        ''' <summary>
        ''' What SolidWorks does when the user picks a menu item: calls its callback on the object the
        ''' add-in gave SetAddinCallbackInfo. False when no menu item has that callback.
        ''' </summary>
        Public Function PickMenu(ByVal CallbackFunction As String) As Boolean
            Dim entry As Object() = Menus.Find(Function(m) m(4) = CallbackFunction)
            If entry Is Nothing Then Return False
            CallByName(callbacks(entry(1)), CallbackFunction, CallType.Method)
            Return True
        End Function

        ''' <summary>Opens a model file; Errors is 2 (file not found) when it is missing.</summary>
        Public Function OpenDoc6(ByVal FileName As String, ByVal Type As Integer, ByVal Options As Integer, ByVal Configuration As String, ByRef Errors As Integer, ByRef Warnings As Integer) As ModelDoc2
            Errors = 0
            Warnings = 0
            If Not File.Exists(FileName) Then
                Errors = 2
                Return Nothing
            End If
            ' Type, Options and Configuration are ignored here, and the file's root element alone
            ' picks the document class. Opening a file that is already open adds a second
            ' document, whereas SolidWorks returns the open one.
            Dim doc As ModelDoc2 = Model.Load(Me, Path.GetFullPath(FileName))
            docs.Add(doc)
            RaiseEvent DocumentLoadNotify2(doc.GetTitle(), doc.GetPathName())
            Activate(doc)
            Return doc
        End Function

        ''' <summary>Closes the document whose title or path is Name; it raises its DestroyNotify.</summary>
        Public Sub CloseDoc(ByVal Name As String)
            Dim doc As ModelDoc2 = docs.Find(Function(d) d.GetTitle() = Name OrElse d.GetPathName() = Name)
            If doc Is Nothing Then Return
            doc.RaiseDestroyNotify()
            docs.Remove(doc)
            If doc Is active Then Activate(If(docs.Count = 0, Nothing, docs(docs.Count - 1)))
        End Sub

        Private Sub Activate(ByVal doc As ModelDoc2)
            active = doc
            RaiseEvent ActiveDocChangeNotify()
            RaiseEvent ActiveModelDocChangeNotify()
        End Sub
    End Class

    Public Class Frame
        Private ReadOnly app As SldWorks

        Friend Sub New(ByVal app As SldWorks)
            Me.app = app
        End Sub

        Public Function GetSubMenuCount(ByVal DocumentType As Integer, ByVal MenuItemString As String) As Integer
            Return app.Menus.FindAll(Function(m) m(0) = DocumentType AndAlso m(2) = MenuItemString).Count
        End Function

        Public Function GetSubMenus(ByVal DocumentType As Integer, ByVal MenuItemString As String) As Object
            Return app.Menus.FindAll(Function(m) m(0) = DocumentType AndAlso m(2) = MenuItemString).ConvertAll(Function(m) CStr(m(3))).ToArray()
        End Function
    End Class

    Public Interface ICommandManager
        Function RemoveCommandGroup(ByVal UserID As Integer) As Boolean
    End Interface

    Public Class ModelDoc2
        Friend App As SldWorks
        Friend FilePath As String
        Friend ReadOnly Features As New List(Of Feature)
        Private ReadOnly selection As New SelectionMgr

        ''' <summary>The document type as swDocumentTypes_e, as SolidWorks' ModelDoc2.GetType.</summary>
        Public Shadows Function [GetType]() As Integer
            If TypeOf Me Is PartDoc Then Return swDocumentTypes_e.swDocPART
            If TypeOf Me Is AssemblyDoc Then Return swDocumentTypes_e.swDocASSEMBLY
            Return swDocumentTypes_e.swDocDRAWING
        End Function

        Public Function GetTitle() As String
            Return Path.GetFileName(FilePath)
        End Function

        Public Function GetPathName() As String
            Return FilePath
        End Function

        Public Function GetNext() As Object
            Return App.NextDocument(Me)
        End Function

        Public ReadOnly Property FeatureManager As FeatureManager
            Get
                Return New FeatureManager(Features)
            End Get
        End Property

        Public ReadOnly Property SelectionManager As Object
            Get
                Return selection
            End Get
        End Property

        Public Function ClearSelection2(ByVal All As Boolean) As Boolean
            selection.Selected.Clear()
            Return True
        End Function

        Friend Overridable Sub RaiseDestroyNotify()
        End Sub
    End Class

    Public Class PartDoc
        Inherits ModelDoc2
        Public Event DestroyNotify As DPartDocEvents_DestroyNotifyEventHandler
        Friend Box As Double()

        ''' <summary>The part's bounding box: x, y, z of one corner, then of the other.</summary>
        Public Function GetPartBox(ByVal NoUpdate As Boolean) As Object
            Return Box.Clone()
        End Function

        Friend Overrides Sub RaiseDestroyNotify()
            RaiseEvent DestroyNotify()
        End Sub
    End Class

    Public Class AssemblyDoc
        Inherits ModelDoc2
        Public Event DestroyNotify As DAssemblyDocEvents_DestroyNotifyEventHandler
        Friend ReadOnly Components As New List(Of Component2)

        ''' <summary>Top-level components, or those at every level; Nothing when there are none.</summary>
        Public Function GetComponents(ByVal ToplevelOnly As Boolean) As Object
            Dim found As New List(Of Object)
            Dim walk As Action(Of Component2) = Sub(c)
                                                     found.Add(c)
                                                     If Not ToplevelOnly Then c.Children.ForEach(walk)
                                                 End Sub
            Components.ForEach(walk)
            Return If(found.Count = 0, Nothing, found.ToArray())
        End Function

        Private Function Lightweight() As List(Of Component2)
            Dim all As Object = GetComponents(False)
            If all Is Nothing Then Return New List(Of Component2)
            Return CType(all, Object()).Cast(Of Component2).Where(Function(c) c.State = 1 OrElse c.State = 4).ToList()
        End Function

        Public Function GetLightWeightComponentCount() As Integer
            Return Lightweight().Count
        End Function

        Public Function ResolveAllLightWeightComponents(ByVal WarnUser As Boolean) As Integer
            Lightweight().ForEach(Sub(c) c.State = 2)
            Return 0
        End Function

        Friend Overrides Sub RaiseDestroyNotify()
            RaiseEvent DestroyNotify()
        End Sub
    End Class

    Public Class DrawingDoc
        Inherits ModelDoc2
        Public Event DestroyNotify As DDrawingDocEvents_DestroyNotifyEventHandler

        Friend Overrides Sub RaiseDestroyNotify()
            RaiseEvent DestroyNotify()
        End Sub
    End Class

    Public Class FeatureManager
        Private ReadOnly top As List(Of Feature)

        Friend Sub New(ByVal top As List(Of Feature))
            Me.top = top
        End Sub

        ''' <summary>Top-level features, or every feature with its sub-features; Nothing when none.</summary>
        Public Function GetFeatures(ByVal TopLevelOnly As Boolean) As Object
            Dim found As New List(Of Object)
            Dim walk As Action(Of Feature) = Sub(f)
                                                 found.Add(f)
                                                 If Not TopLevelOnly Then f.SubFeatures.ForEach(walk)
                                             End Sub
            top.ForEach(walk)
            Return If(found.Count = 0, Nothing, found.ToArray())
        End Function
    End Class

    ''' <summary>What the active document has selected, in order; a highlight reads here.</summary>
    Public Class SelectionMgr
        Friend ReadOnly Selected As New List(Of Object)

        Public Function CreateSelectData() As Object
            Return New SelectData
        End Function

        Public Function GetSelectedObjectCount2(ByVal Mark As Integer) As Integer
            ' Mark is ignored here, so every selection counts; in SolidWorks, a Mark other than -1
            ' counts only the selections with that mark.
            Return Selected.Count
        End Function

        ''' <summary>Index starts at 1, as in SolidWorks.</summary>
        Public Function GetSelectedObject6(ByVal Index As Integer, ByVal Mark As Integer) As Object
            Return If(Index >= 1 AndAlso Index <= Selected.Count, Selected(Index - 1), Nothing)
        End Function

        Friend Shared Function SelectIn(ByVal app As SldWorks, ByVal item As Object, ByVal Append As Boolean) As Boolean
            Dim doc As ModelDoc2 = CType(app.ActiveDoc, ModelDoc2)
            If doc Is Nothing Then Return False
            Dim sel As SelectionMgr = CType(doc.SelectionManager, SelectionMgr)
            If Not Append Then sel.Selected.Clear()
            If Not sel.Selected.Contains(item) Then sel.Selected.Add(item)
            Return True
        End Function
    End Class

    Public Class SelectData
    End Class

End Namespace
