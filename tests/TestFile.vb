''' <summary>
''' Builds small files in the layout that BMSH.vb and Hierarchy.vb read: FORM HVMD holding an NRML
''' chunk whose MULT header leads to BMSH and its meshes, then FORM DTRMHIER with the entries, then
''' a trailing chunk.
''' </summary>
Module TestFile
    Sub Tag(w As BinaryWriter, s As String)
        w.Write(Text.Encoding.ASCII.GetBytes(s))
    End Sub

    Sub BigEndian(w As BinaryWriter, n As Integer)
        Dim b = BitConverter.GetBytes(n)
        Array.Reverse(b)
        w.Write(b)
    End Sub

    ''' <summary>One mesh of the given type: vertices as x, y, z triples, then a kept face list
    ''' (type 514) with the given indices and a skipped one.</summary>
    Function Mesh(type As Integer, v As Single(), idx As Short()) As Byte()
        Dim m As New MemoryStream, w As New BinaryWriter(m)
        w.Write(0) : w.Write(type) : w.Write(v.Length \ 3)
        For i = 0 To v.Length - 1 Step 3
            For Each s As Single In {v(i), v(i + 1), v(i + 2), 0, 0, 0, 1, 0, 0, 0}
                w.Write(s)
            Next
        Next
        w.Write(CShort(2)) : w.Write(514) : w.Write(7)
        w.Write(idx.Length)
        For Each i In idx
            w.Write(i)
        Next
        w.Write(1) : w.Write(0)
        Return m.ToArray()
    End Function

    Function Entry(name As String, parent As String, x As Single, y As Single, z As Single) As Byte()
        Dim m As New MemoryStream, w As New BinaryWriter(m)
        w.Write(name.Length) : Tag(w, name)
        w.Write(parent.Length) : Tag(w, parent)
        For Each s As Single In {x, y, z, 0, 0, 0, 1, 1, 1, 0, 0, 0}
            w.Write(s)
        Next
        w.Write(New Byte() {1, 1, 1})
        Return m.ToArray()
    End Function

    ''' <summary>Root at (0,5,0) with A at (2,0,0) and C at (0,0,3); B at (1,0,0) under A. By
    ''' default BMSH counts two meshes that span (-4,-3,-2) to (10,8,6); other bytes go between the
    ''' two FORMs; another meshForm tag hides the meshes. Returns the path of a new file.</summary>
    Function Sample(Optional count As Integer = 2, Optional meshes As Byte()() = Nothing, Optional other As Byte() = Nothing, Optional meshForm As String = "HVMD") As String
        Dim n As New MemoryStream, w As New BinaryWriter(n)
        Tag(w, "MULT") : w.Write(0) : w.Write(4) : Tag(w, "MTRL") : w.Write(3) : Tag(w, "abc")
        w.Write(0) : Tag(w, "DIM3") : w.Write(0) : Tag(w, "BMSH") : w.Write(0) : w.Write(0) : w.Write(count)
        For Each m In If(meshes, {Mesh(27, {10, 0, 0, 0, 8, 0, 0, 0, 6}, {0, 1, 2}), Mesh(27, {-4, -3, -2, 5, -3, 2, 0, 6, -1, 2, 2, 5}, {0, 1, 2, 1, 2, 3})})
            w.Write(m)
        Next
        Dim h As New MemoryStream, hw As New BinaryWriter(h)
        hw.Write(4)
        For Each e In {Entry("Root", "", 0, 5, 0), Entry("A", "Root", 2, 0, 0), Entry("B", "A", 1, 0, 0), Entry("C", "Root", 0, 0, 3)}
            hw.Write(e)
        Next
        Dim f As New MemoryStream, fw As New BinaryWriter(f)
        Tag(fw, "FORM") : BigEndian(fw, n.Length + 12) : Tag(fw, meshForm & "NRML") : BigEndian(fw, n.Length) : fw.Write(n.ToArray())
        fw.Write(If(other, {}))
        Tag(fw, "FORM") : BigEndian(fw, h.Length + 12) : Tag(fw, "DTRMHIER") : BigEndian(fw, h.Length) : fw.Write(h.ToArray())
        Tag(fw, "FORM") : BigEndian(fw, 8) : Tag(fw, "TAILdata")
        Dim p = Path.GetTempFileName()
        File.WriteAllBytes(p, f.ToArray())
        Return p
    End Function
End Module
