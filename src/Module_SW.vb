' Provides SolidWorks helpers that classify parts and components, read metric thread sizes from
' text, and collect Hole Wizard holes together with their model-space positions and directions.
' Hole data is gathered either from an assembly's FeatureManager list (GetAssyHoleWiz,
' GetAssyHWizPoint) or from a component's feature chain (GetHoleWiz, GetHWizPoint). Each accepted
' hole becomes a tab-separated text row whose size comes from GetThreadM, which parses
' FastenerSize through GetThreadSize and GetNumOnly. Point positions and directions are produced
' by SetMatrixPoint and SetMatrixVec from sketch transforms, or from sketch relations through
' Get3DSketchVec and GetSketchNormal. CkBoxVect and CkLength then test those points against a
' reference box, and CkToolPart reads G_SWVER to pick its Document Manager key, so G_SWVER should
' hold the running version before that call.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swdocumentmgr
Imports SolidWorks.Interop.swconst
Imports System.Runtime.InteropServices
Imports System.Math
Imports System.IO

Module Module_SW
    Public swApplication As SldWorks
    ''' <summary>
    ''' Compared against 31, 30 and 29 in CkToolPart to choose the Document Manager key; for example
    ''' 30.5 takes the second branch, and 0 (never assigned) falls to the last one.
    ''' </summary>
    Public G_SWVER As Double
    ' 1 when ConnectToSW added the collection-kit menus, so that DisconnectFromSW removes them.
    Public g_AddinMenuSW As Integer

    ''' <summary>
    ''' Opens the file through the Document Manager without a running SolidWorks session and returns
    ''' its toolbox-part classification as an Integer, or -1 when the document cannot be opened.
    ''' </summary>
    Public Function CkToolPart(path As String) As Integer
        Dim ext As String
        Dim partType As Long
        Dim errors As Long
        Dim swDocMgr As SwDMApplication
        Dim swDoc As SwDMDocument
        Dim ToolboxPartType As SwDmToolboxPartType

        Dim licenceKey As String

        ' Branches run from the highest threshold down, so a value above 31 never reaches the
        ' later tests; values of 29 or lower use the same key as the preceding branch.
        If G_SWVER > 31 Then
            licenceKey = "YOUR_DOCMGR_LICENSE_KEY_V32"
        ElseIf G_SWVER > 30 Then
            licenceKey = "YOUR_DOCMGR_LICENSE_KEY_V31"
        ElseIf G_SWVER > 29 Then
            licenceKey = "YOUR_DOCMGR_LICENSE_KEY_V30"
        Else
            licenceKey = "YOUR_DOCMGR_LICENSE_KEY_V30"
        End If


        Dim classFactory As New SwDMClassFactory
        ' A new Document Manager application is created on every call, so repeated calls each pay
        ' the connection cost.
        swDocMgr = classFactory.GetApplication(licenceKey)
        ext = System.IO.Path.GetExtension(path)
        ' The extension is lowercased before matching, so ".SLDPRT" is treated like ".sldprt"; any
        ' other extension leaves partType at 0, which is passed to GetDocument unchanged.
        Select Case LCase(ext)
            Case Is = ".sldprt"
                partType = SwDmDocumentType.swDmDocumentPart
            Case Is = ".sldasm"
                partType = SwDmDocumentType.swDmDocumentAssembly
            Case Is = ".slddrw"
                partType = SwDmDocumentType.swDmDocumentDrawing
        End Select

        swDoc = swDocMgr.GetDocument(path, CInt(partType), True, errors)
        ' The classification is read before CloseDoc because swDoc must still be open; any open
        ' error returns -1 instead of a toolbox value.
        If errors = SwDmDocumentOpenError.swDmDocumentOpenErrorNone Then
            ToolboxPartType = swDoc.ToolboxPart
            swDoc.CloseDoc()
            Return ToolboxPartType
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Returns "JIS" or "ISO" when either text appears anywhere in data, compared
    ''' case-insensitively, or an empty string when neither does.
    ''' </summary>
    Public Function GetBtype(data As String) As String
        Dim msize As String = ""

        If InStr(UCase(data), "JIS") <> 0 Then
            msize = "JIS"
        End If
        ' Tested after JIS, so text containing both, such as "jis/iso", returns "ISO".
        If InStr(UCase(data), "ISO") <> 0 Then
            msize = "ISO"
        End If

        Return msize
    End Function

    ''' <summary>
    ''' Normalizes a metric designation into "M&lt;size&gt; x &lt;length&gt;"; for example "Bolt
    ''' M10x30L" splits to "10x30L", then to "10" and "30L", and GetNumOnly trims the length to give
    ''' "M10 x 30".
    ''' </summary>
    Public Function GetMSize(data As String) As String
        Dim msize As String = ""
        Dim adata(), sdata() As String

        ' Splits only on uppercase "M", and only the text between the first and second "M" is
        ' used; a string with no "M" returns an empty string.
        adata = Split(data, "M")
        If adata.Length > 1 Then
            ' A lowercase "x" is checked first, and the separator's case is kept in the result, so
            ' "M8X20" yields "M8 X 20".
            If InStr(adata(1), "x") > 0 Then
                sdata = Split(adata(1), "x")
                msize = "M" & Trim(sdata(0)) & " x " & GetNumOnly(Trim(sdata(1)))
            ElseIf InStr(adata(1), "X") > 0 Then
                sdata = Split(adata(1), "X")
                msize = "M" & Trim(sdata(0)) & " X " & GetNumOnly(Trim(sdata(1)))
            Else
                msize = "M" & Trim(adata(1))
            End If
        End If

        Return msize
    End Function

    ''' <summary>
    ''' Returns only the diameter digits after the first "M": "M10x1.5" gives "10" and "M8" gives
    ''' "8"; text after the diameter is cut off by GetNumOnly.
    ''' </summary>
    Public Function GetThreadSize(data As String) As String
        Dim msize As String = ""
        Dim adata(), sdata() As String

        adata = Split(data, "M")
        If adata.Length > 1 Then
            If InStr(adata(1), "x") > 0 Then
                sdata = Split(adata(1), "x")
                msize = GetNumOnly(Trim(sdata(0)))
            ElseIf InStr(adata(1), "X") > 0 Then
                sdata = Split(adata(1), "X")
                msize = GetNumOnly(Trim(sdata(0)))
            Else
                msize = GetNumOnly(Trim(adata(1)))
            End If
        End If

        Return msize
    End Function

    ''' <summary>
    ''' Returns True only when the component is visible, is not in suppression state 0 or 1, and
    ''' every ancestor passes the same tests through CktPareDoComp.
    ''' </summary>
    Public Function CktoDoComp(oComp As Component2) As Boolean
        Dim sts As Boolean = True
        Dim RES As Integer

        If oComp.IsHidden(False) = True Then
            sts = False
        End If
        ' States 0 and 1 reject the component; any other state leaves sts unchanged.
        RES = oComp.GetSuppression
        Select Case RES
            Case 0
                sts = False
            Case 1
                sts = False
        End Select
        ' The parent chain is walked only when the component itself passed, so hidden or rejected
        ' components skip the recursion.
        If sts = True Then
            sts = CktPareDoComp(oComp)
        End If

        Return sts
    End Function
    ''' <summary>
    ''' Recursively checks ancestors; a top-level component has no parent and returns True, which
    ''' ends the recursion.
    ''' </summary>
    Public Function CktPareDoComp(oComp As Component2) As Boolean
        Dim sts As Boolean = True
        Dim RES As Integer

        Dim oParent As Component2

        oParent = oComp.GetParent
        If oParent Is Nothing = False Then
            ' Recursing before testing oParent means ancestors are judged from the root down, and
            ' the first failing ancestor makes every lower level return False.
            sts = CktPareDoComp(oParent)
            If sts = True Then
                If oParent.IsHidden(False) = True Then
                    sts = False
                End If
                RES = oParent.GetSuppression
                Select Case RES
                    Case 0
                        sts = False
                    Case 1
                        sts = False
                End Select
            End If
        End If
        Return sts
    End Function
    ''' <summary>
    ''' Reports whether any unsuppressed feature of the part has a sub-feature whose type name is
    ''' COSMETICTHREAD, compared case-insensitively; only the direct sub-features of each feature
    ''' are looked at.
    ''' </summary>
    Public Function IsCosmeticThread(oPart As ModelDoc2) As Boolean
        Dim nFeats As Integer
        Dim n As Integer
        Dim pFeats As Object = Nothing
        Dim fType As String
        Dim ft As Feature
        Dim oFM As FeatureManager = Nothing
        Dim oSubFt As Feature = Nothing


        Try
            oFM = oPart.FeatureManager

            pFeats = oFM.GetFeatures(True)

            If Not pFeats Is Nothing Then
                nFeats = pFeats.length

                For n = 0 To nFeats - 1

                    ft = pFeats(n)
                    ' Sub-features of suppressed features are never examined, so a cosmetic thread
                    ' under a suppressed hole is not counted.
                    If ft.IsSuppressed = False Then
                        oSubFt = ft.GetFirstSubFeature

                        Do While Not oSubFt Is Nothing

                            fType = oSubFt.GetTypeName2
                            If fType.ToUpper = "COSMETICTHREAD" Then
                                ' Returns at the first match; the Finally block still runs and
                                ' clears the references.
                                Return True
                            End If
                            oSubFt = oSubFt.GetNextSubFeature
                        Loop
                    End If

                Next
            End If
            Return False
        Catch ex As Exception
            ' Any exception during the scan gives the same False as finding no thread.
            Return False

        Finally
            pFeats = Nothing
            oSubFt = Nothing
            oFM = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns a four-element array for the first unsuppressed Extrusion or Revolution feature: a
    ''' unit direction in elements 0 to 2 and the fourth value of the part box in element 3; returns
    ''' Nothing when neither feature type is found.
    ''' </summary>
    Public Function GetBoltVec(oPart As ModelDoc2) As Object()
        Dim n As Integer
        Dim nFeats As Integer
        Dim resArr() As Object = Nothing
        Dim oRevAxis As RefAxis
        Dim pFeats = Nothing
        Dim fType As String
        Dim oRevData As RevolveFeatureData2
        Dim ft As Feature
        Dim ExFt As Feature
        Dim oFM As FeatureManager
        Dim swPartDoc As PartDoc
        Dim oBox As Object
        Dim swSketch As Sketch
        Dim swXform As MathTransform 'sketch.ModelToSketchTransform
        Dim pData As Object
        Dim x, y, z As Double

        swPartDoc = oPart

        ' The box is read once up front; only its fourth value is used, for either feature type.
        oBox = swPartDoc.GetPartBox(True)

        oFM = oPart.FeatureManager
        pFeats = oFM.GetFeatures(True)
        If Not pFeats Is Nothing Then
            nFeats = pFeats.length
            For n = 0 To nFeats - 1

                ft = pFeats(n)
                If ft.IsSuppressed = False Then
                    fType = ft.GetTypeName
                    Select Case fType
                        Case "Extrusion"
                            ' For an extrusion, each ProfileFeature sub-feature is visited, and
                            ' when there are several the last one's result is kept.
                            ExFt = ft.GetFirstSubFeature
                            Do While Not ExFt Is Nothing
                                fType = ExFt.GetTypeName2
                                If fType = "ProfileFeature" Then
                                    swSketch = ExFt.GetSpecificFeature2
                                    ' Inverting the model-to-sketch transform maps the sketch's
                                    ' local Z axis (0,0,1) into model space, giving the extrusion
                                    ' direction.
                                    swXform = swSketch.ModelToSketchTransform
                                    swXform = swXform.Inverse()

                                    pData = swXform.ArrayData
                                    x = 0 : y = 0 : z = 1
                                    ReDim resArr(3)
                                    resArr = SetMatrixVec(x, y, z, pData)
                                    ' SetMatrixVec returns three elements; Preserve grows the
                                    ' array to four without losing them so the box value can be
                                    ' appended.
                                    ReDim Preserve resArr(3)
                                    resArr(3) = oBox(3)

                                End If
                                ExFt = ExFt.GetNextSubFeature

                            Loop

                            ' The loop stops after the first extrusion even if it had no profile
                            ' sub-feature, in which case resArr is still Nothing.
                            Exit For

                        Case "Revolution"
                            oRevData = ft.GetDefinition

                            oRevAxis = oRevData.Axis
                            ReDim resArr(3)

                            ' A revolved part always reports the fixed direction (-1, 0, 0),
                            ' whatever axis the revolve uses.
                            resArr(0) = -1.0
                            resArr(1) = 0
                            resArr(2) = 0
                            resArr(3) = oBox(3)

                            Exit For
                    End Select
                End If
            Next
        End If

        Return resArr
    End Function
    ''' <summary>
    ''' Collects every unsuppressed Hole Wizard feature in the document whose standard code is 9 or
    ''' 8 and whose thread size parses to a positive number, filling Data and owizAssy as parallel
    ''' arrays and returning how many were added.
    ''' </summary>
    Public Function GetAssyHoleWiz(oDoc As ModelDoc2, ByRef Data() As String, ByRef owizAssy() As Object) As Integer
        Dim n As Integer
        Dim nFeats As Integer
        Dim Count As Integer = 0
        Dim pFeats = Nothing
        Dim fType As String
        Dim ft As Feature
        Dim oFM As FeatureManager
        Dim strData As String
        Dim Msize As Double

        oFM = oDoc.FeatureManager
        pFeats = oFM.GetFeatures(True)
        If Not pFeats Is Nothing Then
            nFeats = pFeats.length
            For n = 0 To nFeats - 1

                ft = pFeats(n)
                If ft.IsSuppressed = False Then
                    fType = ft.GetTypeName
                    Select Case fType
                        Case "HoleWzd"
                            Dim swWHoleFeatData As WizardHoleFeatureData2
                            swWHoleFeatData = ft.GetDefinition()

                            strData = ""
                            ' Standard code 9 is labelled "JIS" and 8 "ISO"; holes with any other
                            ' code are skipped because strData stays empty.
                            If swWHoleFeatData.Standard2 = 9 Then
                                strData = "JIS"
                            End If
                            If swWHoleFeatData.Standard2 = 8 Then
                                strData = "ISO"
                            End If

                            If strData <> "" Then
                                Msize = GetThreadM(swWHoleFeatData)
                                ' GetThreadM returns 0 for hole types it does not handle or for
                                ' sizes it cannot parse, so those holes are dropped.
                                If Msize > 0 Then

                                    ' Both arrays grow by one in step, so Data(i) and owizAssy(i)
                                    ' always describe the same feature; a row looks like
                                    ' "Hole1<TAB>JIS<TAB>M10".
                                    ReDim Preserve Data(Count)
                                    ReDim Preserve owizAssy(Count)
                                    Data(Count) = ft.Name & vbTab & strData & vbTab & "M" & Msize.ToString
                                    owizAssy(Count) = ft
                                    Count = Count + 1
                                End If
                            End If
                    End Select

                End If
            Next


        End If

        ' When no hole qualifies, 0 is returned and the caller's arrays are left untouched.
        Return Count
    End Function

    ''' <summary>
    ''' Like GetAssyHoleWiz, but emits one entry per sketch point of each qualifying hole, storing
    ''' its model-space position and direction in oPointD; a hole placed at four points adds four
    ''' rows with identical text.
    ''' </summary>
    Public Function GetAssyHWizPoint(swapp As SldWorks, oDoc As ModelDoc2, ByRef Data() As String, ByRef oPointD(,) As Object) As Integer
        Dim n As Integer
        Dim nFeats As Integer
        Dim Count As Integer = 0

        Dim pFeats = Nothing
        Dim fType As String
        Dim ft As Feature
        Dim oFM As FeatureManager
        Dim swWHoleFeatData As WizardHoleFeatureData2
        Dim strData As String
        Dim Msize As Double

        Dim pSketchPoint As Object
        Dim ii As Integer
        Dim CountxSketchPoint As Integer
        Dim swSketchPoint As SketchPoint
        Dim swSketch As Sketch
        Dim swXform As MathTransform 'sketch.ModelToSketchTransform
        Dim swEntity As Entity
        Dim reftype As Integer
        Dim pData As Object
        Dim Xpnt, Ypnt, Zpnt As Double
        Dim xVec, yVec, zVec As Double
        Dim swFace As Face2
        Dim NormalVector As Object
        Dim face_x, face_y, face_z As Double
        Dim res() As Object

        Dim swMathUtil As MathUtility

        oFM = oDoc.FeatureManager
        pFeats = oFM.GetFeatures(True)
        If Not pFeats Is Nothing Then
            nFeats = pFeats.length
            For n = 0 To nFeats - 1

                ft = pFeats(n)
                If ft.IsSuppressed = False Then
                    fType = ft.GetTypeName
                    Select Case fType
                        Case "HoleWzd"
                            swWHoleFeatData = ft.GetDefinition()

                            strData = ""
                            If swWHoleFeatData.Standard2 = 9 Then
                                strData = "JIS"
                            End If
                            If swWHoleFeatData.Standard2 = 8 Then
                                strData = "ISO"
                            End If

                            If strData <> "" Then
                                Msize = GetThreadM(swWHoleFeatData)
                                If Msize > 0 Then
                                    pSketchPoint = swWHoleFeatData.GetSketchPoints()
                                    CountxSketchPoint = pSketchPoint.length
                                    For ii = 0 To CountxSketchPoint - 1

                                        ReDim Preserve Data(Count)
                                        ' Entries are laid out as (field, index) because ReDim
                                        ' Preserve can only resize the last dimension; rows 0 to 2
                                        ' hold the position and rows 3 to 5 the direction.
                                        ReDim Preserve oPointD(5, Count)
                                        Data(Count) = ft.Name & vbTab & strData & vbTab & "M" & Msize.ToString
                                        ReDim res(2)
                                        swMathUtil = swapp.GetMathUtility()
                                        swXform = swMathUtil.CreateTransform(Nothing)

                                        swSketchPoint = pSketchPoint(ii)
                                        ' Sketch point coordinates are in sketch space for a 2D
                                        ' sketch, so they are replaced below before being stored.
                                        Xpnt = swSketchPoint.X
                                        Ypnt = swSketchPoint.Y
                                        Zpnt = swSketchPoint.Z
                                        swSketch = swSketchPoint.GetSketch
                                        ' Points in a 2D sketch are stored in sketch space. They
                                        ' are moved to model space with the inverse of
                                        ' ModelToSketchTransform, and the direction is taken from
                                        ' the normal of the sketch's reference face or plane.
                                        If swSketch.Is3D() = False Then
                                            swXform = swSketch.ModelToSketchTransform
                                            swXform = swXform.Inverse()
                                            pData = swXform.ArrayData

                                            res = SetMatrixPoint(Xpnt, Ypnt, Zpnt, pData)
                                            Xpnt = res(0)
                                            Ypnt = res(1)
                                            Zpnt = res(2)
                                            pData = swXform.ArrayData
                                            swEntity = swSketch.GetReferenceEntity(reftype)
                                            ' A reference type of 2 means the sketch sits on an
                                            ' entity that is handled as a Face2, and that face's
                                            ' normal becomes the hole direction.
                                            If reftype = 2 Then
                                                swFace = swEntity

                                                NormalVector = swFace.Normal
                                                face_x = NormalVector(0)
                                                face_y = NormalVector(1)
                                                face_z = NormalVector(2)

                                            Else
                                                ' Otherwise the sketch's Z axis is carried into
                                                ' model space with the same inverted transform, then
                                                ' normalized.
                                                res = SetMatrixVec(0, 0, 1, pData)
                                                face_x = res(0) : face_y = res(1) : face_z = res(2)
                                            End If
                                            xVec = face_x : yVec = face_y : zVec = face_z
                                        Else
                                            ' Points in a 3D sketch have no single sketch plane,
                                            ' so the direction is taken from the entities the
                                            ' point is related to.
                                            res = Get3DSketchVec(swapp, swSketchPoint, 0)
                                            xVec = res(0)
                                            yVec = res(1)
                                            zVec = res(2)

                                        End If
                                        ' Position and direction are written into column Count,
                                        ' matching Data(Count).
                                        oPointD(0, Count) = Xpnt
                                        oPointD(1, Count) = Ypnt
                                        oPointD(2, Count) = Zpnt


                                        oPointD(3, Count) = xVec
                                        oPointD(4, Count) = yVec
                                        oPointD(5, Count) = zVec

                                        Count = Count + 1
                                    Next


                                End If


                            End If
                    End Select

                End If
            Next


        End If

        Return Count
    End Function

    ''' <summary>
    ''' Component-level version of GetAssyHoleWiz: it walks the component's own feature chain and
    ''' returns the matching rows and features in parallel arrays, along with their count.
    ''' </summary>
    Public Function GetHoleWiz(oComp As Component2, ByRef Data() As String, ByRef owizComp() As Object) As Integer
        Dim Count As Integer = 0
        Dim ft As Feature
        Dim fType As String
        Dim strData As String
        Dim swWHoleFeatData As WizardHoleFeatureData2
        Dim Msize As Double


        ' FirstFeature and GetNextFeature follow the component's feature chain one link at a time
        ' instead of taking a FeatureManager list.
        ft = oComp.FirstFeature()
        Do While Not ft Is Nothing

            fType = ft.GetTypeName2()

            ' Suppressed features are passed over, but the walk continues to the next feature.
            If ft.IsSuppressed = False Then
                Select Case fType
                    Case "HoleWzd"
                        swWHoleFeatData = ft.GetDefinition()

                        strData = ""
                        If swWHoleFeatData.Standard2 = 9 Then
                            strData = "JIS"
                        End If
                        If swWHoleFeatData.Standard2 = 8 Then
                            strData = "ISO"
                        End If

                        If strData <> "" Then
                            Msize = GetThreadM(swWHoleFeatData)
                            If Msize > 0 Then

                                ReDim Preserve Data(Count)
                                ReDim Preserve owizComp(Count)
                                Data(Count) = ft.Name & vbTab & strData & vbTab & "M" & Msize.ToString
                                owizComp(Count) = ft
                                Count = Count + 1
                            End If
                        End If
                End Select
            End If

            ft = ft.GetNextFeature()
        Loop

        Return Count
    End Function

    ''' <summary>
    ''' Component-level version of GetAssyHWizPoint; it produces the same row text and the same
    ''' six-field point entries, but walks the component's feature chain.
    ''' </summary>
    Public Function GetHWizPoint(swapp As SldWorks, oComp As Component2, ByRef Data() As String, ByRef oPointD(,) As Object) As Integer
        Dim Count As Integer = 0
        Dim ft As Feature
        Dim fType As String
        Dim strData As String
        Dim swWHoleFeatData As WizardHoleFeatureData2
        Dim Msize As Double
        Dim pSketchPoint As Object
        Dim ii As Integer
        Dim CountxSketchPoint As Integer
        Dim swSketchPoint As SketchPoint
        Dim swSketch As Sketch
        Dim swXform As MathTransform 'sketch.ModelToSketchTransform
        Dim swEntity As Entity
        Dim reftype As Integer
        Dim pData As Object
        Dim Xpnt, Ypnt, Zpnt As Double
        Dim xVec, yVec, zVec As Double
        Dim swFace As Face2
        Dim NormalVector As Object
        Dim face_x, face_y, face_z As Double
        Dim res() As Object
        Dim swMathUtil As MathUtility
        ft = oComp.FirstFeature()
        Do While Not ft Is Nothing

            fType = ft.GetTypeName2()

            If ft.IsSuppressed = False Then
                Select Case fType
                    Case "HoleWzd"
                        swWHoleFeatData = ft.GetDefinition()

                        strData = ""
                        If swWHoleFeatData.Standard2 = 9 Then
                            strData = "JIS"
                        End If
                        If swWHoleFeatData.Standard2 = 8 Then
                            strData = "ISO"
                        End If

                        If strData <> "" Then
                            Msize = GetThreadM(swWHoleFeatData)
                            If Msize > 0 Then
                                ' Each sketch point of the hole becomes its own entry, so Count
                                ' can rise by more than one per feature.
                                pSketchPoint = swWHoleFeatData.GetSketchPoints()
                                CountxSketchPoint = pSketchPoint.length
                                For ii = 0 To CountxSketchPoint - 1

                                    ReDim Preserve Data(Count)
                                    ' Only the second dimension grows, which is the only one ReDim
                                    ' Preserve may change.
                                    ReDim Preserve oPointD(5, Count)
                                    Data(Count) = ft.Name & vbTab & strData & vbTab & "M" & Msize.ToString
                                    ReDim res(2)
                                    swMathUtil = swapp.GetMathUtility()
                                    swXform = swMathUtil.CreateTransform(Nothing)

                                    swSketchPoint = pSketchPoint(ii)
                                    Xpnt = swSketchPoint.X
                                    Ypnt = swSketchPoint.Y
                                    Zpnt = swSketchPoint.Z
                                    swSketch = swSketchPoint.GetSketch
                                    ' 2D sketch points are moved to model space and take the face
                                    ' normal or the sketch Z axis as their direction; 3D sketch
                                    ' points take their direction from relations.
                                    If swSketch.Is3D() = False Then
                                        swXform = swSketch.ModelToSketchTransform
                                        swXform = swXform.Inverse()
                                        pData = swXform.ArrayData

                                        res = SetMatrixPoint(Xpnt, Ypnt, Zpnt, pData)
                                        Xpnt = res(0)
                                        Ypnt = res(1)
                                        Zpnt = res(2)
                                        pData = swXform.ArrayData
                                        swEntity = swSketch.GetReferenceEntity(reftype)
                                        If reftype = 2 Then
                                            swFace = swEntity

                                            NormalVector = swFace.Normal
                                            face_x = NormalVector(0)
                                            face_y = NormalVector(1)
                                            face_z = NormalVector(2)

                                        Else
                                            res = SetMatrixVec(0, 0, 1, pData)
                                            face_x = res(0) : face_y = res(1) : face_z = res(2)
                                        End If
                                        xVec = face_x : yVec = face_y : zVec = face_z
                                    Else
                                        res = Get3DSketchVec(swapp, swSketchPoint, 0)
                                        xVec = res(0)
                                        yVec = res(1)
                                        zVec = res(2)

                                    End If
                                    ' Column Count receives the position in rows 0 to 2 and the
                                    ' direction in rows 3 to 5.
                                    oPointD(0, Count) = Xpnt
                                    oPointD(1, Count) = Ypnt
                                    oPointD(2, Count) = Zpnt


                                    oPointD(3, Count) = xVec
                                    oPointD(4, Count) = yVec
                                    oPointD(5, Count) = zVec

                                    Count = Count + 1
                                Next


                            End If


                        End If
                End Select

            End If

            ft = ft.GetNextFeature()
        Loop

        Return Count
    End Function

    ''' <summary>
    ''' Finds a direction for a 3D sketch point by scanning its relations: a related plane gives
    ''' that face's normal directly, and a related point, line, arc or spline gives the normal of
    ''' the sketch that owns the entity.
    ''' </summary>
    Public Function Get3DSketchVec(swapp As SldWorks, swPoint As SketchPoint, n As Integer) As Object
        Dim nRel As Integer
        Dim pData As Object
        Dim oData As Object
        Dim oType As Object
        Dim iType As Integer
        Dim ArrReturn(2) As Object
        Dim ii As Integer
        Dim swRel As SketchRelation
        Dim swEntity As Object
        Dim swSketchArc As SketchArc
        Dim swSketchLine As SketchLine
        Dim swSketchPoint As SketchPoint
        Dim swSketch As Sketch
        Dim swSketchSpline As SketchSpline

        ' When the point has no relations, the loop is skipped and three empty elements are
        ' returned.
        pData = swPoint.GetRelations()
        nRel = swPoint.GetRelationsCount
        If nRel > 0 Then
            For Each swRel In pData
                iType = swRel.GetRelationType()
                oData = swRel.GetDefinitionEntities()
                oType = swRel.GetEntitiesType()
                If Not oData Is Nothing Then
                    ii = -1
                    ' ii tracks the position within oData so that oType(ii) gives the type of the
                    ' current entity; the two arrays are assumed to run in the same order.
                    For Each swEntity In oData
                        ii = ii + 1
                        iType = oType(ii)
                        If iType = swSketchRelationEntityTypes_e.swSketchRelationEntityType_Plane Then
                            ' A plane entity is treated as a Face2, and its normal is returned at
                            ' once.
                            Dim swFace As Face2 = swEntity
                            Dim NormVector As Object

                            NormVector = swFace.Normal

                            ArrReturn(0) = NormVector(0)
                            ArrReturn(1) = NormVector(1)
                            ArrReturn(2) = NormVector(2)
                            Return ArrReturn
                        ElseIf iType = swSketchRelationEntityTypes_e.swSketchRelationEntityType_Point Then
                            swSketchPoint = swEntity
                            swSketch = swSketchPoint.GetSketch()
                            ' GetSketchNormal always returns a three-element array, so the test
                            ' passes and the first related point, line, arc or spline ends the
                            ' search, even when that sketch is not on a face and the elements are
                            ' empty.
                            ArrReturn = GetSketchNormal(swapp, swSketch)
                            If Not ArrReturn Is Nothing Then
                                Return ArrReturn
                            End If

                        ElseIf iType = swSketchRelationEntityTypes_e.swSketchRelationEntityType_Line Then
                            swSketchLine = swEntity
                            swSketch = swSketchLine.GetSketch()
                            ArrReturn = GetSketchNormal(swapp, swSketch)
                            If Not ArrReturn Is Nothing Then
                                Return ArrReturn
                            End If
                        ElseIf iType = swSketchRelationEntityTypes_e.swSketchRelationEntityType_Arc Then
                            swSketchArc = swEntity
                            swSketch = swSketchArc.GetSketch()
                            ArrReturn = GetSketchNormal(swapp, swSketch)
                            If Not ArrReturn Is Nothing Then
                                Return ArrReturn
                            End If

                        ElseIf iType = swSketchRelationEntityTypes_e.swSketchRelationEntityType_Spline Then
                            swSketchSpline = swEntity
                            swSketch = swSketchSpline.GetSketch()
                            ArrReturn = GetSketchNormal(swapp, swSketch)
                            If Not ArrReturn Is Nothing Then
                                Return ArrReturn
                            End If

                        End If

                    Next
                End If
            Next
        End If
        Return ArrReturn
    End Function

    ''' <summary>
    ''' Returns the normal of the face the sketch lies on; when the sketch is not on a face, the
    ''' three elements are left empty (Nothing).
    ''' </summary>
    Public Function GetSketchNormal(swapp As SldWorks, swSketch As Sketch) As Object()
        Dim NormalVector As Object
        Dim Res(2) As Object
        Dim reftype As Integer
        Dim swRefEntity As Entity

        swRefEntity = swSketch.GetReferenceEntity(reftype)
        ' Only reference type 2 is read as a face; planes and other references fall to the empty
        ' result.
        If reftype = 2 Then
            Dim swfaceObj As Face2 = swRefEntity

            NormalVector = swfaceObj.Normal

            Res(0) = NormalVector(0)
            Res(1) = NormalVector(1)
            Res(2) = NormalVector(2)

            Return Res
        Else
            Return Res

        End If
    End Function

    ''' <summary>
    ''' Returns a thread diameter only for the Hole Wizard types listed below; every other type
    ''' yields 0, and callers skip holes for which 0 comes back.
    ''' </summary>
    Public Function GetThreadM(swWhole As WizardHoleFeatureData2) As Double
        Dim ms As Double = 0
        ' ThreadDiameter is used only as a gate: a non-zero value for one of these types lets the
        ' size be parsed from FastenerSize.
        Select Case swWhole.Type

            Case 31
                ms = swWhole.ThreadDiameter
            Case 32
                ms = swWhole.ThreadDiameter
            Case 33
                ms = swWhole.ThreadDiameter
            Case 34
                ms = swWhole.ThreadDiameter
            Case 35
                ms = swWhole.ThreadDiameter
            Case 36
                ms = swWhole.ThreadDiameter
            Case 46
                ms = swWhole.ThreadDiameter
            Case 47
                ms = swWhole.ThreadDiameter
            Case 48
                ms = swWhole.ThreadDiameter
            Case 49
                ms = swWhole.ThreadDiameter
            Case 50
                ms = swWhole.ThreadDiameter
            Case 51
                ms = swWhole.ThreadDiameter
            Case 52
                ms = swWhole.ThreadDiameter
            Case 53
                ms = swWhole.ThreadDiameter
            Case 54
                ms = swWhole.ThreadDiameter
            Case 55
                ms = swWhole.ThreadDiameter

        End Select

        If ms > 0 Then
            Dim ss As String
            ' The number comes from the size text rather than from ThreadDiameter; for example
            ' "M10x1.25" becomes "10" and then 10, while text without an uppercase "M" parses to 0
            ' through Val.
            ss = swWhole.FastenerSize
            ss = GetThreadSize(ss)
            ms = Val(ss)

        End If
        Return ms
    End Function



    ''' <summary>
    ''' Returns the indexes of the points whose direction matches the box's direction when seen from
    ''' the box origin, within 0.005; returns Nothing when none match.
    ''' </summary>
    Public Function CkBoxVect(oBox As Object, oPointx() As Object, oPointy() As Object, oPointz() As Object, oVecX() As Object, oVecY() As Object, oVecZ() As Object) As Integer()
        Dim spImp As Double = 0.005
        Dim dx, dy, dz, d As Double
        Dim res_dis As Double
        Dim OrgP As Object
        Dim VecP As Object
        Dim n As Integer
        Dim Count As Integer
        Dim xpp, ypp, zpp, dirx, diry, dirz As Double
        Dim xppt, yppt, zppt, diffMm As Double
        Dim RemX As Object
        Dim RemZ As Double

        Dim oResult() As Integer = Nothing

        ' oBox holds a reference point in elements 0 to 2, scaled by 1000 like the point
        ' coordinates, and a direction in elements 3 to 5; element 6 is read but does not affect
        ' the result.
        dx = oBox(0) * 1000
        dy = oBox(1) * 1000
        dz = oBox(2) * 1000
        xppt = oBox(3) : yppt = oBox(4) : zppt = oBox(5)
        diffMm = oBox(6)

        For n = 0 To oPointx.Length - 1
            xpp = oPointx(n) * 1000
            ypp = oPointy(n) * 1000
            zpp = oPointz(n) * 1000

            dirx = oVecX(n)
            diry = oVecY(n)
            dirz = oVecZ(n)

            ' OrgP is the unit vector pointing from the hole point to the box point.
            OrgP = GetOrgPoint(dx, dy, dz, xpp, ypp, zpp)
            ' VecP is the box direction normalized.
            VecP = GetVecPoint(0.0, 0.0, 0.0, xppt, yppt, zppt)
            ' RemX is the normalized sum of OrgP and the hole direction.
            RemX = GetVecPoint(OrgP(0), OrgP(1), OrgP(2), dirx, diry, dirz)
            RemZ = GetDistans(VecP(0), VecP(1), VecP(2), RemX(0), RemX(1), RemX(2))
            res_dis = GetDistans(VecP(0), VecP(1), VecP(2), OrgP(0), OrgP(1), OrgP(2))

            d = Abs(res_dis - RemZ)
            ' Worked case: box point (0,0,0), hole at (0,0,-0.01) with direction (0,0,1), box
            ' direction (0,0,1) gives OrgP=(0,0,1), VecP=(0,0,1), RemX=(0,0,1), so both distances
            ' are 0 and index n is accepted.
            If d < spImp Then
                ReDim Preserve oResult(Count)
                oResult(Count) = n
                Count = Count + 1
            End If


        Next
        Return oResult
    End Function
    ''' <summary>
    ''' Returns the unit vector of (d1-d4, d2-d5, d3-d6), that is, the direction from the second
    ''' point to the first.
    ''' </summary>
    Public Function GetOrgPoint(d1 As Double, d2 As Double, d3 As Double, d4 As Double, d5 As Double, d6 As Double) As Double()
        Dim res_x As Double
        Dim res_y As Double
        Dim res_z As Double
        Dim d As Double
        Dim res(2) As Double

        res_x = d1 - d4
        res_y = d2 - d5
        res_z = d3 - d6

        ' When the two points coincide, d is 0 and the Double divisions give NaN components
        ' instead of raising an error.
        d = Math.Sqrt(Math.Pow(res_x, 2) + Math.Pow(res_y, 2) + Math.Pow(res_z, 2))

        res(0) = (res_x / d) : res(1) = (res_y / d) : res(2) = (res_z / d)

        Return res
    End Function
    ''' <summary>
    ''' Returns the unit vector of the sum of the two triples, which gives the bisector direction
    ''' when both inputs are unit vectors.
    ''' </summary>
    Public Function GetVecPoint(d1 As Double, d2 As Double, d3 As Double, d4 As Double, d5 As Double, d6 As Double) As Double()
        Dim res_x As Double
        Dim res_y As Double
        Dim res_z As Double
        Dim d As Double
        Dim res(2) As Double

        res_x = d1 + d4
        res_y = d2 + d5
        res_z = d3 + d6

        d = Math.Sqrt(Math.Pow(res_x, 2) + Math.Pow(res_y, 2) + Math.Pow(res_z, 2))

        res(0) = (res_x / d) : res(1) = (res_y / d) : res(2) = (res_z / d)

        Return res
    End Function

    ''' <summary>
    ''' Euclidean distance between (d1,d2,d3) and (d4,d5,d6).
    ''' </summary>
    Public Function GetDistans(d1 As Double, d2 As Double, d3 As Double, d4 As Double, d5 As Double, d6 As Double) As Double
        Dim d As Double = 0
        d = Math.Sqrt(Math.Pow((d4 - d1), 2) + Math.Pow((d5 - d2), 2) + Math.Pow((d6 - d3), 2))

        Return d
    End Function

    ''' <summary>
    ''' Returns 1 when the point lies strictly closer to the box point in elements 0 to 2 than the
    ''' radius stored in element 6, and -1 otherwise; no unit scaling is applied, so the inputs must
    ''' share units.
    ''' </summary>
    Public Function CkLength(oBox As Object, oPointx As Object, oPointy As Object, oPointz As Object) As Integer
        Dim spImp As Double = 0
        Dim res_dis As Double
        Dim BoxSize As Double
        Dim reSult As Integer = -1

        BoxSize = CDbl(oBox(6))

        res_dis = GetDistans(CDbl(oBox(0)), CDbl(oBox(1)), CDbl(oBox(2)), CDbl(oPointx), CDbl(oPointy), CDbl(oPointz))

        ' For example, box point (0,0,0) with radius 0.01 and point (0.003,0.004,0) gives a
        ' distance of 0.005, which is accepted; a distance exactly equal to the radius is rejected
        ' because spImp is 0.
        If res_dis < (BoxSize + spImp) Then
            'Accept Part
            reSult = 1
        End If

        Return reSult
    End Function


    ''' <summary>
    ''' Transforms a point stored in oObj(0..2) and a direction stored in oObj(3..5) with a
    ''' MathTransform ArrayData, overwriting oObj in place and also returning it.
    ''' </summary>
    Public Function SetMatrix(oObj, Xform) As Object
        Dim dxx, dxy, dxz As Double
        Dim dsq As Double
        'xx*x-y*01 - xz*11
        dxx = oObj(0) * Xform(0) + oObj(1) * Xform(3) + oObj(2) * Xform(6) + Xform(9)
        'xy*x - y*yy - xz*51
        dxy = oObj(0) * Xform(1) + oObj(1) * Xform(4) + oObj(2) * Xform(7) + Xform(10)
        'xz*x - y*zy - xz*z1
        dxz = oObj(0) * Xform(2) + oObj(1) * Xform(5) + oObj(2) * Xform(8) + Xform(11)

        ' The point is written back before the direction is computed; the direction terms read
        ' only elements 3 to 5, so the order does not affect them.
        oObj(0) = dxx : oObj(1) = dxy : oObj(2) = dxz

        ' Directions use rotation elements 0 to 8 only, without the translation in 9 to 11.
        dxx = oObj(3) * Xform(0) + oObj(4) * Xform(3) + oObj(5) * Xform(6)

        dxy = oObj(3) * Xform(1) + oObj(4) * Xform(4) + oObj(5) * Xform(7)

        dxz = oObj(3) * Xform(2) + oObj(4) * Xform(5) + oObj(5) * Xform(8)

        dsq = Math.Sqrt(Math.Pow(dxx, 2) + Math.Pow(dxy, 2) + Math.Pow(dxz, 2))

        ' The direction is renormalized so that any scaling in the rotation block does not change
        ' its length.
        oObj(3) = dxx / dsq
        oObj(4) = dxy / dsq
        oObj(5) = dxz / dsq

        Return oObj
    End Function

    ''' <summary>
    ''' Applies rotation elements 0 to 8 and translation 9 to 11 of ArrayData to one point and
    ''' returns a new three-element array; elements beyond 11 are not used.
    ''' </summary>
    Public Function SetMatrixPoint(oObjX, oObjY, oObjZ, Xform) As Object
        Dim dxx, dxy, dxz As Double
        Dim res()
        ReDim res(2)
        'xx*x-y*01 - xz*11
        dxx = oObjX * Xform(0) + oObjY * Xform(3) + oObjZ * Xform(6) + Xform(9)
        'xy*x - y*yy - xz*51
        dxy = oObjX * Xform(1) + oObjY * Xform(4) + oObjZ * Xform(7) + Xform(10)
        'xz*x - y*zy - xz*z1
        dxz = oObjX * Xform(2) + oObjY * Xform(5) + oObjZ * Xform(8) + Xform(11)

        res(0) = dxx : res(1) = dxy : res(2) = dxz

        Return res
    End Function

    ''' <summary>
    ''' Rotates a direction by elements 0 to 8 of ArrayData, ignoring translation, and returns it
    ''' normalized; with an identity transform, (0,0,1) comes back unchanged.
    ''' </summary>
    Public Function SetMatrixVec(oObjX, oObjY, oObjZ, Xform) As Object

        Dim dxx, dxy, dxz, dsq As Double
        Dim res(2)


        'xx*x-y*01 - xz*11
        dxx = oObjX * Xform(0) + oObjY * Xform(3) + oObjZ * Xform(6)
        'xy*x - y*yy - xz*51
        dxy = oObjX * Xform(1) + oObjY * Xform(4) + oObjZ * Xform(7)
        'xz*x - y*zy - xz*z1
        dxz = oObjX * Xform(2) + oObjY * Xform(5) + oObjZ * Xform(8)

        ' A zero input vector makes dsq 0, so the components become NaN.
        dsq = Math.Sqrt(Math.Pow(dxx, 2) + Math.Pow(dxy, 2) + Math.Pow(dxz, 2))

        res(0) = dxx / dsq
        res(1) = dxy / dsq
        res(2) = dxz / dsq

        Return res
    End Function

    ''' <summary>
    ''' Returns the leading run of digits and decimal points and stops at the first other character:
    ''' "30L" gives "30", "1.25 mm" gives "1.25", and "M10" gives an empty string because the first
    ''' character already stops the scan.
    ''' </summary>
    Public Function GetNumOnly(n As String) As String
        Dim strReturn As String = ""
        Dim ii As Integer
        Dim Size As Integer
        Dim s1 As String

        Size = n.Length
        For ii = 1 To Size
            s1 = Mid(n, ii, 1)
            Select Case s1
                Case Is = "0"
                    strReturn = strReturn & s1
                Case Is = "1"
                    strReturn = strReturn & s1
                Case Is = "2"
                    strReturn = strReturn & s1
                Case Is = "3"
                    strReturn = strReturn & s1
                Case Is = "4"
                    strReturn = strReturn & s1
                Case Is = "5"
                    strReturn = strReturn & s1
                Case Is = "6"
                    strReturn = strReturn & s1
                Case Is = "7"
                    strReturn = strReturn & s1
                Case Is = "8"
                    strReturn = strReturn & s1
                Case Is = "9"
                    strReturn = strReturn & s1
                Case Is = "." 'ถ้าพบจุดทศนิยม ให้ใส่ลงไปด้วย
                    strReturn = strReturn & s1
                ' A space, a sign or any other character ends the scan, so digits after it are
                ' never collected.
                Case Is = " "
                    Exit For
                Case Is = "+", "-"
                    Exit For
                Case Else
                    Exit For
            End Select
        Next

        Return strReturn
    End Function
    Public Function marume(A As Double, I As Integer) As Double
        Dim c As Double
        Dim val_d As Double

        c = 10 ^ I
        ' Int floors toward negative infinity, so negative halves round upward: -1.25 with I=1
        ' gives Int(-12)=-12, which becomes -1.2.
        val_d = Int(A * c + 0.5) / c
        Return val_d
    End Function

    ''' <summary>
    ''' Returns the folder that contains the running assembly, not the current working directory.
    ''' </summary>
    Public Function GetAppPath() As String
        Return Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function


End Module
