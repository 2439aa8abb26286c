''' <summary>
''' Runs a grid simulation of materials in a window and lets the user paint materials into it with
''' the mouse. Form1_Load starts a background thread that repeatedly ticks the world and redraws it
''' until the form is no longer visible. Every resize builds a new empty world sized to the client
''' area in cells of myScale pixels, plus a matching back-buffer bitmap. Draw paints each non-empty
''' cell as a coloured square into the back buffer and then copies the frame to the form. SyncLock
''' Me keeps the graphics objects steady while they are used, and locking the world object keeps
''' ticks, drawing and mouse painting from touching its cells at the same time.
''' </summary>
Public Class frmMain

    <STAThread()> Public Shared Sub Main()
        Application.Run(New frmMain)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Replaced with a new object on every resize, so code that locks it must lock the instance it
    ''' then goes on to use.
    ''' </summary>
    Dim myStuff As CWorld

    Dim myBackBufferGraphics As System.Drawing.Graphics
    Dim myBackBuffer As System.Drawing.Bitmap
    Dim myGraphics As System.Drawing.Graphics
    Dim myRandom As New Random
    ''' <summary>
    ''' Pixel size of one cell; resizing, drawing and mouse mapping all divide or multiply by it.
    ''' </summary>
    Dim myScale As Integer = 5

    Dim myMouseDown As Boolean
    ''' <summary>
    ''' Created with the form but only started in Form1_Load, once the form has been shown.
    ''' </summary>
    Dim ThreadDoStuff As New System.Threading.Thread(AddressOf DoStuffThread)
    ''' <summary>
    ''' Each pass ticks and then draws, sleeping 1 ms to yield. Visible is checked only after a
    ''' pass, so at least one tick and draw always run.
    ''' </summary>
    Public Sub DoStuffThread()

        Do
            DoStuff()
            Draw()
            System.Threading.Thread.Sleep(1)
        Loop While Me.Visible

    End Sub
    Public Sub DoStuff()

        ' Form1_Resize may replace myStuff meanwhile, so the world that is locked is the one ticked.
        Dim world As CWorld = myStuff
        SyncLock world

            world.Tick(txtSpeed.Value)

        End SyncLock
    End Sub
    Public Sub Draw()

        ' Shares this lock with Form1_Resize, so the buffer and the form graphics cannot be
        ' disposed and replaced partway through a frame.
        SyncLock Me

            If Me.Visible = False Then Exit Sub

            ' Cells that map to black are skipped below, so this clear is what paints them.
            myBackBufferGraphics.Clear(Color.Black)


            Dim c As Color

            SyncLock myStuff

                For x As Integer = 0 To myStuff.GetWidth
                    For y As Integer = 0 To myStuff.GetHeight


                        Select Case myStuff.GetCell(x, y).GetStuff
                            Case mdlMain.Stuffs.SAND
                                c = Color.Yellow
                            Case mdlMain.Stuffs.BRICK
                                c = Color.Gray
                            Case mdlMain.Stuffs.WATER
                                c = Color.Blue
                            Case mdlMain.Stuffs.PLANT
                                c = Color.Green
                            Case mdlMain.Stuffs.FIRE
                                c = Color.Red
                            Case mdlMain.Stuffs.OIL
                                c = Color.FromArgb(140, 0, 140)
                            Case mdlMain.Stuffs.SALTWATER
                                c = Color.FromArgb(100, 100, 255)
                            Case mdlMain.Stuffs.SALT
                                c = Color.White
                            Case mdlMain.Stuffs.WOOD
                                c = Color.Brown
                            Case mdlMain.Stuffs.WATERSPOUT
                                c = Color.FromArgb(100, 100, 150)
                            Case mdlMain.Stuffs.OILSPOUT
                                c = Color.FromArgb(150, 90, 150)
                            Case mdlMain.Stuffs.TORCH
                                c = Color.FromArgb(180, 160, 130)
                            Case mdlMain.Stuffs.WOODDUST
                                c = Color.BurlyWood
                            Case mdlMain.Stuffs.SKROLLY
                                c = Color.Violet
                            Case mdlMain.Stuffs.MOLD
                                c = Color.GreenYellow
                            Case Else
                                c = Color.Black
                        End Select

                        If c.Equals(Color.Black) = False Then
                            ' At scale 1 each cell is a single pixel, so SetPixel is used instead
                            ' of making a brush.
                            If myScale = 1 Then
                                myBackBuffer.SetPixel(x, y, c)
                            Else
                                ' One brush is made and disposed for each painted cell.
                                Using brush As New System.Drawing.SolidBrush(c)
                                    myBackBufferGraphics.FillRectangle(brush, x * myScale, y * myScale, myScale, myScale)
                                End Using
                            End If
                        End If

                    Next y
                Next x

            End SyncLock

            ' The frame is built off-screen and copied in one call, so the form never shows a
            ' half-drawn grid.
            myGraphics.DrawImageUnscaled(myBackBuffer, 0, 0)

        End SyncLock
    End Sub
    Private Sub Form1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' Only sets the flag; the painting itself is done in MouseMove and MouseUp.
        myMouseDown = True
    End Sub
    Private Sub Form1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove

        SyncLock myStuff

            If myMouseDown = False Then Exit Sub

            ' Integer division gives the cell that Draw puts under the pointer. At scale 5, pixels
            ' 10 to 14 give cell 2.
            Dim x As Integer = e.X \ myScale
            Dim y As Integer = e.Y \ myScale

            ' The brush is a square 2 * txtDrawWidth + 1 cells wide. With width 2 at cell (10,10)
            ' it covers 8 to 12 on both axes, which is 25 cells, clipped at the edges by InBounds.
            For xx As Integer = x - txtDrawWidth.Value To x + txtDrawWidth.Value
                For yy As Integer = y - txtDrawWidth.Value To y + txtDrawWidth.Value

                    If myStuff.InBounds(xx, yy) Then
                        ' The selected list index is passed straight in as the material, so the
                        ' list order has to match the values SetStuff expects.
                        myStuff.GetCell(xx, yy).SetStuff(lstStuff.SelectedIndex, False)
                    End If

                Next yy
            Next xx
        End SyncLock
    End Sub
    Private Sub Form1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        ' Paints once more at the release point, so a click with no movement still paints.
        Form1_MouseMove(sender, e)
        myMouseDown = False
    End Sub
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadBrain()
        ' Shown before the worker starts, because the worker's loop stops as soon as Visible is
        ' false.
        Me.Show()

        ' Selects the first material so that painting always has a valid index.
        lstStuff.SelectedIndex = 0

        ThreadDoStuff.Priority = Threading.ThreadPriority.Highest
        ThreadDoStuff.Start()
    End Sub
    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        SyncLock Me
            ' When minimized the client area collapses, and a bitmap of that size could not be
            ' created.
            If Me.WindowState = FormWindowState.Minimized Then Exit Sub

            If myGraphics IsNot Nothing Then myGraphics.Dispose()
            myGraphics = Me.CreateGraphics
            ' Cell counts are floor(client / scale) - 1. For a 400 x 300 client at scale 5 this
            ' gives 79 and 59. Everything drawn so far is lost.
            myStuff = New CWorld(Math.Floor(Me.ClientSize.Width / myScale) - 1, Math.Floor(Me.ClientSize.Height / myScale) - 1)

            If myBackBufferGraphics IsNot Nothing Then myBackBufferGraphics.Dispose()
            If myBackBuffer IsNot Nothing Then myBackBuffer.Dispose()
            ' The back buffer covers the whole client area, not only the part the cells occupy.
            myBackBuffer = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
            myBackBufferGraphics = Graphics.FromImage(myBackBuffer)
        End SyncLock

    End Sub

End Class
