Imports SolidWorks.Interop.sldworks

''' <summary>
''' Tracks one open document for SwAddin. When the document closes, the handler unhooks itself and
''' SwAddin stops tracking the document.
''' </summary>
Public MustInherit Class DocumentEventHandler
    ''' <summary>
    ''' Set only by Init; both event methods cast it to their subclass's document type, so Init must
    ''' run first and the model must match the subclass, or CType throws InvalidCastException.
    ''' </summary>
    Protected document As ModelDoc2
    Protected userAddin As SwAddin

    Function Init(ByVal sw As SldWorks, ByVal addin As SwAddin, ByVal model As ModelDoc2) As Boolean
        document = model
        userAddin = addin
        Return True
    End Function

    MustOverride Function AttachEventHandlers() As Boolean

    MustOverride Function DetachEventHandlers() As Boolean

    ''' <summary>
    ''' Runs on the document's DestroyNotify: it unhooks this handler before asking the add-in to
    ''' stop tracking the document. When bound to the stub's Sub delegates, relaxed delegate
    ''' conversion drops the Integer result.
    ''' </summary>
    Protected Function OnDestroy() As Integer
        DetachEventHandlers()
        userAddin.DetachModelEventHandler(document)
        Return 0
    End Function
End Class

Public Class PartEventHandler
    Inherits DocumentEventHandler
    ''' <summary>
    ''' Created once per handler, so Attach and Detach pass the same delegate bound to this
    ''' instance's OnDestroy.
    ''' </summary>
    Dim destroyHandler As DPartDocEvents_DestroyNotifyEventHandler = AddressOf OnDestroy

    Overrides Function AttachEventHandlers() As Boolean
        AddHandler CType(document, PartDoc).DestroyNotify, destroyHandler
        Return True
    End Function

    Overrides Function DetachEventHandlers() As Boolean
        RemoveHandler CType(document, PartDoc).DestroyNotify, destroyHandler
        Return True
    End Function
End Class

Public Class AssemblyEventHandler
    Inherits DocumentEventHandler
    ''' <summary>
    ''' Same pattern as the part handler, but the document must be an AssemblyDoc.
    ''' </summary>
    Dim destroyHandler As DAssemblyDocEvents_DestroyNotifyEventHandler = AddressOf OnDestroy

    Overrides Function AttachEventHandlers() As Boolean
        AddHandler CType(document, AssemblyDoc).DestroyNotify, destroyHandler
        Return True
    End Function

    Overrides Function DetachEventHandlers() As Boolean
        RemoveHandler CType(document, AssemblyDoc).DestroyNotify, destroyHandler
        Return True
    End Function
End Class

Public Class DrawingEventHandler
    Inherits DocumentEventHandler
    ''' <summary>
    ''' Same pattern again; the document must be a DrawingDoc.
    ''' </summary>
    Dim destroyHandler As DDrawingDocEvents_DestroyNotifyEventHandler = AddressOf OnDestroy

    Overrides Function AttachEventHandlers() As Boolean
        AddHandler CType(document, DrawingDoc).DestroyNotify, destroyHandler
        Return True
    End Function

    Overrides Function DetachEventHandlers() As Boolean
        RemoveHandler CType(document, DrawingDoc).DestroyNotify, destroyHandler
        Return True
    End Function
End Class
