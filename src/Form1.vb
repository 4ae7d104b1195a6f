' Shows a loaded Hier.Hierarchy as an editable tree and writes edits straight into its HierEntry
' objects, which a menu item later saves through Hier.WriteData. addToList mirrors each entry as a
' node tagged with that entry, holding a fixed "Data" subtree and a "Children" node under which
' child entries recurse, so entry nodes sit two levels apart and only entry nodes carry a Tag. The
' edit, add, delete and position-pick handlers all navigate that fixed shape through Parent and
' Nodes(index). A file must be opened first; until then h is Nothing.
Option Strict Off
Option Explicit On
Imports System.Math

Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' The open hierarchy, replaced on each successful open and passed whole to Hier.WriteData on
    ''' save.
    ''' </summary>
    Dim h As Hier.Hierarchy
    ''' <summary>
    ''' Counter that numbers new entry names; reset to 0 after each open.
    ''' </summary>
    Dim nec As Integer

    ''' <summary>
    ''' End stops the whole application at once, without closing the form normally.
    ''' </summary>
    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem4.Click
        End
    End Sub
    ''' <summary>
    ''' Adds he at the top level when tn is Nothing, otherwise under tn, then recurses into
    ''' he.children for nch children.
    ''' </summary>
    Private Sub addToList(ByRef he As Hier.HierEntry, ByRef tn As TreeNode)

        Dim tn1, tn2 As TreeNode
        Dim i As Integer
        If (tn Is Nothing) = True Then
            tn1 = HTree.Nodes.Add(he.name)
        Else
            tn1 = tn.Nodes.Add(he.name)
        End If
        tn1.Tag = he
        Dim tna(3) As TreeNode
        Dim tnr(3) As TreeNode
        Dim tns(3) As TreeNode
        Dim tnk(3) As TreeNode
        Dim tna1 As TreeNode
        Dim tnb(3) As TreeNode
        ' Data must stay Nodes(0) and Children Nodes(1) of an entry node, and each group's three
        ' values keep index 0..2, because the other handlers read components by node index.
        tna1 = tn1.Nodes.Add("Data")
        tna(0) = tna1.Nodes.Add("Position")
        tna(1) = tna(0).Nodes.Add(Str(he.pos(0)))
        tna(2) = tna(0).Nodes.Add(Str(he.pos(1)))
        tna(3) = tna(0).Nodes.Add(Str(he.pos(2)))
        tnr(0) = tna1.Nodes.Add("Orientation")
        tnr(1) = tnr(0).Nodes.Add(Str(he.ori(0)))
        tnr(2) = tnr(0).Nodes.Add(Str(he.ori(1)))
        tnr(3) = tnr(0).Nodes.Add(Str(he.ori(2)))
        tns(0) = tna1.Nodes.Add("Scale")
        tns(1) = tns(0).Nodes.Add(Str(he.sca(0)))
        tns(2) = tns(0).Nodes.Add(Str(he.sca(1)))
        tns(3) = tns(0).Nodes.Add(Str(he.sca(2)))
        tnk(0) = tna1.Nodes.Add("Shear?")
        tnk(1) = tnk(0).Nodes.Add(Str(he.she(0)))
        tnk(2) = tnk(0).Nodes.Add(Str(he.she(1)))
        tnk(3) = tnk(0).Nodes.Add(Str(he.she(2)))
        tnb(0) = tna1.Nodes.Add("Byte Data")
        tnb(1) = tnb(0).Nodes.Add(Str(he.unk(0)))
        tnb(2) = tnb(0).Nodes.Add(Str(he.unk(1)))
        tnb(3) = tnb(0).Nodes.Add(Str(he.unk(2)))

        tn2 = tn1.Nodes.Add("Children")
        For i = 0 To he.nch - 1
            addToList(he.children(i), tn2)
        Next

    End Sub
    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        If (OpenFileDialog1.ShowDialog() = DialogResult.OK) Then
            ' The tree is cleared before reading, so a failed read leaves it empty.
            HTree.Nodes.Clear()
            h = Hier.ReadHier(OpenFileDialog1.FileName)
            If h Is Nothing Then Exit Sub
            addToList(h.ROOT, Nothing)
            nec = 0
        End If
    End Sub
    Private Sub OpenFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk

    End Sub
    Private Sub HTree_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles HTree.AfterLabelEdit
        ' The fixed label nodes are recognised only by their current text, and renaming them is
        ' refused.
        If e.Node.Text = "Data" Then

            e.CancelEdit = True
        End If
        If e.Node.Text = "Children" Then

            e.CancelEdit = True
        End If
        If e.Node.Text = "Position" Then

            e.CancelEdit = True
        End If
        If e.Node.Text = "Orientation" Then

            e.CancelEdit = True
        End If
        If e.Node.Text = "Scale" Then

            e.CancelEdit = True
        End If
        If e.Node.Text = "Shear?" Then

            e.CancelEdit = True
        End If
        If e.Node.Text = "Byte Data" Then

            e.CancelEdit = True
        End If

        If e.CancelEdit = True Then
            Exit Sub
        End If

        ' Label is Nothing when the edit ends without a change, so nothing is written.
        If e.Label Is Nothing Then
            Exit Sub
        End If

        ' An untagged node that gets this far is a value node: value, group, Data, entry, so three
        ' Parent steps reach the owning entry.
        If e.Node.Tag Is Nothing Then

            Dim ptr As TreeNode
            ptr = e.Node.Parent.Parent.Parent
            Dim hent As Hier.HierEntry
            hent = CType(ptr.Tag, Hier.HierEntry)
            Select Case e.Node.Parent.Text
                Case "Position"
                    ' Val reads the leading number of the text, so "1.5m" stores 1.5 and "abc"
                    ' stores 0.
                    hent.pos(e.Node.Index) = Val(e.Label)
                Case "Orientation"
                    hent.ori(e.Node.Index) = Val(e.Label)
                Case "Scale"
                    hent.sca(e.Node.Index) = Val(e.Label)
                Case "Shear?"
                    hent.she(e.Node.Index) = Val(e.Label)
                Case "Byte Data"
                    hent.unk(e.Node.Index) = Val(e.Label)
            End Select
        Else
            Dim hent As Hier.HierEntry
            hent = CType(e.Node.Tag, Hier.HierEntry)
            ' Children record their parent by name, so a rename is copied into each child's
            ' parentname.
            hent.name = e.Label
            Dim j As Integer
            For j = 0 To hent.nch - 1
                hent.children(j).parentname = e.Label
            Next
        End If
    End Sub

    Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem6.Click
        Dim selectnode As TreeNode
        selectnode = HTree.SelectedNode
        If selectnode Is Nothing Then
            Exit Sub
        End If

        ' Climbs from a Data, Children, group or value node to the nearest tagged entry node so
        ' the new child always goes under an entry.
        If selectnode.Tag Is Nothing Then
            If selectnode.Parent.Tag Is Nothing Then
                If selectnode.Parent.Parent.Tag Is Nothing Then
                    selectnode = selectnode.Parent.Parent.Parent
                    GoTo AddNewNode
                End If
                selectnode = selectnode.Parent.Parent
                GoTo AddNewNode
            End If
            selectnode = selectnode.Parent
        End If
