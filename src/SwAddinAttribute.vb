''' <summary>
''' Carries the title, description and startup flag that RegisterFunction reads.
''' </summary>
<AttributeUsage(AttributeTargets.Class)> _
Friend Class SwAddinAttribute
    Inherits System.Attribute

    Public Description As String = ""
    Public Title As String = ""
    Public LoadAtStartup As Boolean = False

End Class
