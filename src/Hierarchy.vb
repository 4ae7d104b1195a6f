''' <summary>
''' Reads and rewrites a chunked binary file, locating the FORM chunk tagged DTRMHIER and turning
''' its records into a tree of HierEntry nodes linked by parent name. Bytes before the records are
''' kept verbatim as predata and bytes after them as postdata, so that WriteData can write them back
''' unchanged around the re-serialised tree. Lengths are stored big-endian, through ReadLFlip and
''' WriteLFlip, while counts use native order. Before writing, UpdateLensAndCount recomputes the
''' record size and count. WriteData then adjusts the enclosing FORM length by the change in size.
''' ReadHier must run first, because WriteData depends on predata ending right after the DTRMHIER
''' tag and on olen.
''' </summary>
Module Hier
    Public Class Hierarchy
        Public predata() As Byte
        Public postdata() As Byte
        ''' <summary>
        ''' Length as read from the file, kept so WriteData can apply the size difference to the
        ''' enclosing chunk.
        ''' </summary>
        Public olen As Long
        Public len As Long
        Public count As Long
        Public ROOT As HierEntry
    End Class
    Public Class HierEntry
        Public lname As Long
        Public name As String
        Public lParentName As Long
        Public parentname As String
        Public pos(2) As Single
        Public ori(2) As Single
        Public sca(2) As Single
        Public she(2) As Single
        Public unk(2) As Byte
        Public nch As Long
        Public children() As HierEntry
    End Class

    ''' <summary>
    ''' Reads len characters one at a time; len 0 returns an empty string.
    ''' </summary>
    Function ReadStr(ByVal i As Integer, ByVal len As Integer) As String
        Dim b As Char
        Dim n As String
        n = ""
        For c As Integer = 1 To len
            FileGet(i, b)
            n = n & b
        Next c
        ReadStr = n
    End Function
    ''' <summary>
    ''' Left-pads to two characters: "7" becomes "07", and "" becomes "0".
    ''' </summary>
    Function str2(ByVal s As String)
        If (s.Length < 2) Then
            str2 = "0" & s
        Else
            str2 = s

        End If
    End Function
    ''' <summary>
    ''' Bytes arrive most significant first and are stored reversed, so on a little-endian machine
    ''' the bytes 00 00 01 02 give 258.
    ''' </summary>
    Function ReadLFlip(ByVal i As Integer) As Long
        Dim flip(4) As Byte
        FileGet(i, flip(3))
        FileGet(i, flip(2))
        FileGet(i, flip(1))
        FileGet(i, flip(0))
        ReadLFlip = BitConverter.ToInt32(flip, 0)
    End Function
    Function ReadLong(ByVal i As Integer) As Long
        Dim l As Int32
        FileGet(i, l)
        ReadLong = l
    End Function
    Function ReadSingle(ByVal i As Integer) As Single
        Dim s As Single
        FileGet(i, s)
        ReadSingle = s
    End Function
    ''' <summary>
    ''' Scans four-byte tags. On FORM, it reads the length and the next eight characters; other FORM
    ''' bodies are skipped by jumping to op+len, which is measured from just after the length field.
    ''' On success the position is left just past the tag.
    ''' </summary>
    Function SeekHier(ByVal f As Integer)
        Do While Not EOF(f)
            Dim s As String
            s = ReadStr(f, 4)
            If s = "FORM" Then
                Dim len As Long, op As Long
                len = ReadLFlip(f)
                op = Seek(f)
                s = ReadStr(f, 8)
                If s = "DTRMHIER" Then
                    SeekHier = True
                    Exit Function

                Else
                    Seek(f, op + len)
                End If
            End If
        Loop
        SeekHier = False
       
    End Function
    ''' <summary>
    ''' Depth-first. A node whose parent name matches no node already in the tree is not attached
    ''' anywhere, and the search does not descend below a matching node.
    ''' </summary>
    Function FindParent(ByRef node As HierEntry, ByRef newnode As HierEntry)

        If (node.name = newnode.parentname) Then
            node.nch += 1
            ReDim Preserve node.children(0 To node.nch - 1)
            node.children(node.nch - 1) = newnode
        Else
            For c As Integer = 0 To node.nch - 1
                FindParent(node.children(c), newnode)
            Next c

        End If

    End Function
    Function ReadHier(ByVal fname As String) As Hierarchy

        Dim f As Integer
        f = FreeFile()
        FileOpen(f, fname, OpenMode.Binary, OpenAccess.Default, OpenShare.Default)
        GetShipMeshData(f)
        ' Rewinds to the start before scanning, whatever position the previous call left.
        Seek(f, 1)
        Dim h As New Hierarchy
        If Not SeekHier(f) Then
            FileClose(f)
            Return Nothing
        End If
        ' Sized to Seek(f)-1 bytes, which is everything before the current position: with Seek at
        ' 21, indices run 0 to 19, giving 20 bytes and ending with the DTRMHIER tag.
        ReDim h.predata(0 To Seek(f) - 2)
        Seek(f, 1)
        FileGet(f, h.predata)
        'DTRMHIER
        h.len = ReadLFlip(f)
        h.olen = h.len
        ' The count includes the root, so the loop below reads count-1 further records.
        h.count = ReadLong(f)
        h.ROOT = New HierEntry
        h.ROOT.lname = ReadLong(f)
        h.ROOT.name = ReadStr(f, h.ROOT.lname)
        h.ROOT.lParentName = ReadLong(f)
        ' The root is given an empty parent name, which makes GetSizeandCount store a parent
        ' length of 0 when writing.
        h.ROOT.parentname = ""
        h.ROOT.pos(0) = ReadSingle(f)
        h.ROOT.pos(1) = ReadSingle(f)
        h.ROOT.pos(2) = ReadSingle(f)
        h.ROOT.ori(0) = ReadSingle(f)
        h.ROOT.ori(1) = ReadSingle(f)
        h.ROOT.ori(2) = ReadSingle(f)
        h.ROOT.sca(0) = ReadSingle(f)
        h.ROOT.sca(1) = ReadSingle(f)
        h.ROOT.sca(2) = ReadSingle(f)
        h.ROOT.she(0) = ReadSingle(f)
        h.ROOT.she(1) = ReadSingle(f)
        h.ROOT.she(2) = ReadSingle(f)
        FileGet(f, h.ROOT.unk(0))

        FileGet(f, h.ROOT.unk(1))

        FileGet(f, h.ROOT.unk(2))


        h.ROOT.nch = 0
        For c As Integer = 1 To h.count - 1

            Dim node As New HierEntry
            node.lname = ReadLong(f)
            node.name = ReadStr(f, node.lname)
            node.lParentName = ReadLong(f)
            node.parentname = ReadStr(f, node.lParentName)

            node.pos(0) = ReadSingle(f)
            node.pos(1) = ReadSingle(f)
            node.pos(2) = ReadSingle(f)
            node.ori(0) = ReadSingle(f)
            node.ori(1) = ReadSingle(f)
            node.ori(2) = ReadSingle(f)
            node.sca(0) = ReadSingle(f)
            node.sca(1) = ReadSingle(f)
            node.sca(2) = ReadSingle(f)
            node.she(0) = ReadSingle(f)
            node.she(1) = ReadSingle(f)
            node.she(2) = ReadSingle(f)
            FileGet(f, node.unk(0))
            FileGet(f, node.unk(1))
            FileGet(f, node.unk(2))
            node.nch = 0
            FindParent(h.ROOT, node)

        Next
        ' Seek is 1-based, so FileLen - Seek + 1 bytes follow the hierarchy.
        ReDim h.postdata(0 To FileLen(fname) - Seek(f))
        FileGet(f, h.postdata)
        FileClose(f)
        ReadHier = h
    End Function
    ''' <summary>
    ''' Each record takes 4+name, 4+parent name, 48 bytes of floats and 3 bytes; name "a" with an
    ''' empty parent gives 5+4+51=60. It also refreshes lname and lParentName from the strings so
    ''' the lengths that are written match.
    ''' </summary>
    Function GetSizeandCount(ByRef count As Integer, ByRef h As HierEntry) As Long
        count += 1
        Dim len As Long = 0
        h.lname = h.name.Length
        len = len + (4 + h.lname)
        h.lParentName = h.parentname.Length
        len += 4 + h.lParentName
        len = len + 4 * 12 + 3
        For c As Integer = 0 To h.nch - 1
            len = len + GetSizeandCount(count, h.children(c))
        Next
        GetSizeandCount = len
    End Function
    Function UpdateLensAndCount(ByRef h As Hierarchy)
        Dim c As Integer
        ' The extra 4 covers the count field that precedes the records; c starts at 0 and is
        ' incremented once per node.
        h.len = 4 + GetSizeandCount(c, h.ROOT)
        h.count = c
    End Function
    Function WriteLong(ByVal f As Integer, ByVal l As Integer)
        FilePut(f, l)
    End Function
    ''' <summary>
    ''' Swaps the bytes into big-endian order, mirroring ReadLFlip.
    ''' </summary>
    Function WriteLFlip(ByVal f As Integer, ByVal l As Integer)
        Dim b() As Byte
        b = BitConverter.GetBytes(l)
        Dim tb As Byte
        tb = b(0)
        b(0) = b(3)
        b(3) = tb
        tb = b(1)
        b(1) = b(2)
        b(2) = tb
        FilePut(f, b)
    End Function
    Function WriteStr(ByVal file As Integer, ByVal s As String)
        For c As Integer = 0 To s.Length - 1
            FilePut(file, s.Chars(c))
        Next
    End Function
    Function WriteRecursive(ByVal file As Integer, ByRef h As HierEntry)
        WriteLong(file, h.lname)
        WriteStr(file, h.name)
        WriteLong(file, h.lParentName)
        WriteStr(file, h.parentname)
        ' Fields are written in the same order that ReadHier reads them.
        FilePut(file, h.pos)
        FilePut(file, h.ori)
        FilePut(file, h.sca)
        FilePut(file, h.she)
        FilePut(file, h.unk)
        For c As Integer = 0 To h.nch - 1
            WriteRecursive(file, h.children(c))
        Next
    End Function
    Function WriteData(ByRef h As Hierarchy, ByVal fname As String)
        UpdateLensAndCount(h)
        Dim file As Integer
        file = FreeFile()
        ' Binary mode does not cut an existing file, so an old, longer file is removed first.
        If Dir(fname) <> "" Then Kill(fname)
        FileOpen(file, fname, OpenMode.Binary, OpenAccess.Default, OpenShare.Default)
        FilePut(file, h.predata)
        ' Moves back past the 8-byte tag and the 4-byte FORM length at the end of predata to reach
        ' that length field.
        Seek(file, Seek(file) - 12)
        Dim newlen
        newlen = ReadLFlip(file)
        ' With a FORM length of 500, olen 100 and len 120, the patched length is 520.
        newlen = newlen + (h.len - h.olen)
        Seek(file, Seek(file) - 4)
        WriteLFlip(file, newlen)
        'DTRMHIER
        Seek(file, Seek(file) + 8)
        WriteLFlip(file, h.len)
        WriteLong(file, h.count)
        WriteRecursive(file, h.ROOT)
        FilePut(file, h.postdata)
        FileClose(file)

    End Function
End Module
