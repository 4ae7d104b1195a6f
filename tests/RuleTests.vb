''' <summary>
''' The rules that Open rests on: how ReadVerts rejects and bounds meshes, how SeekHier finds the
''' hierarchy and how FindParent builds the tree. Files are read through ReadHier, since the VB
''' run-time keeps file numbers apart for each assembly.
''' </summary>
Public Class RuleTests
    Private Shared ReadOnly Triangle As Single() = {-4, -3, -2, 10, 8, 6, 0, 1, 0}

    <Theory>
    <InlineData(26, 2, 1)>
    <InlineData(27, 2, Integer.MaxValue)>
    <InlineData(27, 3, 1)>
    Sub ReadVertsRejectsAWrongTypeACountBeyondTheBytesOrAFaceIndexPastTheVertices(type As Integer, lastIndex As Short, count As Integer)
        BMSH.frm = Nothing
        Dim h = Hier.ReadHier(Sample(count, {Mesh(type, Triangle, {0, 1, lastIndex})}))
        Assert.Null(BMSH.frm?.bbit1)
        Assert.Equal(4, h.count)
    End Sub

    <Fact>
    Sub ReadVertsWidensEveryAxisByHalfOfTheWidenedMaxX()
        Hier.ReadHier(Sample(1, {Mesh(27, Triangle, {0, 1, 2})}))
        Assert.Equal({15, 15.5, 13.5}, BMSH.max)
        Assert.Equal({-11.5, -10.5, -9.5}, BMSH.min)
    End Sub

    <Fact>
    Sub SeekHierStepsOverAnotherFormWhole()
        ' A hierarchy-like tag inside another FORM is not taken for the hierarchy.
        Dim m As New MemoryStream, w As New BinaryWriter(m)
        Tag(w, "FORM") : BigEndian(w, 24) : Tag(w, "OTHRDATAFORM") : BigEndian(w, 8) : Tag(w, "DTRMHIER")
        Dim h = Hier.ReadHier(Sample(other:=m.ToArray()))
        Assert.Equal("Root", h.ROOT.name)
        Assert.Equal({"A", "C"}, h.ROOT.children.Select(Function(c) c.name))
    End Sub

    <Fact>
    Sub FindParentDropsAnEntryWhoseParentComesLater()
        Dim root As New Hier.HierEntry With {.name = "Root"}
        Dim a As New Hier.HierEntry With {.name = "A", .parentname = "Root"}
        Hier.FindParent(root, New Hier.HierEntry With {.name = "B", .parentname = "A"})
        Hier.FindParent(root, a)
        Assert.Equal(1, root.nch)
        Assert.Equal(0, a.nch)
    End Sub
End Class
