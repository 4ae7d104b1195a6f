Module BMSH
    ''' <summary>
    ''' One mesh as read from the file. shipVtx has one unused trailing slot, and fcLst holds
    ''' noFcLists filled entries.
    ''' </summary>
    Class shpMesh
        Public STATtag As Long
        Public dwordsPerVtx As Long
        Public noVtcs As Long
        Public shipVtx() As vtx1B
        Public bkgrVtx() As vtx05
        Public noFcLists As Integer
        Public fcListType() As Long
        Public fcLst() As faceList
    End Class
    Class vtx05
        Public vCo(2) As Single
        Public sepr1 As Single
        Public tint As Long
    End Class
    ''' <summary>
    ''' The on-disk vertex layout is 40 bytes, read field by field in this order.
    ''' </summary>
    Class vtx1B
        Public vCo(2) As Single
        Public sepr1 As Integer
        Public vN(2) As Single
        Public sepr2 As Integer
        Public tCo As texCo
    End Class
    Class texCo
        Public u As Single
        Public v As Single
    End Class
    Class faceList
        Public noFcIdcs As Long
        Public faceIdx() As Integer
    End Class
    Class bmshB
        Public tID As String
        Public altLf As Long
        Public LOD As Long
        Public noMshs As Long
        Public shipmesh() As shpMesh
    End Class

    Public Function SeekThroughNRMLS(ByVal f As Integer)
        Do Until EOF(f)

            Dim sz As Long
            Dim loc As Long
            Dim s As String
            s = ReadStr(f, 4)
            If s = "NRML" Or s = "LMIP" Then
                sz = ReadLFlip(f)
                ' loc is the position just after the size field, so Seek(loc + sz) skips the whole
                ' chunk however far the MULT parse got.
                loc = Seek(f)
                s = ReadStr(f, 4)
                If s = "MULT" Then
                    Dim chLng As Long
                    ReadLong(f) 'MTcb
                    chLng = ReadLong(f)
                    ReadStr(f, chLng) 'MTRL
                    chLng = ReadLong(f)
                    ReadStr(f, chLng)
                    ReadLong(f) 'DIM3
                    ReadStr(f, 4)
                    ReadLong(f)
                    s = ReadStr(f, 4)
                    If s = "BMSH" Then
                        ' On success the file is left just after the BMSH tag, which
                        ' GetShipMeshData relies on.
                        Return True
                    End If
                End If
                Seek(f, loc + sz)
            End If
        Loop

        Return False
    End Function

    Public Function SeekToBMSH(ByVal f As Integer)

        Do Until EOF(f)

            Dim s As String
            Dim sz As Long
            Dim loc As Long

            s = ReadStr(f, 4)

            If s = "FORM" Then
                sz = ReadLFlip(f)
                loc = Seek(f)
                s = ReadStr(f, 4)
                If s = "HVMD" Then 'Check header
                    ' The first HVMD form decides the result; later FORM chunks are never
                    ' searched.
                    Return SeekThroughNRMLS(f)
                End If
                'We keep going, continue on loc + size 
                Seek(f, loc + sz)
            End If

        Loop

        Return False


    End Function

    Public max(2) As Single
    Public min(2) As Single

    Public frm As Form2

    Public Function CheckMax(ByRef s() As Single, ByRef s2() As Single)
        'Checks if it is greater than max
        If s(0) > s2(0) Then
            ' s is the vertex's own vCo array, so clamping changes the stored coordinate, not only
            ' the bound.
            If s(0) > 4000 Then
                s(0) = 4000 'We want to store ogl data in normalish floats
            End If
            s2(0) = s(0)
        End If
        If s(1) > s2(1) Then
            If s(1) > 4000 Then
                s(1) = 4000

            End If
            s2(1) = s(1)
        End If
        If s(2) > s2(2) Then
            If s(2) > 4000 Then
                s(2) = 4000
            End If
            s2(2) = s(2)
        End If


    End Function

    Public Function CheckMin(ByVal s() As Single, ByRef s2() As Single)
        'Checks if it is less than min
        If s(0) < s2(0) Then
            If s(0) < -4000 Then
                s(0) = -4000 'We want to store ogl data in normalish floats
            End If
            s2(0) = s(0)
        End If
        If s(1) < s2(1) Then
            If s(1) < -4000 Then
                s(1) = -4000
            End If
            s2(1) = s(1)
        End If
        If s(2) < s2(2) Then
            If s(2) < -4000 Then
                s(2) = -4000

            End If
            s2(2) = s(2)
        End If

    End Function

    Private Function BytesLeft(ByVal f As Integer) As Long
        ' Seek is 1-based and points at the next byte, hence the + 1. For example, LOF = 100 and
        ' Seek = 1 gives 100 bytes left.
        Return LOF(f) - Seek(f) + 1
    End Function

    Public Function readInt(ByVal f As Integer) As Integer
        ' The Short is sign-extended, so stored values above 32767 come back negative and fail the
        ' idx < 0 check.
        Dim sh As Short
        FileGet(f, sh)
        Return sh
    End Function

    Public Function DrawLine(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByRef b As Bitmap)
        'Bresenham's Line Algorithm (widely used amongst others byte-level graphics programmers)

        Dim x As Integer
        Dim ystep As Single

        'Order the x coordinates s.t. x2>x1
        If x2 < x1 Then
            Dim tmp As Integer = x1
            x1 = x2
            x2 = tmp

            tmp = y1
            y1 = y2
            y2 = tmp
        End If
        'Compute the change in y as a fxn of a unit x change
        ystep = (y2 - y1) / (x2 - x1)

        'NOt taking into account cases where s<-1, s>1,etc!!
        For x = 1 To x2 - x1 Step 1
            b.SetPixel(x1 + (x - 1), y1 + ystep * (x - 1), Color.White)
        Next
    End Function

    Public Function GetPt(ByRef verts() As vtx1B, ByVal indx As Integer, ByRef min() As Single, ByRef max() As Single, ByVal sz1() As Integer) As Integer()
        Dim j As Integer
        Dim v, m1, m2, d As Double 'Note, if d is int then you get rounding errors
        Dim c(3) As Integer
        For j = 0 To 2
            v = verts(indx).vCo(j)
            m1 = min(j)
            m2 = max(j)
            ' This maps a coordinate linearly into pixels. For example, v = 0, min = -10, max = 30
            ' and sz = 300 gives (10 / 40) * 300 = 75. Int floors the result.
            d = ((v - m1) / (m2 - m1)) * sz1(j)
            c(j) = Int(d)
        Next
        Return c
    End Function

    Public Function DrawTri(ByRef verts() As vtx1B, ByVal min() As Single, ByVal max() As Single, ByVal inx() As Long, ByRef b As Graphics, ByRef b2 As Graphics, ByVal sz() As Integer)
        'Will Draw the verts with the data
        Dim p As Pen
        Dim a() As Integer = GetPt(verts, inx(0), min, max, sz)
        Dim c() As Integer = GetPt(verts, inx(1), min, max, sz)
        Dim d() As Integer = GetPt(verts, inx(2), min, max, sz)
        p = New Pen(Color.Black)

        p.Width = 1
        ' b is the top view using x and y; b2 below is the side view using x and z.
        b.DrawLine(p, a(0), a(1), c(0), c(1))
        b.DrawLine(p, c(0), c(1), d(0), d(1))
        b.DrawLine(p, d(0), d(1), a(0), a(1))

        b2.DrawLine(p, a(0), a(2), c(0), c(2))
        b2.DrawLine(p, c(0), c(2), d(0), d(2))
        b2.DrawLine(p, d(0), d(2), a(0), a(2))
        p.Dispose()

    End Function

    Public Function ReadVerts(ByVal f As Integer, ByVal ln As Long) As shpMesh()
        ' Each mesh needs at least three 4-byte longs (tag, type and count), so a count above
        ' remaining bytes \ 12 cannot be valid.
        If ln < 0 Or ln > BytesLeft(f) \ 12 Then
            Return Nothing
        End If
        Dim ret(ln) As shpMesh
        Dim i As Integer
        Dim tag As Long
        Dim keepList() As Boolean 'Which face lists are kept
        Dim vrts() As vtx1B
        Dim j As Integer
        Dim vtxCnt, fcListCnt, listType As Long

        ' The bounds start at zero rather than at the first vertex, so the range always includes
        ' the origin.
        max(0) = 0
        max(1) = 0
        max(2) = 0
        min(0) = 0
        min(1) = 0
        min(2) = 0

        'Code to draw in frm
        For i = 1 To ln
            tag = ReadLong(f) 'STAT
            tag = ReadLong(f) '32-bit types
            If tag = 27 Then
                vtxCnt = ReadLong(f) 'vertex count
            Else
                Return Nothing
            End If
            ' Each vertex read below takes ten 4-byte fields (three coordinates, sepr1, three
            ' normal values, sepr2, u, v), which is 40 bytes. A count that cannot fit in the
            ' remaining bytes is rejected before the array is sized.
            If vtxCnt < 0 Or vtxCnt > BytesLeft(f) \ 40 Then
                Return Nothing
            End If
            ret(i - 1) = New shpMesh

            ret(i - 1).noVtcs = vtxCnt
            ReDim vrts(vtxCnt)

            ' A new form is created for every mesh, and only the last one is filled by drawTris.
            frm = New Form2 'Create our new form, in which to plot the thing..
            For j = 0 To vtxCnt - 1
                vrts(j) = New vtx1B
                FileGet(f, vrts(j).vCo)
                'Check the max's and min's
                CheckMax(vrts(j).vCo, max)
                CheckMin(vrts(j).vCo, min)
                FileGet(f, vrts(j).sepr1)
                FileGet(f, vrts(j).vN)
                FileGet(f, vrts(j).sepr2)
                vrts(j).tCo = New texCo
                FileGet(f, vrts(j).tCo.u)
                FileGet(f, vrts(j).tCo.v)
            Next
            ret(i - 1).shipVtx = vrts 'We stick our vertex list in the shpMesh
            frm.Activate() 'Bring our new form to the front
            fcListCnt = readInt(f) 'Bring in our next type's dword
            If fcListCnt < 0 Or fcListCnt > BytesLeft(f) \ 4 Then
                Return Nothing
            End If
            ReDim keepList(fcListCnt)
            For j = 1 To fcListCnt
                listType = ReadLong(f)
                ' Only face lists whose type dword is 514 are stored. cnt counts the stored ones,
                ' so fcLst slots from cnt upward stay Nothing and noFcLists must bound any loop
                ' over fcLst.
                If listType = 514 Then
                    keepList(j - 1) = True
                Else
                    keepList(j - 1) = False
                End If
            Next

            Dim cnt As Integer
            Dim n, k1 As Long
            cnt = 0
            ReDim ret(i - 1).fcLst(fcListCnt - 1) 'We create an array with upper bounds = the number of face lists!
            For j = 0 To fcListCnt - 1
                n = ReadLong(f)
                If n < 0 Then
                    Return Nothing
                End If
                If keepList(j) = True Then
                    ' Kept indices are read as 2-byte shorts, so n indices need 2 * n bytes.
                    If n > BytesLeft(f) \ 2 Then
                        Return Nothing
                    End If

                    ret(i - 1).fcLst(cnt) = New faceList
                    ReDim ret(i - 1).fcLst(cnt).faceIdx(n)
                    ret(i - 1).fcLst(cnt).noFcIdcs = n
                    For k1 = 0 To n - 1
                        Dim idx As Integer = readInt(f)
                        ' The vertex array holds vtxCnt + 1 slots and the last is never filled, so
                        ' indices must stay below vtxCnt or GetPt would read a missing vertex.
                        If idx < 0 Or idx >= vtxCnt Then
                            Return Nothing
                        End If
                        ret(i - 1).fcLst(cnt).faceIdx(k1) = idx
                    Next
                    cnt = cnt + 1
                Else 'Else, we just skip and correspondingly discard the data..!!!
                    Seek(f, Seek(f) + (4 * n))
                End If
            Next
            ret(i - 1).noFcLists = cnt 'We have cnt face lists!
        Next

        ' Every axis is widened using max(0) after max(0) has already grown. For example, max(0) =
        ' 20 becomes 30, then 15 is added to max(1).
        max(0) = max(0) + (max(0) / 2)
        max(1) = max(1) + (max(0) / 2)
        max(2) = max(2) + (max(0) / 2)
        min(0) = min(0) - (max(0) / 2)
        min(1) = min(1) - (max(0) / 2)
        min(2) = min(2) - (max(0) / 2)

        Return ret
    End Function

    'Draw the triangles, pdf in x-y, x-z
    Public Function drawTris(ByRef shp() As shpMesh, ByVal ns As Integer)
        Dim b As Bitmap
        Dim b2 As Bitmap
        Dim h, j, k As Integer
        Dim n2() As Long
        Dim sizes(2) As Integer
        'Take Max and Min
        Dim cd() As Double = {max(0) - min(0), max(1) - min(1), max(2) - min(2)}
        'Create Bitmap
        If cd(0) < cd(1) Then
            If cd(1) < cd(2) Then
                sizes(2) = 300
                sizes(1) = Int((cd(1) / cd(2)) * 300)
                sizes(0) = Int((cd(0) / cd(2)) * 300)
            Else
                sizes(1) = 300
                sizes(2) = Int((cd(2) / cd(1)) * 300)
                sizes(0) = Int((cd(0) / cd(1)) * 300)
            End If
        Else
            If cd(0) < cd(2) Then
                sizes(2) = 300
                sizes(1) = Int((cd(1) / cd(2)) * 300)
                sizes(0) = Int((cd(0) / cd(2)) * 300)
            Else
                sizes(0) = 300
                sizes(1) = Int((cd(1) / cd(0)) * 300)
                sizes(2) = Int((cd(2) / cd(0)) * 300)
            End If
        End If
        b = New Bitmap(sizes(0), sizes(1), Imaging.PixelFormat.Format24bppRgb)
        b2 = New Bitmap(sizes(0), sizes(2), Imaging.PixelFormat.Format24bppRgb)
        Dim g, g2 As Graphics
        g = Graphics.FromImage(b)
        g2 = Graphics.FromImage(b2)
        g.Clear(Color.White)
        g2.Clear(Color.White)

        For h = 0 To ns - 1
            For k = 0 To shp(h).noFcLists - 1
                For j = 0 To shp(h).fcLst(k).noFcIdcs - 1 Step 3
                    If j + 2 >= shp(h).fcLst(k).noFcIdcs Then
                        Exit For
                    End If
                    ReDim n2(2)
                    n2(0) = shp(h).fcLst(k).faceIdx(j)
                    n2(1) = shp(h).fcLst(k).faceIdx(j + 1)
                    n2(2) = shp(h).fcLst(k).faceIdx(j + 2)
                    DrawTri(shp(h).shipVtx, min, max, n2, g, g2, sizes)
                Next
            Next
        Next
        g.Dispose()
        g2.Dispose()

        ' The picture boxes are sized to match their bitmaps so each view shows unscaled.
        frm.sz = sizes
        frm.bbit2 = b2
        frm.PickerPicLeft.Width = b2.Width
        frm.PickerPicLeft.Height = b2.Height

        frm.bbit1 = b
        frm.PickerPicUp.Width = b.Width
        frm.PickerPicUp.Height = b.Height

    End Function

    Public Function GetShipMeshData(ByVal f As Integer)
        'Put the pointer in the right place, then read the files..
        If Not SeekToBMSH(f) Then
            frm = Nothing
            Return Nothing
        End If
        ' The type id and size that follow the BMSH tag are read only to step past them before the
        ' mesh count.
        ReadLong(f) 'Typeid
        ReadLong(f) 'Size
        Dim ns As Long
        ns = ReadLong(f) 'We just bring in the value to here to use along the way..!!
        Dim ret() As shpMesh
        ret = ReadVerts(f, ns)
        If ret Is Nothing Then
            Return Nothing
        End If

        drawTris(ret, ns)
    End Function

End Module
