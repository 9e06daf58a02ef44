Imports SolidWorks.Interop.sldworks

''' <summary>
''' Each test opens a model through ShowForm and clicks one button with PerformClick inside
''' Messages. It then compares the ListView rows, as subitem texts joined by |, and what the button
''' selected in the document.
''' </summary>
Public Class FormTests
    ''' <summary>The form as BoltCkType opens it past the licence check, on the model.</summary>
    Function ShowForm(ByVal model As String, ByRef doc As ModelDoc2) As Form_BoltType
        Dim app As SldWorks = Nothing
        Load(model, app)
        ' doc comes back by reference so the tests can read the selection afterwards.
        doc = CType(app.ActiveDoc, ModelDoc2)
        Dim form As New Form_BoltType
        form.Show()
        Return form
    End Function

    <Fact>
    Sub BoltRecognitionListsToolboxBoltsWithTheirSizes()
        Dim doc As ModelDoc2 = Nothing
        Dim form As Form_BoltType = ShowForm("check.sldasm", doc)
        Assert.Empty(Messages(AddressOf form.Button2.PerformClick))
        ' Bolt rows hold a running number, component name, standard and size with pitch, one row
        ' per Toolbox bolt.
        Assert.Equal({"1|JIS B 1180 - M10 x 30-1|JIS|M10 x 1.5", "2|ISO 4017 - M8 x 25-1|ISO|M8 x 1.25"}, Rows(form))
        Assert.Equal({"JIS B 1180 - M10 x 30-1", "ISO 4017 - M8 x 25-1"}, Selected(doc))
        form.Close()
    End Sub

    <Fact>
    Sub TappedHoleRecognitionNumbersHolesByGroup()
        Dim doc As ModelDoc2 = Nothing
        Dim form As Form_BoltType = ShowForm("check.sldasm", doc)
        Assert.Empty(Messages(AddressOf form.Button3.PerformClick))
        ' Rows are numbered group-hole: group 0 is the top assembly's own hole, groups 1 and 2
        ' follow the two plate instances, and each group restarts its hole count at 1.
        Assert.Equal({"0-1|check.sldasm|M6 Tapped Hole1|ISO|M6",
                      "1-1|plate-1|M10 Tapped Hole1|JIS|M10", "1-2|plate-1|M8 Tapped Hole1|JIS|M8",
                      "2-1|plate-2|M10 Tapped Hole1|JIS|M10", "2-2|plate-2|M8 Tapped Hole1|JIS|M8"}, Rows(form))
        Assert.Equal({"M6 Tapped Hole1", "M10 Tapped Hole1", "M8 Tapped Hole1", "M10 Tapped Hole1", "M8 Tapped Hole1"}, Selected(doc))
        form.Close()
    End Sub

    <Fact>
    Sub HoleCheckListsOnlyTheBoltInAHoleOfAnotherSize()
        Dim doc As ModelDoc2 = Nothing
        Dim form As Form_BoltType = ShowForm("sample.sldasm", doc)
        Assert.Empty(Messages(AddressOf form.Button4.PerformClick))
        ' Hole-check rows add the hole's standard and size after the bolt's, so only the M8 bolt
        ' in an M10 hole is listed and fitting bolts are left out.
        Assert.Equal({"1|JIS B 1180 - M8 x 25-1|JIS|M8 x 1.25|JIS|M10"}, Rows(form))
        Assert.Equal({"JIS B 1180 - M8 x 25-1"}, Selected(doc))
        form.Close()
    End Sub

    <Fact>
    Sub HoleCheckFollowsComponentTransformsAnd3DSketchHoles()
        Dim doc As ModelDoc2 = Nothing
        Dim form As Form_BoltType = ShowForm("turned.sldasm", doc)
        Assert.Empty(Messages(AddressOf form.Button4.PerformClick))
        ' Both mismatches are expected to be found once component transforms and 3D-sketch holes
        ' are followed.
        Assert.Equal({"1|JIS B 1180 - M8 x 25-1|JIS|M8 x 1.25|JIS|M10", "2|JIS B 1180 - M10 x 30-1|JIS|M10 x 1.5|JIS|M8"}, Rows(form))
        form.Close()
    End Sub

    <Fact>
    Sub HoleCheckTakesDirectionsFromDatumPlanesAndTiltedSketches()
        Dim doc As ModelDoc2 = Nothing
        Dim form As Form_BoltType = ShowForm("datum.sldasm", doc)
        Assert.Empty(Messages(AddressOf form.Button4.PerformClick))
        ' The two M8 bolt instances, -1 and -2, give two separate rows, each numbered in turn.
        Assert.Equal({"1|JIS B 1180 - M8 x 25-1|JIS|M8 x 1.25|JIS|M10", "2|JIS B 1180 - M8 x 25-2|JIS|M8 x 1.25|JIS|M10",
                      "3|JIS B 1180 - M10 x 30-1|JIS|M10 x 1.5|JIS|M8"}, Rows(form))
        form.Close()
    End Sub

    <Fact>
    Sub HoleCheckFindsNoTappedHoleWhenItsPartIsHidden()
        Dim doc As ModelDoc2 = Nothing
        Dim form As Form_BoltType = ShowForm("hidden.sldasm", doc)
        ' With the part hidden no tapped hole is found, so the only output is that message and no
        ' rows.
        Assert.Equal({"ネジ穴を認識できません"}, Messages(AddressOf form.Button4.PerformClick))
        Assert.Empty(Rows(form))
        form.Close()
    End Sub

    <Fact>
    Sub CloseButtonClosesTheForm()
        Dim doc As ModelDoc2 = Nothing
        Dim form As Form_BoltType = ShowForm("sample.sldasm", doc)
        form.Button1.PerformClick()
        ' Button1 disposes the form itself, so no Close call follows.
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Sub ButtonsRefuseADocumentThatIsNotAnAssembly()
        Dim doc As ModelDoc2 = Nothing
        Dim form As Form_BoltType = ShowForm("plate.sldprt", doc)
        ' A part file makes each of the three buttons refuse with the same message.
        For Each button As Button In {form.Button2, form.Button3, form.Button4}
            Assert.Equal({"アセンブリではありません"}, Messages(AddressOf button.PerformClick))
        Next
        form.Close()
    End Sub
End Class
