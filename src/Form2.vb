''' <summary>
''' Lets the user pick a 3D point from two views: PickerPicUp maps the mouse to X and Y, and
''' PickerPicLeft maps it to X and Z, both scaled between BMSH.min and BMSH.max. Mouse moves keep
''' the live coordinates in cpos, and a click copies them into ppos, after which UpdatePPos redraws
''' a red cross on fresh copies of bbit1 and bbit2. The caller must set sz, ppos, bbit1 and bbit2
''' before any mouse event or UpdatePPos call.
''' </summary>
Public Class Form2
    Public sz() As Integer
    Public ppos() As Single
    Public bbit1 As Bitmap
    Public bbit2 As Bitmap
    Public cpos(2) As Single
    Private Sub PickerPicUp_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PickerPicUp.MouseMove
        UpLbl.Text = "X: "
        Dim nx As Double
        ' Linear map from pixel to range: with sz(0)=100, min 0, max 10 and e.X=50, nx is 5.
        nx = e.X * (BMSH.max(0) - BMSH.min(0)) / sz(0) + BMSH.min(0)
        cpos(0) = nx
        UpLbl.Text = UpLbl.Text & Str(nx)
        UpLbl.Text = UpLbl.Text & "Y:"
        Dim ny As Double
        ' Pixel rows grow downward, so the row is measured up from the bottom edge and larger Y
        ' values sit higher.
        ny = (PickerPicUp.Height - e.Y) * (BMSH.max(1) - BMSH.min(1)) / sz(1) + BMSH.min(1)
        cpos(1) = ny
        UpLbl.Text = UpLbl.Text & Str(ny)
    End Sub
    Private Sub PickerPicLeft_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PickerPicLeft.MouseMove
        LeftLbl.Text = "X: "
        Dim nx As Double
        nx = e.X * (BMSH.max(0) - BMSH.min(0)) / sz(0) + BMSH.min(0)
        cpos(0) = nx
        LeftLbl.Text = LeftLbl.Text & Str(nx)
        LeftLbl.Text = LeftLbl.Text & "Z:"
        Dim nz As Double
        nz = (PickerPicLeft.Height - e.Y) * (BMSH.max(2) - BMSH.min(2)) / sz(2) + BMSH.min(2)
        cpos(2) = nz
        LeftLbl.Text = LeftLbl.Text & Str(nz)
    End Sub

    ''' <summary>
    ''' Inverse of the mouse mapping, truncated by Int: with the numbers above, ppos(0)=5 gives ppx
    ''' 50.
    ''' </summary>
    Public Sub UpdatePPos()
        Dim ppx As Integer
        ppx = Int((ppos(0) - BMSH.min(0)) / (BMSH.max(0) - BMSH.min(0)) * sz(0))
        Dim ppy As Integer
        ppy = PickerPicUp.Height - Int((ppos(1) - BMSH.min(1)) / (BMSH.max(1) - BMSH.min(1)) * sz(1))
        Dim ppz As Integer
        ppz = PickerPicLeft.Height - Int((ppos(2) - BMSH.min(2)) / (BMSH.max(2) - BMSH.min(2)) * sz(2))
        Dim newbit1 As Bitmap
        Dim newbit2 As Bitmap
        newbit1 = bbit1.Clone
        newbit2 = bbit2.Clone
        ' Only the copies are flipped and marked, so bbit1 and bbit2 stay unmarked and each redraw
        ' starts clean.
        newbit1.RotateFlip(RotateFlipType.RotateNoneFlipY)
        newbit2.RotateFlip(RotateFlipType.RotateNoneFlipY)
        Dim gr As Graphics
        Dim gr2 As Graphics
        gr = Graphics.FromImage(newbit1)
        gr2 = Graphics.FromImage(newbit2)
        Dim pen As New Pen(Color.Red, 2.0!)
        gr.DrawLine(pen, ppx - 3, ppy - 3, ppx + 3, ppy + 3)
        gr.DrawLine(pen, ppx + 3, ppy - 3, ppx - 3, ppy + 3)
        gr2.DrawLine(pen, ppx - 3, ppz - 3, ppx + 3, ppz + 3)
        gr2.DrawLine(pen, ppx + 3, ppz - 3, ppx - 3, ppz + 3)
        gr.Dispose()
        gr2.Dispose()
        pen.Dispose()
        ' The previously marked bitmaps are disposed before being replaced, so repeated clicks do
        ' not pile up image resources.
        If Not PickerPicUp.Image Is Nothing Then PickerPicUp.Image.Dispose()
        If Not PickerPicLeft.Image Is Nothing Then PickerPicLeft.Image.Dispose()
        PickerPicUp.Image = newbit1
        PickerPicLeft.Image = newbit2
    End Sub
    Private Sub Form2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


    End Sub

    Private Sub Form2_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Closed

    End Sub

    Private Sub PickerPicUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PickerPicUp.Click
        ppos(0) = cpos(0)
        ppos(1) = cpos(1)
        UpdatePPos()
    End Sub

    Private Sub PickerPicLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PickerPicLeft.Click
        ' X is shared by both views, so a click here also moves the cross in the top view.
        ppos(0) = cpos(0)
        ppos(2) = cpos(2)
        UpdatePPos()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
