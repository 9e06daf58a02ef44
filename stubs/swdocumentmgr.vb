' Stand-in for SolidWorks' Document Manager, SolidWorks.Interop.swdocumentmgr (not SolidWorks): it
' reads a model file (format in README.md) and tells whether it is a Toolbox part. The Document
' Manager key belongs to SolidWorks, so any key is taken.
Imports System.IO
Imports System.Xml.Linq

Namespace SolidWorks.Interop.swdocumentmgr

    Public Enum SwDmDocumentType
        swDmDocumentUnknown = 0
        swDmDocumentPart = 1
        swDmDocumentAssembly = 2
        swDmDocumentDrawing = 3
    End Enum

    Public Enum SwDmDocumentOpenError
        swDmDocumentOpenErrorNone = 0
        swDmDocumentOpenErrorFail = 1
        swDmDocumentOpenErrorNonSW = 2
        swDmDocumentOpenErrorFileNotFound = 3
    End Enum

    Public Enum SwDmToolboxPartType
        swDmNotAToolboxPart = 0
        swDmToolboxStandardPart = 1
        swDmToolboxCopiedPart = 2
    End Enum

    Public Class SwDMClassFactory
        Public Function GetApplication(ByVal LicenseKey As String) As SwDMApplication
            Return New SwDMApplication
        End Function
    End Class

    Public Class SwDMApplication
        Public Function GetDocument(ByVal FullPathName As String, ByVal DocType As SwDmDocumentType, ByVal AllowReadOnly As Boolean, ByRef Result As SwDmDocumentOpenError) As SwDMDocument
            If Not File.Exists(FullPathName) Then
                Result = SwDmDocumentOpenError.swDmDocumentOpenErrorFileNotFound
                Return Nothing
            End If
            Dim root As XElement
            Try
                root = XElement.Load(FullPathName)
            Catch ex As Exception
                Result = SwDmDocumentOpenError.swDmDocumentOpenErrorNonSW
                Return Nothing
            End Try
            Result = SwDmDocumentOpenError.swDmDocumentOpenErrorNone
            Return New SwDMDocument With {.ToolboxPart = CType(CInt(If(root.@toolbox, "0")), SwDmToolboxPartType)}
        End Function
    End Class

    Public Class SwDMDocument
        Public Property ToolboxPart As SwDmToolboxPartType

        ''' <summary>GetDocument read the file whole, so nothing is left open to release.</summary>
        Public Sub CloseDoc()
        End Sub
    End Class

End Namespace
