' Stand-in for SolidWorks' SolidWorks.Interop.swconst (not SolidWorks): the enumerations GarroVik
' uses, with SolidWorks' values.
Namespace SolidWorks.Interop.swconst

    ''' <summary>
    ''' Declares only types 0 to 3; the SolidWorks enumeration has further document types.
    ''' </summary>
    Public Enum swDocumentTypes_e
        swDocNONE = 0
        swDocPART = 1
        swDocASSEMBLY = 2
        swDocDRAWING = 3
    End Enum

    Public Enum swSketchRelationEntityTypes_e
        swSketchRelationEntityType_Unknown = 0
        swSketchRelationEntityType_SubSketch = 1
        swSketchRelationEntityType_Point = 2
        swSketchRelationEntityType_Line = 3
        swSketchRelationEntityType_Arc = 4
        swSketchRelationEntityType_Ellipse = 5
        swSketchRelationEntityType_Parabola = 6
        swSketchRelationEntityType_Spline = 7
        swSketchRelationEntityType_Hatch = 8
        swSketchRelationEntityType_Text = 9
        swSketchRelationEntityType_Plane = 10
        swSketchRelationEntityType_Cylinder = 11
        swSketchRelationEntityType_Sphere = 12
        swSketchRelationEntityType_Surface = 13
        swSketchRelationEntityType_Dimension = 14
    End Enum

End Namespace