AddNewNode:
        h.count = h.count + 1
        Dim hn As Hier.HierEntry
        hn = CType(selectnode.Tag, Hier.HierEntry)    'hn is the selected node
        Dim hc As New Hier.HierEntry
        hn.nch = hn.nch + 1
        ' ReDim Preserve keeps the existing children and adds one empty slot at the end, filled
        ' below.
        ReDim Preserve hn.children(hn.nch - 1)      'adding one on to the # of children
        ' Str puts a space before non-negative numbers, so the first name is "NewEntry 0".
        hc.name = "NewEntry" & Str(nec)
        nec = nec + 1

        hc.parentname = hn.name
        hc.nch = 0
        hc.unk(0) = 1
        hc.unk(1) = 1
        hc.unk(2) = 1

        ' Nodes(1) is the entry's Children node.
        addToList(hc, selectnode.Nodes(1))
        hn.children(hn.nch - 1) = hc

    End Sub

    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem3.Click
        If h Is Nothing Then
            Exit Sub
        End If
        ' The save dialog is only shown once a hierarchy has been opened.
        If (SaveFileDialog1.ShowDialog() = DialogResult.OK) Then
            Hier.WriteData(h, SaveFileDialog1.FileName)
        End If
    End Sub

    Private Sub HTree_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles HTree.KeyPress
        ' "e" starts label editing on the selected node; AfterLabelEdit then decides whether the
        ' new text is kept.
        If e.KeyChar = "e"c Then
            If HTree.SelectedNode Is Nothing Then Exit Sub
            HTree.SelectedNode.BeginEdit()
            Exit Sub
        End If
        If e.KeyChar = "t"c Then
            If HTree.SelectedNode Is Nothing Then Exit Sub
            If HTree.SelectedNode.Text <> "Position" Then Exit Sub
            ' A file without meshes has no views to pick in.
            If BMSH.frm Is Nothing Then Exit Sub
            Dim hent As Hier.HierEntry
            ' Position's parent is Data, whose parent is the entry node.
            hent = CType(HTree.SelectedNode.Parent.Parent.Tag, Hier.HierEntry)
            Dim ppos() As Single
            Dim rhent As Hier.HierEntry
            ' Arrays are assigned by reference, so ppos is hent.pos itself and the sums below are
            ' written into it.
            ppos = hent.pos
            Dim firsttn As TreeNode
            firsttn = HTree.SelectedNode.Parent.Parent
            ' Each step up goes through a Children node to the parent entry, adding its position;
            ' e.g. an entry at (2,0,0) under a parent at (10,0,0) under a root at (0,0,0) gives 12
            ' in x.
            While Not (firsttn.Parent Is Nothing)
                firsttn = firsttn.Parent.Parent
                rhent = CType(firsttn.Tag, Hier.HierEntry)
                ppos(0) = ppos(0) + rhent.pos(0)
                ppos(1) = ppos(1) + rhent.pos(1)
                ppos(2) = ppos(2) + rhent.pos(2)
            End While
            BMSH.frm.ppos = ppos
            BMSH.frm.UpdatePPos()
            ' ShowDialog is modal, so BMSH.frm.ppos is read only after the dialog closes.
            BMSH.frm.ShowDialog()

            hent.pos = BMSH.frm.ppos
            Dim ppos2() As Single
            ' ppos2 is the same array as ppos.
            ppos2 = ppos
            firsttn = HTree.SelectedNode.Parent.Parent
            ' Subtracting the same ancestors turns the absolute position back into a relative one;
            ' a picked x of 15 under the parent at 10 becomes 5.
            While Not (firsttn.Parent Is Nothing)
                firsttn = firsttn.Parent.Parent
                rhent = CType(firsttn.Tag, Hier.HierEntry)
                ppos2(0) = ppos2(0) - rhent.pos(0)
                ppos2(1) = ppos2(1) - rhent.pos(1)
                ppos2(2) = ppos2(2) - rhent.pos(2)
            End While
            ' Only the three value labels are refreshed; the Position node keeps its children in
            ' x, y, z order.
            HTree.SelectedNode.Nodes(0).Text = Str(ppos2(0))
            HTree.SelectedNode.Nodes(1).Text = Str(ppos2(1))
            HTree.SelectedNode.Nodes(2).Text = Str(ppos2(2))

        End If

    End Sub

    Private Sub MenuItem7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem7.Click
        If HTree.SelectedNode Is Nothing Then Exit Sub
        If HTree.SelectedNode.Tag Is Nothing Then Exit Sub
        Dim hent As Hier.HierEntry
        hent = CType(HTree.SelectedNode.Tag, Hier.HierEntry)
        ' The root entry, known by its name or by having no parent node, is never deleted.
        If hent.name = "Root" Or HTree.SelectedNode.Parent Is Nothing Then Exit Sub
        Dim phent As Hier.HierEntry
        ' The parent's node is the Children node, so Parent.Parent is the owning entry node.
        phent = CType(HTree.SelectedNode.Parent.Parent.Tag, Hier.HierEntry)
        ' Upper bound nch-2 gives nch-1 slots; with one child it is an empty array.
        Dim temphier(phent.nch - 2) As Hier.HierEntry
        Dim i As Integer
        For i = 0 To phent.nch - 1
            ' The child is found by object identity, not by name.
            If (phent.children(i) Is hent) Then
                If i > 0 Then
                    Array.Copy(phent.children, 0, temphier, 0, i)
                End If
                phent.nch = phent.nch - 1
                ' After nch is decremented, nch-i is the number of children after i; e.g. nch 4, i
                ' 1 copies indices 2 and 3 into slots 1 and 2.
                Array.Copy(phent.children, i + 1, temphier, i, phent.nch - i)
                HTree.SelectedNode.Parent.Nodes.Remove(HTree.SelectedNode)
                phent.children = temphier
                Exit Sub
            End If
        Next
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
