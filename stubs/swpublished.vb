' Stand-in for SolidWorks' SolidWorks.Interop.swpublished (not SolidWorks): the interface that
' SolidWorks calls an add-in through.
Namespace SolidWorks.Interop.swpublished

    Public Interface SwAddin
        Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean
        Function DisconnectFromSW() As Boolean
    End Interface

End Namespace
