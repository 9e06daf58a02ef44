' Stand-in for SolidWorks' SolidWorks.Interop.sldworks (not SolidWorks): components, features,
' sketches and transforms, read from a hand-made model file whose format README.md describes.
' Part boxes, face normals, transforms, sketch points and feature data all come from the file.
Imports System.IO
Imports System.Xml.Linq

Namespace SolidWorks.Interop.sldworks

    Friend Module Model
        ''' <summary>Reads the model file at path; owner is the component that holds it, if any.</summary>
        Friend Function Load(ByVal app As SldWorks, ByVal path As String, Optional ByVal owner As Component2 = Nothing) As ModelDoc2
            Dim root As XElement = XElement.Load(path)
            Dim doc As ModelDoc2
            Select Case root.Name.LocalName
                Case "part"
                    doc = New PartDoc With {.Box = Numbers(If(root.@box, "0 0 0 0 0 0"))}
                Case "assembly"
                    Dim asm As New AssemblyDoc
                    For Each el As XElement In root.Elements("component")
                        asm.Components.Add(LoadComponent(app, el, IO.Path.GetDirectoryName(path), owner))
                    Next
                    doc = asm
                Case Else
                    doc = New DrawingDoc
            End Select
            doc.App = app
            doc.FilePath = path
            LoadFeatures(app, root, doc.Features)
            Return doc
        End Function

        Private Function LoadComponent(ByVal app As SldWorks, ByVal el As XElement, ByVal folder As String, ByVal parent As Component2) As Component2
            Dim c As New Component2 With {.App = app, .Parent = parent, .Name = el.@name, .Config = If(el.@config, "Default"),
                .FilePath = Path.GetFullPath(Path.Combine(folder, el.@file)), .Local = Transform(el.@xform),
                .Hidden = el.@hidden = "true", .State = CInt(If(el.@state, "2"))}
            If File.Exists(c.FilePath) Then
                c.Model = Load(app, c.FilePath, c)
                If TypeOf c.Model Is AssemblyDoc Then c.Children.AddRange(CType(c.Model, AssemblyDoc).Components)
            End If
            Return c
        End Function

        Private Sub LoadFeatures(ByVal app As SldWorks, ByVal parent As XElement, ByVal list As List(Of Feature))
            For Each el As XElement In parent.Elements("feature")
                Dim f As New Feature With {.App = app, .Name = el.@name, .TypeName = el.@type, .Suppressed = el.@suppressed = "true"}
                LoadFeatures(app, el, f.SubFeatures)
                If el.Element("sketch") IsNot Nothing Then f.OwnSketch = LoadSketch(el.Element("sketch"))
                Select Case f.TypeName
                    Case "HoleWzd"
                        f.Definition = New WizardHoleFeatureData2 With {.Owner = f, .Standard2 = CInt(Val(el.@standard)),
                            .Type = CInt(Val(el.@holetype)), .ThreadDiameter = Val(el.@diameter), .FastenerSize = If(el.@size, "")}
                    Case "Revolution"
                        f.Definition = New RevolveFeatureData2
                End Select
                If list.Count > 0 Then list(list.Count - 1).NextOne = f
                list.Add(f)
            Next
        End Sub

        Private Function LoadSketch(ByVal el As XElement) As Sketch
            Dim s As New Sketch With {.Xform = New MathTransform(Transform(el.@xform)), .ThreeD = el.@is3d = "true"}
            If el.@face IsNot Nothing Then s.Face = New Face2 With {.NormalVector = Numbers(el.@face)}
            For Each pe As XElement In el.Elements("point")
                Dim p As New SketchPoint With {.Owner = s, .X = Val(pe.@x), .Y = Val(pe.@y), .Z = Val(pe.@z)}
                For Each re As XElement In pe.Elements("relation")
                    Dim r As New SketchRelation With {.RelationType = CInt(Val(re.@type))}
                    For Each ee As XElement In re.Elements("entity")
                        Dim kind As swconst.swSketchRelationEntityTypes_e = CType([Enum].Parse(GetType(swconst.swSketchRelationEntityTypes_e), "swSketchRelationEntityType_" & ee.@type), swconst.swSketchRelationEntityTypes_e)
                        Dim owner As Sketch = If(ee.Element("sketch") Is Nothing, Nothing, LoadSketch(ee.Element("sketch")))
                        Dim entity As Object
                        Select Case kind
                            Case swconst.swSketchRelationEntityTypes_e.swSketchRelationEntityType_Plane
                                entity = New Face2 With {.NormalVector = Numbers(ee.@normal)}
                            Case swconst.swSketchRelationEntityTypes_e.swSketchRelationEntityType_Point
                                entity = New SketchPoint With {.Owner = owner}
                            Case swconst.swSketchRelationEntityTypes_e.swSketchRelationEntityType_Line
                                entity = New SketchLine With {.Owner = owner}
                            Case swconst.swSketchRelationEntityTypes_e.swSketchRelationEntityType_Arc
                                entity = New SketchArc With {.Owner = owner}
                            Case swconst.swSketchRelationEntityTypes_e.swSketchRelationEntityType_Spline
                                entity = New SketchSpline With {.Owner = owner}
                            Case Else
                                entity = New Entity
                        End Select
                        r.Entities.Add(entity)
                        r.Types.Add(kind)
                    Next
                    p.Relations.Add(r)
                Next
                s.Points.Add(p)
            Next
            Return s
        End Function

        Private Function Numbers(ByVal text As String) As Double()
            Return text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(t) Val(t)).ToArray()
        End Function

        ''' <summary>Nine rotation values, three translation values and an optional scale; identity when absent.</summary>
        Private Function Transform(ByVal text As String) As Double()
            Dim data() As Double = {1, 0, 0, 0, 1, 0, 0, 0, 1, 0, 0, 0, 1, 0, 0, 0}
            If text IsNot Nothing Then Numbers(text).CopyTo(data, 0)
            Return data
        End Function
    End Module

    Public Class Component2
        Friend App As SldWorks
        Friend Parent As Component2
        Friend Name, Config, FilePath As String
        Friend Local As Double()
        Friend Hidden As Boolean
        Friend State As Integer
        Friend Model As ModelDoc2
        Friend ReadOnly Children As New List(Of Component2)

        ''' <summary>The name with its parents' names before it, split by "/", as SolidWorks gives it.</summary>
        Public ReadOnly Property Name2 As String
            Get
                Return If(Parent Is Nothing, Name, Parent.Name2 & "/" & Name)
            End Get
        End Property

        Public ReadOnly Property ReferencedConfiguration As String
            Get
                Return Config
            End Get
        End Property

        Public Function GetPathName() As String
            Return FilePath
        End Function

        ''' <summary>Nothing while the component is suppressed or lightweight.</summary>
        Public Function GetModelDoc() As Object
            Return If(State = 0 OrElse State = 1 OrElse State = 4, Nothing, Model)
        End Function

        Public Function IsHidden(ByVal ConsiderSuppressed As Boolean) As Boolean
            Return Hidden OrElse (ConsiderSuppressed AndAlso State = 0)
        End Function

        ''' <summary>swComponentSuppressionState_e: 0 suppressed, 1 lightweight, 2 fully resolved.</summary>
        Public Function GetSuppression() As Integer
            Return State
        End Function

        Public Function GetParent() As Object
            Return Parent
        End Function

        ''' <summary>The transform to the root assembly: this component's own, then its parents'.</summary>
        Public ReadOnly Property Transform2 As MathTransform
            Get
                Dim own As New MathTransform(Local)
                Return If(Parent Is Nothing, own, CType(own.Multiply(Parent.Transform2), MathTransform))
            End Get
        End Property

        Public Function FirstFeature() As Object
            Return If(Model Is Nothing OrElse Model.Features.Count = 0, Nothing, Model.Features(0))
        End Function

        Public Function Select3(ByVal Append As Boolean, ByVal Data As SelectData) As Boolean
            ' Data is ignored in this stub, and the item goes into the active document's
            ' selection; in SolidWorks, SelectData carries the mark and other selection options.
            Return SelectionMgr.SelectIn(App, Me, Append)
        End Function
    End Class

    Public Class Feature
        Friend App As SldWorks
        Friend TypeName As String
        Friend Suppressed As Boolean
        Friend ReadOnly SubFeatures As New List(Of Feature)
        Friend NextOne As Feature
        Friend Definition As Object
        Friend OwnSketch As Sketch

        Public Property Name As String

        Public Function IsSuppressed() As Boolean
            Return Suppressed
        End Function

        Public Function GetTypeName() As String
            Return TypeName
        End Function

        Public Function GetTypeName2() As String
            Return TypeName
        End Function

        Public Function GetFirstSubFeature() As Object
            Return If(SubFeatures.Count = 0, Nothing, SubFeatures(0))
        End Function

        Public Function GetNextSubFeature() As Object
            Return NextOne
        End Function

        Public Function GetNextFeature() As Object
            Return NextOne
        End Function

        Public Function GetDefinition() As Object
            Return Definition
        End Function

        ''' <summary>The Sketch of a ProfileFeature.</summary>
        Public Function GetSpecificFeature2() As Object
            Return OwnSketch
        End Function

        Public Function Select2(ByVal Append As Boolean, ByVal Mark As Integer) As Boolean
            ' Mark is ignored in this stub; in SolidWorks it is stored with the selection so that
            ' the selection manager can filter by it.
            Return SelectionMgr.SelectIn(App, Me, Append)
        End Function
    End Class

    Public Class WizardHoleFeatureData2
        Friend Owner As Feature
        Public Property Standard2 As Integer
        Public Property [Type] As Integer
        Public Property ThreadDiameter As Double
        Public Property FastenerSize As String

        ''' <summary>The points of the hole's position sketches (its ProfileFeature sub-features).</summary>
        Public Function GetSketchPoints() As Object
            Dim points As New List(Of Object)
            For Each f As Feature In Owner.SubFeatures
                If f.OwnSketch IsNot Nothing Then points.AddRange(f.OwnSketch.Points)
            Next
            Return If(points.Count = 0, Nothing, points.ToArray())
        End Function
    End Class

    Public Class RevolveFeatureData2
        Public ReadOnly Property Axis As Object
            Get
                ' This stub returns a new, empty RefAxis on every read, whatever the model file
                ' holds; in SolidWorks the property gives the entity that the feature revolves
                ' around.
                Return New RefAxis
            End Get
        End Property
    End Class

    Public Class RefAxis
    End Class

    Public Class Sketch
        Friend Xform As MathTransform
        Friend Face As Face2
        Friend ThreeD As Boolean
        Friend ReadOnly Points As New List(Of SketchPoint)

        Public ReadOnly Property ModelToSketchTransform As MathTransform
            Get
                Return Xform
            End Get
        End Property

        Public Function Is3D() As Boolean
            Return ThreeD
        End Function

        ''' <summary>The face the sketch lies on, with RefType 2 (a face), or Nothing and 0.</summary>
        Public Function GetReferenceEntity(ByRef RefType As Integer) As Object
            RefType = If(Face Is Nothing, 0, 2)
            Return Face
        End Function
    End Class

    Public Class SketchPoint
        Friend Owner As Sketch
        Friend ReadOnly Relations As New List(Of SketchRelation)
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Public Function GetSketch() As Object
            Return Owner
        End Function

        Public Function GetRelations() As Object
            Return If(Relations.Count = 0, Nothing, Relations.ToArray())
        End Function

        Public Function GetRelationsCount() As Integer
            Return Relations.Count
        End Function
    End Class

    Public Class SketchRelation
        Friend RelationType As Integer
        Friend ReadOnly Entities As New List(Of Object)
        Friend ReadOnly Types As New List(Of Integer)

        Public Function GetRelationType() As Integer
            Return RelationType
        End Function

        Public Function GetDefinitionEntities() As Object
            Return If(Entities.Count = 0, Nothing, Entities.ToArray())
        End Function

        Public Function GetEntitiesType() As Object
            Return Types.ToArray()
        End Function
    End Class

    Public Class SketchSegment
        Friend Owner As Sketch

        Public Function GetSketch() As Object
            Return Owner
        End Function
    End Class

    Public Class SketchLine
        Inherits SketchSegment
    End Class

    Public Class SketchArc
        Inherits SketchSegment
    End Class

    Public Class SketchSpline
        Inherits SketchSegment
    End Class

    Public Class Entity
    End Class

    Public Class Face2
        Inherits Entity
        Friend NormalVector As Double()

        Public ReadOnly Property Normal As Object
            Get
                Return NormalVector.Clone()
            End Get
        End Property
    End Class

    Public Class MathUtility
        ''' <summary>A transform from 16 values in SolidWorks' layout; identity when ArrayDataIn is Nothing.</summary>
        Public Function CreateTransform(ByVal ArrayDataIn As Object) As Object
            Dim data() As Double = {1, 0, 0, 0, 1, 0, 0, 0, 1, 0, 0, 0, 1, 0, 0, 0}
            If ArrayDataIn IsNot Nothing Then CType(ArrayDataIn, Double()).CopyTo(data, 0)
            Return New MathTransform(data)
        End Function
    End Class

    ''' <summary>
    ''' SolidWorks' layout: rotation in 0-8 (a point p maps to p * R * scale + translation), translation
    ''' in 9-11, scale in 12.
    ''' </summary>
    Public Class MathTransform
        Private ReadOnly data As Double()

        Friend Sub New(ByVal values As Double())
            data = CType(values.Clone(), Double())
        End Sub

        Public ReadOnly Property ArrayData As Object
            Get
                Return data.Clone()
            End Get
        End Property

        ''' <summary>This transform followed by TransformObjIn, as a new transform.</summary>
        Public Function Multiply(ByVal TransformObjIn As Object) As Object
            Dim b() As Double = CType(CType(TransformObjIn, MathTransform).ArrayData, Double())
            Dim r(15) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 2
                    ' Row 3 is the translation, which b's rotation turns and scales before b's own is added.
                    For k As Integer = 0 To 2
                        r(i * 3 + j) += If(i = 3, data(9 + k) * b(12), data(i * 3 + k)) * b(k * 3 + j)
                    Next
                Next
            Next
            For j As Integer = 0 To 2
                r(9 + j) += b(9 + j)
            Next
            r(12) = data(12) * b(12)
            Return New MathTransform(r)
        End Function

        ''' <summary>The inverse, as a new transform; this one is left as it is.</summary>
        Public Function Inverse() As Object
            Dim m() As Double = data
            Dim det As Double = m(0) * (m(4) * m(8) - m(5) * m(7)) - m(1) * (m(3) * m(8) - m(5) * m(6)) + m(2) * (m(3) * m(7) - m(4) * m(6))
            Dim r(15) As Double
            r(0) = (m(4) * m(8) - m(5) * m(7)) / det : r(1) = (m(2) * m(7) - m(1) * m(8)) / det : r(2) = (m(1) * m(5) - m(2) * m(4)) / det
            r(3) = (m(5) * m(6) - m(3) * m(8)) / det : r(4) = (m(0) * m(8) - m(2) * m(6)) / det : r(5) = (m(2) * m(3) - m(0) * m(5)) / det
            r(6) = (m(3) * m(7) - m(4) * m(6)) / det : r(7) = (m(1) * m(6) - m(0) * m(7)) / det : r(8) = (m(0) * m(4) - m(1) * m(3)) / det
            r(12) = 1 / m(12)
            For j As Integer = 0 To 2
                r(9 + j) = -(m(9) * r(j) + m(10) * r(3 + j) + m(11) * r(6 + j)) * r(12)
            Next
            Return New MathTransform(r)
        End Function
    End Class

End Namespace
