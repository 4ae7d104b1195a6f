<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test a job, through Form1 as the program joins it (Exit through the program itself, since
''' End stops the process). Reflection reaches a private member only past a modal dialog (the file
''' dialogs of Open and Save, Form2.ShowDialog), and raises the controls' own events.
''' </summary>
Public Class JobTests
    Private Const Hidden = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>MenuItem2_Click past its file dialog.</summary>
    Private Shared Function Opened(file As String) As Form1
        Dim f As New Form1
        f.Show()
        Dim h = Hier.ReadHier(file)
        GetType(Form1).GetField("h", Hidden).SetValue(f, h)
        GetType(Form1).GetMethod("addToList", Hidden).Invoke(f, {h.ROOT, Nothing})
        Return f
    End Function

    Private Shared Function Model(f As Form1) As Hier.Hierarchy
        Return GetType(Form1).GetField("h", Hidden).GetValue(f)
    End Function

    Private Shared Sub Raise(c As Control, name As String, e As EventArgs)
        c.GetType().GetMethod(name, Hidden).Invoke(c, {e})
    End Sub

    Private Shared Function Texts(n As TreeNode) As String()
        Return n.Nodes.Cast(Of TreeNode).Select(Function(c) c.Text).ToArray()
    End Function

    <Fact>
    Sub StartShowsTheMainWindowWithItsMenus()
        Using f As New Form1
            f.Show()
            Assert.Equal("HardED v0.81a", f.Text)
            Assert.Equal({"&Open", "&Save", "&Exit"}, f.MenuItem1.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text))
            Assert.Equal({"&Add Child", "&Delete"}, f.MenuItem5.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text))
        End Using
    End Sub

    <Fact>
    Sub OpenShowsTheTreeAndDrawsBothViews()
        Using f = Opened(Sample())
            Dim root = f.HTree.Nodes(0)
            Assert.Equal("Root", root.Text)
            Assert.Equal({"Data", "Children"}, Texts(root))
            Assert.Equal({"Position", "Orientation", "Scale", "Shear?", "Byte Data"}, Texts(root.Nodes(0)))
            Assert.Equal({" 0", " 5", " 0"}, Texts(root.Nodes(0).Nodes(0)))
            Assert.Equal({"A", "C"}, Texts(root.Nodes(1)))
            Assert.Equal({"B"}, Texts(root.Nodes(1).Nodes(0).Nodes(1)))
            Dim v = BMSH.frm
            Assert.Equal(New Size(v.sz(0), v.sz(1)), v.bbit1.Size)
            Assert.Equal(New Size(v.sz(0), v.sz(2)), v.bbit2.Size)
            For Each b In {v.bbit1, v.bbit2}
                Assert.Contains(Color.Black.ToArgb(), From x In Enumerable.Range(0, b.Width), y In Enumerable.Range(0, b.Height) Select b.GetPixel(x, y).ToArgb())
            Next
        End Using
        ' Without the mesh form the tree still opens.
        Using g = Opened(Sample(meshForm:="NONE"))
            Assert.Equal({"Data", "Children"}, Texts(g.HTree.Nodes(0)))
        End Using
    End Sub

    <Fact>
    Sub EditingALabelRenamesSetsAValueAndRefusesAFixedLabel()
        Using f = Opened(Sample())
            Dim a = f.HTree.Nodes(0).Nodes(1).Nodes(0)
            Dim entry = CType(a.Tag, Hier.HierEntry)
            f.HTree.SelectedNode = a
            Raise(f.HTree, "OnKeyPress", New KeyPressEventArgs("e"c))
            Assert.True(a.IsEditing)
            a.EndEdit(True)
            Raise(f.HTree, "OnAfterLabelEdit", New NodeLabelEditEventArgs(a, "Alpha"))
            Assert.Equal("Alpha", entry.name)
            Assert.Equal("Alpha", entry.children(0).parentname)
            Raise(f.HTree, "OnAfterLabelEdit", New NodeLabelEditEventArgs(a.Nodes(0).Nodes(0).Nodes(1), "7.5"))
            Assert.Equal({2, 7.5, 0}, entry.pos)
            Dim fixedLabel As New NodeLabelEditEventArgs(a.Nodes(0).Nodes(2), "Size")
            Raise(f.HTree, "OnAfterLabelEdit", fixedLabel)
            Assert.True(fixedLabel.CancelEdit)
        End Using
    End Sub

    <Fact>
    Sub AddChildFromAValueNodeAddsANewEntryToItsEntry()
        Using f = Opened(Sample())
            Dim a = f.HTree.Nodes(0).Nodes(1).Nodes(0)
            f.HTree.SelectedNode = a.Nodes(0).Nodes(0).Nodes(0)
            f.MenuItem6.PerformClick()
            Dim entry = CType(a.Tag, Hier.HierEntry)
            Assert.Equal({"B", "NewEntry 0"}, Texts(a.Nodes(1)))
            Assert.Equal("A", entry.children(1).parentname)
            Assert.Equal(5, Model(f).count)
        End Using
    End Sub

    <Fact>
    Sub DeleteRemovesAnEntryButNotRoot()
        Using f = Opened(Sample())
            Dim root = f.HTree.Nodes(0)
            f.HTree.SelectedNode = root.Nodes(1).Nodes(0)
            f.MenuItem7.PerformClick()
            Assert.Equal({"C"}, Texts(root.Nodes(1)))
            Assert.Equal({"C"}, CType(root.Tag, Hier.HierEntry).children.Select(Function(c) c.name))
            ' A new sibling renamed to C: deleting it leaves the first C in the data.
            f.HTree.SelectedNode = root
            f.MenuItem6.PerformClick()
            Dim twin = root.Nodes(1).Nodes(1)
            Raise(f.HTree, "OnAfterLabelEdit", New NodeLabelEditEventArgs(twin, "C"))
            f.HTree.SelectedNode = twin
            f.MenuItem7.PerformClick()
            Assert.Equal({root.Nodes(1).Nodes(0).Tag}, CType(root.Tag, Hier.HierEntry).children)
            ' Root is refused by its name, and once renamed as the top node.
            f.HTree.SelectedNode = root
            f.MenuItem7.PerformClick()
            Raise(f.HTree, "OnAfterLabelEdit", New NodeLabelEditEventArgs(root, "Top"))
            f.MenuItem7.PerformClick()
            Assert.Same(root, f.HTree.Nodes(0))
        End Using
    End Sub

    <Fact>
    Sub SaveWritesTheFileBackAndReplacesALongerOne()
        Dim original = Sample()
        Dim copy = Path.GetTempFileName()
        Using f = Opened(original)
            Hier.WriteData(Model(f), copy)
            Dim before = File.ReadAllBytes(original)
            Assert.Equal(before, File.ReadAllBytes(copy))
            f.HTree.SelectedNode = f.HTree.Nodes(0).Nodes(1).Nodes(1)
            f.MenuItem7.PerformClick()
            Hier.WriteData(Model(f), original)
            Dim after = File.ReadAllBytes(original)
            ' C's entry: two lengths, "C", "Root", twelve singles and three bytes.
            Assert.Equal(before.Length - 64, after.Length)
            Dim i = Text.Encoding.ASCII.GetString(after).IndexOf("DTRMHIER")
            Dim bigEndian = Function(at As Integer) BitConverter.ToInt32(after.Skip(at).Take(4).Reverse().ToArray(), 0)
            ' The hierarchy runs from its count to the trailing 16-byte chunk; its FORM adds 12.
            Dim hierLen = after.Length - 16 - (i + 12)
            Assert.Equal(hierLen, bigEndian(i + 8))
            Assert.Equal(hierLen + 12, bigEndian(i - 4))
            Assert.Equal(3, BitConverter.ToInt32(after, i + 12))
        End Using
        Using g = Opened(original)
            Assert.Equal({"A"}, Texts(g.HTree.Nodes(0).Nodes(1)))
            Assert.Equal({"B"}, Texts(g.HTree.Nodes(0).Nodes(1).Nodes(0).Nodes(1)))
        End Using
    End Sub

    <Fact>
    Sub PointPickerWritesThePickedPointBackAsALocalPosition()
        Using f = Opened(Sample())
            ' B at (1,0,0) under A at (2,0,0) under Root at (0,5,0).
            Dim b = f.HTree.Nodes(0).Nodes(1).Nodes(0).Nodes(1).Nodes(0)
            f.HTree.SelectedNode = b.Nodes(0).Nodes(0)
            Dim v = BMSH.frm
            Dim crossed As Boolean
            AddHandler v.Shown,
                Sub()
                    ' The views span x -11.5 to 15 in 300 pixels and y -10.5 to 15.5 in 294.
                    Dim y = v.PickerPicUp.Height - 147
                    Raise(v.PickerPicUp, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 150, y, 0))
                    Raise(v.PickerPicUp, "OnClick", EventArgs.Empty)
                    crossed = CType(v.PickerPicUp.Image, Bitmap).GetPixel(150, y).ToArgb() = Color.Red.ToArgb()
                    v.Button1.PerformClick()
                End Sub
            Raise(f.HTree, "OnKeyPress", New KeyPressEventArgs("t"c))
            Assert.True(crossed)
            ' World (1.75, 2.5, 0) less A and Root.
            Assert.Equal({-0.25, -2.5, 0}, CType(b.Tag, Hier.HierEntry).pos)
            Assert.Equal({"-.25", "-2.5", " 0"}, Texts(b.Nodes(0).Nodes(0)))
        End Using
        ' A file without meshes has no views, so 't' opens none and leaves the position.
        Using g = Opened(Sample(meshForm:="NONE"))
            Assert.Null(BMSH.frm)
            g.HTree.SelectedNode = g.HTree.Nodes(0).Nodes(0).Nodes(0)
            Raise(g.HTree, "OnKeyPress", New KeyPressEventArgs("t"c))
            Assert.Equal({0, 5, 0}, CType(g.HTree.Nodes(0).Tag, Hier.HierEntry).pos)
        End Using
    End Sub

    <Fact>
    Sub ExitEndsTheProgram()
        ' xdotool presses Alt+F, E in the program's window. DoEvents first sends off the closing of
        ' this process's own windows, so only the program's is found.
        Application.DoEvents()
        Using p = Process.Start("mono", """" & GetType(Form1).Assembly.Location & """")
            Process.Start("xdotool", "search --sync --onlyvisible --name ""HardED v0.81a"" windowfocus --sync key alt+f e").WaitForExit(30000)
            Dim ended = p.WaitForExit(10000)
            If Not ended Then p.Kill()
            Assert.True(ended)
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub
End Class
