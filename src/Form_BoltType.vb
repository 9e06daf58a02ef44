' Checks the active SolidWorks assembly for toolbox bolts and hole-wizard holes, and finds bolts
' whose thread size differs from the hole they sit in. Each button handler rereads the assembly
' from scratch: one lists qualifying bolts, one lists holes, and one moves bolt extents and hole
' points into a common space, pairs them, and lists mismatches. All three share ListView1. Each
' list routine clears it, rebuilds the columns and fills rows from tab-separated strings. The
' matching components or hole features are then added to the document selection so they show
' highlighted. Every handler first requires an assembly and clears the current selection, so only
' the latest result stays highlighted.
Imports System.IO
Imports System.Math
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swdocumentmgr
Public Class Form_BoltType

    Private Sub Form_BoltType_Load(ByVal sender As System.Object, _
          ByVal e As System.EventArgs) Handles Me.Load
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, _
           ByVal e As System.EventArgs) Handles Button1.Click
        '閉じる
        Me.Close()
    End Sub

    ''' <summary>
    ''' Lists toolbox bolts that pass a chain of filters (Toolbox component, CktoDoComp, JIS or ISO
    ''' standard, an "M" in the configuration, a cosmetic thread, name test). The kept rows are then
    ''' highlighted. The warning is shown only when the assembly has no toolbox components at all.
    ''' If components exist but none pass, the list shows headers only and nothing is selected.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles Button2.Click
        'ボルト認識確認
        Dim i, intRet, intBoltCount As Integer
        Dim oComps As Object
        Dim strConfig, strName, strStandard As String
        Dim strData() As String = Nothing
        Dim oBolts() As Object = Nothing
        Dim oCom As Component2
        Dim oPartDoc As PartDoc
        Dim oToolBolts() As Object

        Dim oDoc As ModelDoc2
        Dim oAssy As AssemblyDoc

        oDoc = swApplication.ActiveDoc
        If oDoc.GetType <> swDocumentTypes_e.swDocASSEMBLY Then
            MsgBox("アセンブリではありません")
            oDoc = Nothing
            Exit Sub
        End If

        '選択状態をクリア
        oDoc.ClearSelection2(True)
        Me.Cursor = Cursors.WaitCursor

        oAssy = oDoc
        ' False asks for components at every level, so parts inside sub-assemblies are checked
        ' too.
        oComps = oAssy.GetComponents(False)

        oToolBolts = GetToolBolt(oComps)
        If Not (oToolBolts Is Nothing) Then
            intBoltCount = oToolBolts.Length
            intRet = 0
            For i = 0 To intBoltCount - 1
                oCom = oToolBolts(i)
                strName = oCom.Name2
                If CktoDoComp(oCom) = True Then
                    strStandard = GetBtype(strName)
                    If strStandard = "JIS" Or strStandard = "ISO" Then
                        strConfig = oCom.ReferencedConfiguration
                        ' The "M" must sit after the first character. For "ABM10" IndexOf gives 2
                        ' and passes. For "M10" it gives 0 and the component is skipped.
                        If strConfig.IndexOf("M") > 0 Then
                            oPartDoc = oCom.GetModelDoc
                            If IsCosmeticThread(oPartDoc) = True Then
                                ' Keeps names with no "nut" (IndexOf gives -1) and names where
                                ' "nut" is the very first text (0). "Bolt-nut" gives 5 and is
                                ' dropped.
                                If strName.IndexOf("nut", StringComparison.OrdinalIgnoreCase) <= 0 Then
                                    ' strData and oBolts grow together, so row intRet in the list
                                    ' and component intRet in the highlight set are the same bolt.
                                    ReDim Preserve strData(intRet)
                                    ReDim Preserve oBolts(intRet)
                                    strData(intRet) = strName
                                    '規格 追加
                                    strData(intRet) = strData(intRet) & vbTab & strStandard
                                    'サイズ
                                    strConfig = oCom.ReferencedConfiguration
                                    ' Row format is name, standard, size, separated by tabs.
                                    ' SetListViewBolt reads exactly these three fields.
                                    strData(intRet) = strData(intRet) & vbTab & GetMSize(strConfig)
                                    oBolts(intRet) = oCom
                                    intRet = intRet + 1
                                End If
                            End If
                        End If
                    End If
                End If
            Next i
            '一覧出力
            SetListViewBolt(strData)
            'Hilight
            SetHilightBolt(oDoc, oBolts)
        Else
            MsgBox("ボルトを認識できません")
        End If

        Me.Cursor = Cursors.Default
        oAssy = Nothing
        oDoc = Nothing

    End Sub

    ''' <summary>
    ''' Lists hole-wizard holes: first the assembly's own holes, then those of each non-toolbox
    ''' component. Each row carries a group number, and every hole feature is selected so it
    ''' highlights.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, _
           ByVal e As System.EventArgs) Handles Button3.Click

        'ネジ穴認識確認
        Dim i, j, k, l, intcount, hNum, hC As Integer
        Dim oComps As Object
        Dim oCom As Component2
        Dim strName, strPathName, strP As String
        Dim strHoleData() As String = Nothing
        Dim strData() As String
        Dim strBoxPoint(), oNutHoles(), oHoles(), oComps2() As Object

        Erase strData
        Erase oNutHoles
        Erase oHoles
        Erase strBoxPoint

        Dim oDoc As ModelDoc2
        Dim oAssy As AssemblyDoc

        oDoc = swApplication.ActiveDoc
        If oDoc.GetType <> swDocumentTypes_e.swDocASSEMBLY Then
            MsgBox("アセンブリではありません")
            oDoc = Nothing
            Exit Sub
        End If

        '選択状態をクリア
        oDoc.ClearSelection2(True)
        Me.Cursor = Cursors.WaitCursor

        oAssy = oDoc

        'コンポーネント
        oComps = oAssy.GetComponents(False)

        'コンポーネント →ボルト以外
        oComps2 = GetNotTool(oComps)
        ' With no such component the list is empty, so the assembly's own holes are still read.
        If oComps2 Is Nothing Then oComps2 = New Object() {}
        If Not (oComps2 Is Nothing) Then
            intcount = oComps2.Length - 1
            k = 0

            ' The hole count is returned; strHoleData and oNutHoles are read back afterwards and
            ' indexed up to that count.
            j = GetAssyHoleWiz(oDoc, strHoleData, oNutHoles)
            If j > 0 Then
                For i = 0 To j - 1
                    strP = strHoleData(i)
                    strPathName = oDoc.GetPathName()
                    ReDim Preserve strData(k)
                    ReDim Preserve strBoxPoint(k)
                    ' Group "0" marks holes in the assembly itself. The second field is the
                    ' assembly file name rather than a component name.
                    strData(k) = "0" & vbTab & Path.GetFileName(strPathName) & vbTab & strP
                    strBoxPoint(k) = oNutHoles(i)
                    k = k + 1
                Next i
            End If

            ' Group numbers start at 1 and advance only for components that actually have holes.
            ' For example, components A (no holes), B (2 holes) and C (1 hole) give groups 1, 1,
            ' 2.
            l = 1
            For i = 0 To intcount
                oCom = oComps2(i)
                strName = oCom.Name2
                hNum = GetHoleWiz(oCom, strHoleData, oHoles)
                If hNum > 0 Then
                    For hC = 0 To hNum - 1
                        strP = strHoleData(hC)
                        ReDim Preserve strData(k)
                        ReDim Preserve strBoxPoint(k)
                        ' strP must hold three tab-separated fields, because SetListViewHoleWiz
                        ' reads five fields per row.
                        strData(k) = l.ToString & vbTab & strName & vbTab & strP
                        strBoxPoint(k) = oHoles(hC)
                        k = k + 1
                    Next hC
                    l = l + 1
                End If
            Next i
        End If

        ' strData stays Nothing only when neither the assembly nor any component produced a hole.
        If Not (strData Is Nothing) Then
            '一覧出力
            SetListViewHoleWiz(strData)
            'Hilight
            SetHilightWizH(oDoc, strBoxPoint)
        Else
            MsgBox("ネジ穴を認識できません")
        End If

        Me.Cursor = Cursors.Default
        oAssy = Nothing
        oDoc = Nothing
    End Sub

    ''' <summary>
    ''' Compares each qualifying bolt against hole-wizard holes. The handler first builds each
    ''' bolt's vector data in assembly space, then gathers every hole point and direction into
    ''' parallel arrays. For each bolt, CkBoxVect proposes candidate holes and CkLength confirms
    ''' one. Bolts whose size number differs from the matched hole's size number are listed and
    ''' highlighted.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, _
           ByVal e As System.EventArgs) Handles Button4.Click

        Dim i, intRet, intBoltCount, intMax, intTCount As Integer
        Dim intRet2, intHCount, mC, hC, htNum, htC As Integer
        Dim x, linext, lenHole As Double
        Dim oComps As Object
        Dim strConfig, strName, strBName, strB, strBNa As String
        Dim strDat2() As String
        Dim oCom As Component2
        Dim oSelComp As Object
        Dim oBoltPoint() As Object = Nothing
        Dim oBoltsSize() As Object = Nothing
        Dim strDat() As String = Nothing
        Dim strRNa() As String
        Dim oPartDoc As PartDoc
        Dim oToolBolts() As Object
        Dim oNBoxVec, objP As Object
        Dim oPX As Object
        '穴
        Dim oHFX(,), oHP() As Object
        Dim oHWizFPath(), oHWizFName() As String
        Dim oHFlatX(), oHFlatY(), oHFlatZ(), oHOorX(), oHOorY(), oHOorZ() As Object
        Dim intTRet() As Integer
        Dim oHoleData() As String
        Dim oHole(), oComps2() As Object

        Erase oHP
        Erase oHFX
        Erase oHWizFName
        Erase oHFlatX
        Erase oHFlatY
        Erase oHFlatZ
        Erase oHOorX
        Erase oHOorY
        Erase oHOorZ
        Erase oHWizFPath
        Erase strRNa
        Erase oHoleData
        Erase oHole

        ' Collects rounded transform values as text. It is started from each bolt's transform and
        ' then appended to by every GetTransPoint/GetTransVec call.
        Dim strRFlg As String = ""

        Dim oDoc As ModelDoc2
        Dim oAssy As AssemblyDoc

        oDoc = swApplication.ActiveDoc
        If oDoc.GetType <> swDocumentTypes_e.swDocASSEMBLY Then
            MsgBox("アセンブリではありません")
            oDoc = Nothing
            Exit Sub
        End If

        '選択状態をクリア
        oDoc.ClearSelection2(True)
        Me.Cursor = Cursors.WaitCursor

        oAssy = oDoc

        oComps = oAssy.GetComponents(False)

        'トルボル
        oToolBolts = GetToolBolt(oComps)
        'ボルト認識
        If oToolBolts Is Nothing Then
            MsgBox("ボルトを認識できません")
            Me.Cursor = Cursors.Default
            oAssy = Nothing
            oDoc = Nothing
            Exit Sub
        End If

        'ネジボルト
        intBoltCount = oToolBolts.Length
        intRet = 0

        '各箇所の穴をチェック
        For i = 0 To intBoltCount - 1
            oCom = oToolBolts(i)

            strName = oCom.Name2
            If CktoDoComp(oCom) = True Then
                '回転行列
                Dim swMathUtil As MathUtility
                Dim swXform As MathTransform
                swMathUtil = swApplication.GetMathUtility
                swXform = swMathUtil.CreateTransform(Nothing)

                strBName = GetBtype(strName)
                If strBName = "JIS" Or strBName = "ISO" Then
                    strConfig = oCom.ReferencedConfiguration
                    If strConfig.IndexOf("M") > 0 Then
                        oPartDoc = oCom.GetModelDoc
                        objP = oPartDoc.GetPartBox(True)
                        ' Nothing here drops the bolt before the cosmetic-thread test runs.
                        oNBoxVec = GetBoltVec(oPartDoc)

                        If Not (oNBoxVec Is Nothing) Then
                            If IsCosmeticThread(oPartDoc) = True Then

                                If strName.IndexOf("nut", StringComparison.OrdinalIgnoreCase) <= 0 Then
                                    ' oBoltPoint, oBoltsSize and strDat grow in step, so index i
                                    ' refers to the same bolt in all three in the matching loop
                                    ' below.
                                    ReDim Preserve oBoltPoint(intRet)
                                    ReDim Preserve oBoltsSize(intRet)
                                    ReDim Preserve strDat(intRet)

                                    oBoltPoint(intRet) = oCom

                                    'グローバル
                                    swXform = oCom.Transform2

                                    ' ArrayData of a SolidWorks transform holds 16 doubles: a 3x3
                                    ' rotation, a translation, a scale and three unused entries.
                                    ' The loop below therefore runs to index 15.
                                    Dim adX As Object = swXform.ArrayData

                                    x = adX(0)
                                    strRFlg = marume(x, 5).ToString
                                    intTCount = adX.length
                                    For mC = 1 To intTCount - 1
                                        x = adX(mC)
                                        strRFlg = strRFlg & vbTab & marume(x, 5).ToString
                                    Next

                                    ' Seven entries: three zeros followed by the four values from
                                    ' GetBoltVec. SetMatrix then applies the bolt's component
                                    ' transform so the result is in assembly space.
                                    ReDim objP(6)
                                    objP(0) = 0
                                    objP(1) = 0
                                    objP(2) = 0
                                    objP(3) = oNBoxVec(0)
                                    objP(4) = oNBoxVec(1)
                                    objP(5) = oNBoxVec(2)
                                    objP(6) = oNBoxVec(3)
                                    objP = SetMatrix(objP, adX)

                                    'ボルトサイズ
                                    oBoltsSize(intRet) = objP

                                    strDat(intRet) = strName
                                    strDat(intRet) = strDat(intRet) & vbTab & strBName
                                    '規格とサイズを取得
                                    strDat(intRet) = strDat(intRet) & vbTab & GetMSize(strConfig)
                                    intRet = intRet + 1

                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next i

        '点のネジ穴を座標変換
        oComps2 = GetNotTool(oComps)

        ' The assembly's own holes need no component transform, so their point (indices 0-2) and
        ' direction (3-5) are copied as returned.
        intHCount = GetAssyHWizPoint(swApplication, oDoc, oHWizFName, oHFX)

        ' intRet restarts at 0 here because it now indexes the hole arrays, not the bolts.
        intRet = 0
        For i = 0 To intHCount - 1
            ReDim Preserve oHFlatX(intRet)
            ReDim Preserve oHFlatY(intRet)
            ReDim Preserve oHFlatZ(intRet)
            ReDim Preserve oHOorX(intRet)
            ReDim Preserve oHOorY(intRet)
            ReDim Preserve oHOorZ(intRet)
            ReDim Preserve oHWizFPath(intRet)

            oHFlatX(intRet) = oHFX(0, i)
            oHFlatY(intRet) = oHFX(1, i)
            oHFlatZ(intRet) = oHFX(2, i)
            oHOorX(intRet) = oHFX(3, i)
            oHOorY(intRet) = oHFX(4, i)
            oHOorZ(intRet) = oHFX(5, i)
            oHWizFPath(intRet) = oHWizFName(i)
            intRet = intRet + 1
        Next

        ' Without this guard, reading the length of a Nothing array would fail.
        If oComps2 Is Nothing Then
            intBoltCount = 0
        Else
            intBoltCount = oComps2.Length
        End If
        For i = 0 To intBoltCount - 1
            oCom = oComps2(i)
            strName = oCom.Name2
            intHCount = GetHWizPoint(swApplication, oCom, oHWizFName, oHFX)
            'ネジ穴 Count分
            For hC = 0 To intHCount - 1
                ReDim Preserve oHFlatX(intRet)
                ReDim Preserve oHFlatY(intRet)
                ReDim Preserve oHFlatZ(intRet)
                ReDim Preserve oHOorX(intRet)
                ReDim Preserve oHOorY(intRet)
                ReDim Preserve oHOorZ(intRet)
                ReDim Preserve oHWizFPath(intRet)
                '座標変換　HoleX(0〜5)
                'HoleX(0,Index) 穴の点ベクトル X-component (x座標)
                'HoleX(1,Index) 穴の点ベクトル Y-component (y座標)
                'HoleX(2,Index) 穴の点ベクトル Z-component (z座標)
                'HoleX(3,Index) オリジナル穴の点ベクトル X（直線方向X座標）
                'HoleX(4,Index) オリジナル穴の点ベクトル Y（直線方向Y座標）
                'HoleX(5,Index) オリジナル穴の点ベクトル Z（直線方向Z座標）

                ReDim oPX(2)
                oPX(0) = oHFX(0, hC)
                oPX(1) = oHFX(1, hC)
                oPX(2) = oHFX(2, hC)

                oHFlatX(intRet) = oPX(0)
                oHFlatY(intRet) = oPX(1)
                oHFlatZ(intRet) = oPX(2)
                oHOorX(intRet) = oHFX(3, hC)
                oHOorY(intRet) = oHFX(4, hC)
                oHOorZ(intRet) = oHFX(5, hC)

                ' The point is mapped through the component's Transform2 via SetMatrixPoint. These
                ' results overwrite the untransformed values stored just above.
                oPX = GetTransPoint(swApplication, oCom, oHFX(0, hC), oHFX(1, hC), oHFX(2, hC), strRFlg)

                oHFlatX(intRet) = oPX(0)
                oHFlatY(intRet) = oPX(1)
                oHFlatZ(intRet) = oPX(2)

                'Vector
                oPX = GetTransVec(swApplication, oCom, oHFX(3, hC), oHFX(4, hC), oHFX(5, hC), strRFlg)
                oHOorX(intRet) = oPX(0)
                oHOorY(intRet) = oPX(1)
                oHOorZ(intRet) = oPX(2)

                ' Each hole label's last tab field is its size and the one before it is its
                ' standard. The matching step relies on this order.
                oHWizFPath(intRet) = oHWizFName(hC)

                intRet = intRet + 1
            Next
        Next i

        '該当なし
        If oHWizFPath Is Nothing Then
            MsgBox("ネジ穴を認識できません")
            Me.Cursor = Cursors.Default
            oAssy = Nothing
            oDoc = Nothing
            Exit Sub
        End If

        intRet = 0
        If strDat Is Nothing Then
            intMax = 0
        Else
            intMax = strDat.Length
        End If
        ' With no bolts intMax is 0, and ReDim to -1 gives an empty array, so the loop below does
        ' not run.
        ReDim strRNa(intMax - 1)
        'ネジ ボルト数分
        For i = 0 To intMax - 1
            '名称
            strDat2 = Split(strDat(i), vbTab)
            strName = strDat2(0)

            ' A row needs at least name, standard and size. Bolts with a blank size are skipped
            ' without a result.
            If UBound(strDat2) >= 2 Then
                '規格空白
                If Trim(strDat2(2)) = "" Then
                    Continue For
                End If

                ' Splitting at "M" and taking the text after it gives the size number. For
                ' example, "M10" becomes "" and "10", and Val of GetNumOnly("10") gives 10.
                strDat2 = Split(strDat2(2), "M")
                linext = Val(GetNumOnly(strDat2(1)))
                oSelComp = oBoltsSize(i)

                ' intTRet holds indices into the hole arrays. Each candidate is tested with
                ' CkLength in order, and the loop stops at the first one that returns 1.
                intTRet = CkBoxVect(oSelComp, oHFlatX, oHFlatY, oHFlatZ, oHOorX, oHOorY, oHOorZ)
                intRet2 = -1
                If Not (intTRet Is Nothing) Then
                    htNum = intTRet.Length
                    For htC = 0 To htNum - 1
                        intRet2 = CkLength(oSelComp, oHFlatX(intTRet(htC)), oHFlatY(intTRet(htC)), oHFlatZ(intTRet(htC)))
                        If intRet2 = 1 Then
                            Exit For
                        End If
                    Next
                End If
                '一致
                If intRet2 = 1 Then
                    strBNa = "○"

                    ' htC still points at the matching candidate because the loop left through
                    ' Exit For. On a match it is not advanced past the end.
                    strBName = oHWizFPath(intTRet(htC))
                    strDat2 = Split(strBName, vbTab)
                    ' For a label ending "…<tab>JIS<tab>M8", strBName becomes "M8" and strB
                    ' becomes "JIS".
                    strBName = strDat2(strDat2.Length - 1)
                    strB = strDat2(strDat2.Length - 2)
                    strDat2 = Split(strBName, "M")
                    lenHole = Val(GetNumOnly(strDat2(1)))
                    ' Only size mismatches are collected. For bolt "M10" in hole "M8", 10 differs
                    ' from 8, so the bolt is listed and highlighted. A bolt and hole of equal size
                    ' adds nothing.
                    If linext <> lenHole Then
                        ReDim Preserve oHole(intRet)
                        ReDim Preserve oHoleData(intRet)
                        oHole(intRet) = oBoltPoint(i)
                        ' The row appends the hole standard and hole size to the bolt's three
                        ' fields. This gives the five fields that SetListViewSize reads.
                        oHoleData(intRet) = strDat(i) & vbTab & strB & vbTab & strBName
                        intRet = intRet + 1
                        strBNa = "◎"
                    End If
                Else
                    strBNa = "×"

                End If

            End If

        Next
        'グリッドへ
        SetListViewSize(oHoleData)
        'Hilight
        SetHilightBolt(oDoc, oHole)

        Me.Cursor = Cursors.Default
        oAssy = Nothing
        oDoc = Nothing

    End Sub
    ''' <summary>
    ''' Walks up the parent chain, applying each parent's Transform2 to the box through SetMatrix
    ''' and recursing. When a component has no parent, the accumulated value is returned unchanged.
    ''' </summary>
    Private Function GetParentBox(ByVal swapp As SldWorks, ByVal swComp As Component2, ByVal oBox As Object) As Object
        Dim pComp As Component2
        Dim oBL As Object = Nothing
        Dim swXform As MathTransform
        Dim swMathUtil As MathUtility
        Dim objT As Object
        Dim objB As Object

        swMathUtil = swapp.GetMathUtility
        swXform = swMathUtil.CreateTransform(Nothing)

        '親コンポーネント
        If swComp.GetParent() Is Nothing Then
            oBL = oBox
        Else
            pComp = swComp.GetParent()

            swXform = pComp.Transform2
            objT = swXform.ArrayData

            objB = SetMatrix(oBox, objT)
            oBL = GetParentBox(swapp, pComp, objB)
        End If
        GetParentBox = oBL
    End Function


    ''' <summary>
    ''' Appends the component transform's 16 rounded values to strX, which is passed ByRef so the
    ''' caller's text grows. Returns SetMatrixPoint of the point under that transform.
    ''' </summary>
    Private Function GetTransPoint(ByVal swapp As SldWorks, ByVal swComp As Component2, _
        ByVal oPointX As Object, ByVal oPointY As Object, ByVal oPointZ As Object, ByRef strX As String) As Object
        Dim swXform As MathTransform
        Dim swMathUtil As MathUtility
        Dim i, intT As Integer
        Dim x As Double
        Dim oT As Object

        swMathUtil = swapp.GetMathUtility
        swXform = swMathUtil.CreateTransform(Nothing)

        swXform = swComp.Transform2
        'Rv配列
        oT = swXform.ArrayData
        intT = oT.length
        For i = 0 To intT - 1
            x = oT(i)
            strX = strX & vbTab & marume(x, 5).ToString
        Next

        GetTransPoint = SetMatrixPoint(oPointX, oPointY, oPointZ, oT)

    End Function

    ''' <summary>
    ''' Identical to GetTransPoint except that the result comes from SetMatrixVec, so a direction
    ''' rather than a position is mapped.
    ''' </summary>
    Private Function GetTransVec(ByVal swapp As SldWorks, ByVal swComp As Component2, _
        ByVal oPointX As Object, ByVal oPointY As Object, ByVal oPointZ As Object, ByRef strX As String) As Object
        Dim swXform As MathTransform
        Dim swMathUtil As MathUtility
        Dim i, intT As Integer
        Dim x As Double
        Dim oT As Object

        swMathUtil = swapp.GetMathUtility
        swXform = swMathUtil.CreateTransform(Nothing)

        swXform = swComp.Transform2
        'Rv配列
        oT = swXform.ArrayData
        intT = oT.length
        For i = 0 To intT - 1
            x = oT(i)
            strX = strX & vbTab & marume(x, 5).ToString
        Next

        GetTransVec = SetMatrixVec(oPointX, oPointY, oPointZ, oT)

    End Function

    ''' <summary>
    ''' Unlike GetParentBox, this applies only the immediate parent's inverse transform, once. It
    ''' does not recurse up the chain.
    ''' </summary>
    Private Function GetParentPoint(ByVal swapp As SldWorks, ByVal swComp As Component2, ByVal oPoint As Object) As Object
        Dim pComp As Component2
        Dim oBL As Object = Nothing
        Dim swXform As MathTransform
        Dim swMathUtil As MathUtility
        Dim objT, objP As Object

        swMathUtil = swapp.GetMathUtility
        swXform = swMathUtil.CreateTransform(Nothing)

        '親コンポーネント
        If swComp.GetParent() Is Nothing Then
            oBL = oPoint
        Else
            pComp = swComp.GetParent()

            swXform = pComp.Transform2
            swXform = swXform.Inverse

            objT = swXform.ArrayData
            objP = SetMatrixPoint(oPoint(0), oPoint(1), oPoint(2), objT)
            oBL = objP
        End If
        GetParentPoint = oBL
    End Function

    'トルボル
    Private Function GetToolBolt(ByVal oComps As Object) As Object()
        'コンポーネントからトルボル
        Dim j, i, k, intFlg As Integer
        Dim oCom As Component2
        Dim oCProp() As Object = Nothing
        Dim strPathName As String

        ' When no component qualifies, oCProp stays Nothing. Callers test the result for Nothing
        ' rather than for a zero length.
        If Not (oComps Is Nothing) Then
            k = 0
            j = oComps.length
            For i = 0 To j - 1
                oCom = oComps(i)
                strPathName = oCom.GetPathName()

                intFlg = CkToolPart(strPathName)
                ' Both standard and copied Toolbox parts count as bolts. The type comes from
                ' CkToolPart on the component's file path.
                If intFlg = SwDmToolboxPartType.swDmToolboxStandardPart Or intFlg = SwDmToolboxPartType.swDmToolboxCopiedPart Then
                    ReDim Preserve oCProp(k)
                    oCProp(k) = oCom
                    k = k + 1
                End If
            Next
        End If
        '戻値
        GetToolBolt = oCProp
    End Function

    Private Function GetNotTool(ByVal oComps As Object) As Object()
        'コンポーネントからトルボル以外
        Dim j, i, k, intFlg As Integer
        Dim oCom As Component2
        Dim oC() As Object = Nothing
        Dim strPathName As String

        If Not (oComps Is Nothing) Then
            k = 0
            j = oComps.length
            For i = 0 To j - 1
                oCom = oComps(i)
                strPathName = oCom.GetPathName()

                intFlg = CkToolPart(strPathName)
                ' Components must be non-Toolbox and also pass CktoDoComp. Returns Nothing when
                ' none remain.
                If intFlg = SwDmToolboxPartType.swDmNotAToolboxPart Then
                    If CktoDoComp(oCom) = True Then
                        ReDim Preserve oC(k)
                        oC(k) = oCom
                        k = k + 1
                    End If
                End If
            Next
        End If
        '戻値
        GetNotTool = oC
    End Function

    Private Sub SetListViewBolt(ByVal data() As String)

        ' Clear removes both columns and items, so the headers are rebuilt on every call. This
        ' also lets item index j below line up with row j.
        ListView1.Clear()

        'ヘッダー表示
        ListView1.Columns.Add("No", 40, HorizontalAlignment.Right)
        ListView1.Columns.Add("名前", 345, HorizontalAlignment.Left)
        ListView1.Columns.Add("規格", 60, HorizontalAlignment.Center)
        ListView1.Columns.Add("ボルトサイズ", 90, HorizontalAlignment.Left)
        ListView1.MultiSelect = True
        ListView1.GridLines = True
        ListView1.Sorting = SortOrder.None
        'リストボックスの表示を「詳細表示」に設定
        ListView1.View = View.Details
        ListView1.FullRowSelect = True
        '値表示
        Dim items() As String
        Dim strts As String
        Dim jc, j As Integer
        If Not (data Is Nothing) Then
            jc = data.Length
            For j = 0 To jc - 1
                strts = data(j)
                items = Split(strts, vbTab)
                ' The No column is the 1-based row number. The three tab fields fill the remaining
                ' columns in order.
                ListView1.Items.Add(j + 1)
                ListView1.Items(j).SubItems.Add(items(0))
                ListView1.Items(j).SubItems.Add(items(1))
                ListView1.Items(j).SubItems.Add(items(2))
            Next
        End If

    End Sub
    Private Sub SetHilightBolt(ByVal oDoc As ModelDoc2, ByVal oComps As Object())
        'Component2選択
        Dim j, i As Integer
        Dim oCom As Component2
        Dim objS As SelectData
        Dim ret As Boolean
        Dim swSelMgr As SelectionMgr

        swSelMgr = oDoc.SelectionManager
        objS = swSelMgr.CreateSelectData

        If Not (oComps Is Nothing) Then
            j = oComps.Length
            For i = 0 To j - 1
                oCom = oComps(i)
                'ハイライト追加
                ret = oCom.Select3(True, objS)
            Next
        End If
    End Sub
    Private Sub SetHilightWizH(ByVal oDoc As ModelDoc2, ByVal oFeats() As Object)
        '穴ウィザードの穴を選択
        Dim j, i As Integer
        Dim oFeat As Feature
        Dim objS As SelectData
        Dim ret As Boolean
        Dim swSelMgr As SelectionMgr

        swSelMgr = oDoc.SelectionManager
        objS = swSelMgr.CreateSelectData

        If Not (oFeats Is Nothing) Then
            j = oFeats.Length
            For i = 0 To j - 1
                oFeat = oFeats(i)
                'ハイライト追加
                ret = oFeat.Select2(True, -1)
            Next
        End If
    End Sub
    Private Sub SetListViewHoleWiz(ByVal data() As String)

        ListView1.Clear()

        'ヘッダー表示
        ListView1.Columns.Add("No", 40, HorizontalAlignment.Right)
        ListView1.Columns.Add("構成部品名前", 250, HorizontalAlignment.Left)
        ListView1.Columns.Add("穴ｳｨｻﾞｰﾄﾞ", 120, HorizontalAlignment.Left)
        ListView1.Columns.Add("規格", 55, HorizontalAlignment.Center)
        ListView1.Columns.Add("穴サイズ", 80, HorizontalAlignment.Left)

        ListView1.MultiSelect = True
        ListView1.GridLines = True
        ListView1.Sorting = SortOrder.None
        'リストボックスの表示を「詳細表示」に設定
        ListView1.View = View.Details
        ListView1.FullRowSelect = True
        '値表示
        Dim items() As String
        Dim strts, cNo As String
        Dim jc, j, intC As Integer
        If Not (data Is Nothing) Then
            jc = data.Length
            For j = 0 To jc - 1
                strts = data(j)
                items = Split(strts, vbTab)
                ' The counter restarts whenever the group field differs from the previous row's.
                ' For example, groups 0, 0, 1 give the labels "0-1", "0-2", "1-1".
                If j = 0 Then
                    intC = 1
                Else
                    cNo = Split(data(j - 1), vbTab)(0)
                    If cNo = items(0) Then
                        intC = intC + 1
                    Else
                        intC = 1
                    End If
                End If
                ' Setting Text replaces the numeric label from Add with the group-count label.
                ListView1.Items.Add(j + 1).Text = items(0) & "-" & intC.ToString
                ListView1.Items(j).SubItems.Add(items(1))
                ListView1.Items(j).SubItems.Add(items(2))
                ListView1.Items(j).SubItems.Add(items(3))
                ListView1.Items(j).SubItems.Add(items(4))
            Next
        End If
    End Sub
    Private Sub SetListViewSize(ByVal data() As String)

        ListView1.Clear()

        'ヘッダー表示
        ListView1.Columns.Add("No", 40, HorizontalAlignment.Right)
        ListView1.Columns.Add("名前", 265, HorizontalAlignment.Left)
        ListView1.Columns.Add("規格", 50, HorizontalAlignment.Center)
        ListView1.Columns.Add("サイズ", 70, HorizontalAlignment.Left)
        ListView1.Columns.Add("穴規格", 55, HorizontalAlignment.Center)
        ListView1.Columns.Add("穴径", 60, HorizontalAlignment.Left)

        ListView1.MultiSelect = True
        ListView1.GridLines = True
        ListView1.Sorting = SortOrder.None
        'リストボックスの表示を「詳細表示」に設定
        ListView1.View = View.Details
        ListView1.FullRowSelect = True
        '値表示
        Dim items() As String
        Dim strts As String
        Dim jc, j As Integer
        If Not (data Is Nothing) Then
            jc = data.Length
            For j = 0 To jc - 1
                strts = data(j)
                items = Split(strts, vbTab)
                ' Rows carry five tab fields: the bolt's name, standard and size, followed by the
                ' hole standard and hole size.
                ListView1.Items.Add(j + 1)
                ListView1.Items(j).SubItems.Add(items(0))
                ListView1.Items(j).SubItems.Add(items(1))
                ListView1.Items(j).SubItems.Add(items(2))
                ListView1.Items(j).SubItems.Add(items(3))
                ListView1.Items(j).SubItems.Add(items(4))
            Next
        End If

    End Sub
End Class
