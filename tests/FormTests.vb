Imports System.Reflection

Public Class FormTests
    ''' <summary>Raises the form's own mouse events, so its Handles methods run.</summary>
    Private Class TestForm
        Inherits frmMain

        ''' <summary>
        ''' Sends a left-button down, move and up at one point through the On* methods, so the
        ''' form's handlers see a single click at X, Y.
        ''' </summary>
        Public Sub ClickAt(X As Integer, Y As Integer)
            Dim e As New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0)
            OnMouseDown(e)
            OnMouseMove(e)
            OnMouseUp(e)
        End Sub

        Public Function Field(Name As String) As Object
            ' The field is looked up on frmMain rather than on Me.GetType, because GetField does
            ' not return private fields declared on a base type.
            Return GetType(frmMain).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Me)
        End Function

        ' Hides the form under Draw's lock and waits for the worker, which stops once hidden.
        Public Sub StopAndClose()
            SyncLock Me
                Visible = False
            End SyncLock
            ' Join blocks until the worker thread ends, so Close runs only after the worker has
            ' stopped.
            CType(Field("ThreadDoStuff"), Threading.Thread).Join()
            Close()
        End Sub
    End Class

    Private Shared Function Cell(Form As TestForm, X As Integer, Y As Integer) As mdlMain.Stuffs
        Dim world As CWorld = Form.Field("myStuff")
        ' Holds the world's lock, so this read does not interleave with other code that locks the
        ' same world.
        SyncLock world
            Return world.GetCell(X, Y).GetStuff()
        End SyncLock
    End Function

    ''' <summary>Waits for the worker to draw the colour at the pixel into the back buffer.</summary>
    Private Shared Function DrawnAs(Form As TestForm, X As Integer, Y As Integer, Colour As Color) As Boolean
        For i As Integer = 1 To 200
            SyncLock Form
                ' ARGB values are compared because Color equality also compares names, so a pixel
                ' read back would not equal a named colour. The Return inside SyncLock still
                ' releases the lock.
                If CType(Form.Field("myBackBuffer"), Bitmap).GetPixel(X, Y).ToArgb() = Colour.ToArgb() Then Return True
            End SyncLock
            Threading.Thread.Sleep(10)
        Next
        Return False
    End Function

    ''' <summary>Shows the form with Brick picked, runs Body and stops the worker.</summary>
    Private Shared Sub WithBrickPicked(Body As Action(Of TestForm))
        Dim form As New TestForm
        form.Show()
        Try
            ' The list index is set from the enum value, so this relies on the list's order
            ' matching mdlMain.Stuffs.
            form.lstStuff.SelectedIndex = mdlMain.Stuffs.BRICK
            Body(form)
        Finally
            form.StopAndClose()
        End Try
    End Sub

    <Fact>
    Public Sub PaintAndDraw()
        WithBrickPicked(
            Sub(form)
                ' The test expects pixel (52, 52) to land on cell (10, 10) and the brush to cover
                ' cells 8 to 12 on each axis.
                form.ClickAt(52, 52)

                ' Scans one cell beyond the brush on every side, so any spill into rows or columns
                ' 7 and 13 fails the test.
                For x As Integer = 7 To 13
                    For y As Integer = 7 To 13
                        Dim inBrush As Boolean = x >= 8 And x <= 12 And y >= 8 And y <= 12
                        Assert.Equal(If(inBrush, mdlMain.Stuffs.BRICK, mdlMain.Stuffs.AIR), Cell(form, x, y))
                    Next
                Next
                ' The worker, not the click, paints the back buffer, so the colour is polled.
                Assert.True(DrawnAs(form, 52, 52, Color.Gray))

                form.lstStuff.SelectedIndex = mdlMain.Stuffs.AIR
                ' Painting AIR with the same brush clears the brick that was painted before.
                form.ClickAt(52, 52)
                Assert.Equal(mdlMain.Stuffs.AIR, Cell(form, 10, 10))
                Assert.True(DrawnAs(form, 52, 52, Color.Black))
            End Sub)
    End Sub

    <Fact>
    Public Sub ClickPaintsTheCellUnderThePointer()
        WithBrickPicked(
            Sub(form)
                ' With a draw width of 0, only one cell is painted: pixel (13, 13) is expected to
                ' hit cell (2, 2) while (3, 3) stays AIR.
                form.txtDrawWidth.Value = 0
                form.ClickAt(13, 13)

                Assert.Equal(mdlMain.Stuffs.BRICK, Cell(form, 2, 2))
                Assert.Equal(mdlMain.Stuffs.AIR, Cell(form, 3, 3))
            End Sub)
    End Sub

    <Fact>
    Public Sub ResizeStartsAFreshWorld()
        WithBrickPicked(
            Sub(form)
                form.ClickAt(52, 52)
                ' The resize is expected to replace the world, so the brick painted at (10, 10) is
                ' gone and the sizes are those of the new world.
                form.ClientSize = New Size(200, 100)

                ' The field is read after the resize, so this is the new world object.
                Dim world As CWorld = form.Field("myStuff")
                Assert.Equal(38, world.GetWidth())
                Assert.Equal(18, world.GetHeight())
                Assert.Equal(mdlMain.Stuffs.AIR, Cell(form, 10, 10))
            End Sub)
    End Sub
End Class
