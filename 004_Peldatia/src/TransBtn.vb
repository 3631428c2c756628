' Shows a small image control whose background shows through: the image's top-left pixel colour is
' keyed out, the picture is drawn into a cached bitmap, and mouse events shift it by one pixel to
' give hover and press feedback.
Imports System.Drawing.Imaging

Public Class TransBtn
    Inherits Control
    Public myImage As Bitmap
    Public orgPoint As Point
    Public isp As Boolean
    Private cacheImg As Bitmap
    Private attr As ImageAttributes
    ''' <summary>
    ''' Pixel offset used for both x and y. It is 1 at rest and while pressed, and 0 while hovered,
    ''' so hovering lifts the picture one pixel up and to the left.
    ''' </summary>
    Private MyStatus As Integer = 1
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If cacheImg Is Nothing Then
            ' Created once at the control's size at first paint. Image must already be assigned,
            ' because myImage is read below.
            cacheImg = New Bitmap(Me.Width, Me.Height)
        End If

        Using g As Graphics = Graphics.FromImage(cacheImg)
            g.Clear(BackColor)

            ' At the default 17x17 size, a 16x16 image at status 1 covers pixels 1 to 16, and at
            ' status 0 covers pixels 0 to 15.
            Dim destRegion As Rectangle = New Rectangle(MyStatus, MyStatus, myImage.Width, myImage.Height)
            g.DrawImage(myImage, destRegion, 0, 0, myImage.Width, myImage.Height, GraphicsUnit.Pixel, attr)
        End Using


        e.Graphics.DrawImage(cacheImg, 0, 0)
    End Sub

    Public Property Image() As Image
        Get
            Return myImage
        End Get
        Set(ByVal value As Image)
            myImage = DirectCast(value, Bitmap)
            attr = New ImageAttributes()
            ' The same low and high key makes exactly the colour of pixel (0,0) transparent
            ' everywhere. Images that are not Bitmaps fail the DirectCast above.
            attr.SetColorKey(myImage.GetPixel(0, 0), myImage.GetPixel(0, 0))
        End Set
    End Property
    Public Sub New(ByVal location As Point)
        MyBase.New()
        ' This style must be set before the next line, because Windows Forms rejects a transparent
        ' BackColor without it.
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
        Me.BackColor = Color.Transparent
        Me.Cursor = Cursors.Hand
        Me.orgPoint = location
        Me.Location = Me.orgPoint
        Me.Size = New Size(17, 17)
    End Sub

    Private Sub TransBtn_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        MyStatus = 1
        Me.Invalidate()
    End Sub

    Private Sub TransBtn_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        ' After release the pointer is still over the control, so the picture returns to the hover
        ' offset.
        MyStatus = 0
        Me.Invalidate()
    End Sub

    Private Sub TransBtn_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        MyStatus = 0
        Me.Invalidate()
    End Sub

    Private Sub TransBtn_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        MyStatus = 1
        Me.Invalidate()
    End Sub
End Class
