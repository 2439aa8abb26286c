''' <summary>
''' Simulates one creature that occupies a world cell and acts once per Tick. Tick ages a hunger
''' counter and then either removes the creature or runs DumbAI. DumbAI takes a random or habitual
''' sideways step or jump, eats toward the facing side and tries to breed with its neighbours. Moves
''' go through MoveTo, which copies the cell contents, and so this object, into an AIR cell and
''' repoints myCell. CallAIFunction exposes the actions by name, and they all share StoreInformation
''' and StorePleasure: eating and breeding write 2, seeing a plant or creature writes 1 and seeing
''' fire writes -1.
''' </summary>
Public Class CCreature
    Private myWorld As CWorld
    Private myCell As CWorld.CStuff
    Private myAI As CAI
    ''' <summary>
    ''' 0 means facing left and 1 means facing right. It is set only after a successful move, and
    ''' the creature starts facing right.
    ''' </summary>
    Private myLastDirection As Byte = 1
    ''' <summary>
    ''' Ticks since the last meal. Eat_Test resets it, and Sex_Test copies it into a newborn.
    ''' </summary>
    Private myLastAte As Int32

    Private myRandom As New System.Random()

    Public Sub New(ByRef World As CWorld, ByRef Cell As CWorld.CStuff, ByRef Brain As CBrain)
        myWorld = World
        myCell = Cell

        myAI = New CAI(Brain, Me)
    End Sub

    Public Sub New(ByRef World As CWorld, ByRef Cell As CWorld.CStuff)
        myWorld = World
        myCell = Cell

        myAI = New CAI(New CBrain(1000), Me)
    End Sub

    ''' <summary>
    ''' The world hands over the current cell each tick, so myCell is fresh before anything reads
    ''' it.
    ''' </summary>
    Public Sub Tick(ByRef Position As CWorld.CStuff)
        myCell = Position

        myLastAte += 1

        ' The limit is redrawn each tick between 500 and 999. With myLastAte at 700 and a draw of
        ' 150, the limit is 650 and the creature is removed.
        If myLastAte > (500 + myRandom.Next() Mod 500) Then
            ' SetStuff drops this creature from the cell.
            myCell.SetStuff(mdlMain.Stuffs.AIR, True)
        Else
            DumbAI()
        End If
    End Sub

    Public Sub DumbAI()
        ' While Fall returns a cell, the creature does nothing else this tick.
        If myWorld.Fall(myCell.GetX(), myCell.GetY()) IsNot Nothing Then Return

        Dim storeInformation As Object
        Dim storePleasure As Int32

        ' Cases 0 to 3 each have a 1 in 12 chance of a fixed-direction step or jump, with the
        ' other side as fallback. The other 8 in 12 keep the last direction.
        Select Case myRandom.Next() Mod 12
            Case 0
                If Not DumbLeft() Then
                    DumbRight()
                End If
            Case 1
                If Not DumbRight() Then
                    DumbLeft()
                End If
            Case 2
                If Not JumpLeft(storeInformation, storePleasure) Then
                    JumpRight(storeInformation, storePleasure)
                End If
            Case 3
                If Not JumpRight(storeInformation, storePleasure) Then
                    JumpLeft(storeInformation, storePleasure)
                End If
            Case Else
                If myLastDirection = 0 Then
                    If Not DumbLeft() Then
                        DumbRight()
                    End If
                Else
                    If Not DumbRight() Then
                        DumbLeft()
                    End If
                End If
        End Select

        ' Eating faces the side of the last successful move, which the Select above may have just
        ' changed.
        If myLastDirection = 0 Then
            EatLeft(storeInformation, storePleasure)
        Else
            EatRight(storeInformation, storePleasure)
        End If

        Sex(storeInformation, storePleasure)
    End Sub

    ''' <summary>
    ''' storePleasure starts at 0, and LookLeft changes it only for PLANT, SKROLLY or FIRE. A
    ''' neutral view therefore still leads left, while fire sends the creature right. Returns
    ''' whether any step happened.
    ''' </summary>
    Public Function DumbLeft() As Boolean
        Dim storeInformation As Object
        Dim storePleasure As Int32
        Dim couldMove As Boolean

        LookLeft(storeInformation, storePleasure)

        If storePleasure >= 0 Then
            couldMove = MoveLeft(storeInformation, storePleasure)

            If couldMove Then
                myLastDirection = 0
            End If
        ElseIf storePleasure < 0 Then
            couldMove = MoveRight(storeInformation, storePleasure)

            If couldMove Then
                myLastDirection = 1
            End If
        End If

        Return couldMove
    End Function

    Public Function DumbRight() As Boolean
        Dim storeInformation As Object
        Dim storePleasure As Int32
        Dim couldMove As Boolean

        LookRight(storeInformation, storePleasure)

        If storePleasure >= 0 Then
            couldMove = MoveRight(storeInformation, storePleasure)

            If couldMove Then
                myLastDirection = 1
            End If
        ElseIf storePleasure < 0 Then
            couldMove = MoveLeft(storeInformation, storePleasure)

            If couldMove Then
                myLastDirection = 0
            End If
        End If

        Return couldMove
    End Function

    ''' <summary>
    ''' Names match those registered in mdlMain.LoadBrain. Any other name does nothing, and move
    ''' results are discarded.
    ''' </summary>
    Public Sub CallAIFunction(ByVal Name As String, ByRef StoreInformation As Object, ByRef StorePleasure As Int32)
        Select Case Name
            Case "MoveLeft"
                MoveLeft(StoreInformation, StorePleasure)
            Case "MoveRight"
                MoveRight(StoreInformation, StorePleasure)
            Case "StandStill"
                StandStill(StoreInformation, StorePleasure)
            Case "LookLeft"
                LookLeft(StoreInformation, StorePleasure)
            Case "LookRight"
                LookRight(StoreInformation, StorePleasure)
            Case "EatLeft"
                EatLeft(StoreInformation, StorePleasure)
            Case "EatRight"
                EatRight(StoreInformation, StorePleasure)
            Case "Sex"
                Sex(StoreInformation, StorePleasure)
        End Select
    End Sub

    ''' <summary>
    ''' Only an in-bounds AIR cell can be entered. The cell's MoveTo copies stuff, creature and tick
    ''' across and resets the old cell to AIR.
    ''' </summary>
    Private Function MoveTo(ByVal X As Int32, ByVal Y As Int32) As Boolean
        If myWorld.InBounds(X, Y) Then
            Dim cell As CWorld.CStuff = myWorld.GetCell(X, Y)

            If cell.GetStuff() = mdlMain.Stuffs.AIR Then
                myCell.MoveTo(cell, True)

                myCell = myWorld.GetCell(X, Y)

                Return True
            End If
        End If

        ' A blocked move stamps the current cell, so CanEdit reports False for it until
        ' Environment.TickCount moves on.
        myCell.Tick()

        Return False
    End Function

    Public Function MoveLeft(ByRef StoreInformation As Object, ByRef StorePleasure As Int32) As Boolean
        Return MoveTo(myCell.GetX() - 1, myCell.GetY())
    End Function

    Public Function MoveRight(ByRef StoreInformation As Object, ByRef StorePleasure As Int32) As Boolean
        Return MoveTo(myCell.GetX() + 1, myCell.GetY())
    End Function

    Public Sub StandStill(ByRef StoreInformation As Object, ByRef StorePleasure As Int32)
        myCell.Tick()
    End Sub

    Public Sub EatLeft(ByRef StoreInformation As Object, ByRef StorePleasure As Int32)
        Eat_Test(myCell.GetX() - 1, myCell.GetY(), StoreInformation, StorePleasure)
    End Sub

    Public Sub EatRight(ByRef StoreInformation As Object, ByRef StorePleasure As Int32)
        Eat_Test(myCell.GetX() + 1, myCell.GetY(), StoreInformation, StorePleasure)
    End Sub

    ''' <summary>
    ''' Eats a PLANT or MOLD neighbour by turning it to AIR. Any other cell leaves pleasure and
    ''' hunger unchanged.
    ''' </summary>
    Private Function Eat_Test(ByVal X As Int32, ByVal Y As Int32, ByRef StoreInformation As Object, ByRef StorePleasure As Int32) As Boolean
        If myWorld.InBounds(X, Y) Then
            Dim cell As CWorld.CStuff = myWorld.GetCell(X, Y)

            If cell.GetStuff() = mdlMain.Stuffs.PLANT Or cell.GetStuff() = mdlMain.Stuffs.MOLD Then
                cell.SetStuff(mdlMain.Stuffs.AIR, True)

                StorePleasure = 2
                myLastAte = 0

                Return True
            End If
        End If

        Return False
    End Function

    Public Sub Sex(ByRef StoreInformation As Object, ByRef StorePleasure As Int32)
        Sex_Test(myCell.GetX() - 1, myCell.GetY(), StoreInformation, StorePleasure)
        Sex_Test(myCell.GetX() + 1, myCell.GetY(), StoreInformation, StorePleasure)
    End Sub

    Public Sub Sex_Test(ByVal X As Int32, ByVal Y As Int32, ByRef StoreInformation As Object, ByRef StorePleasure As Int32)
        If myWorld.InBounds(X, Y) Then
            If myWorld.GetCell(X, Y).GetStuff() = mdlMain.Stuffs.SKROLLY Then
                StorePleasure = 2

                ' Each neighbouring creature gives a 1 in 100 chance of a child in the AIR cell
                ' directly above that neighbour.
                If myRandom.NextDouble() < 0.01 Then
                    If myWorld.InBounds(X, Y - 1) Then
                        If myWorld.GetCell(X, Y - 1).GetStuff() = mdlMain.Stuffs.AIR Then
                            myWorld.GetCell(X, Y - 1).SetStuff(mdlMain.Stuffs.SKROLLY, True)

                            ' SetStuff has just built this child's creature. The child starts with
                            ' the parent's hunger count rather than 0.
                            myWorld.GetCell(X, Y - 1).GetCreature().myLastAte = myLastAte
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Public Function JumpLeft(ByRef StoreInformation As Object, ByRef StorePleasure As Int32) As Boolean
        Return Jump_Test(myCell.GetX() - 1, StoreInformation, StorePleasure)
    End Function

    Public Function JumpRight(ByRef StoreInformation As Object, ByRef StorePleasure As Int32) As Boolean
        Return Jump_Test(myCell.GetX() + 1, StoreInformation, StorePleasure)
    End Function

    ''' <summary>
    ''' Needs support below, either a non-AIR cell or the bottom edge, and AIR directly above. The
    ''' move then goes one row up into NewX, so the creature lands diagonally.
    ''' </summary>
    Private Function Jump_Test(ByVal NewX As Int32, ByRef StoreInformation As Object, ByRef StorePleasure As Int32) As Boolean
        Dim somethingBelowMe As Boolean = Not myWorld.InBounds(myCell.GetX(), myCell.GetY() + 1) OrElse myWorld.GetCell(myCell.GetX(), myCell.GetY() + 1).GetStuff() <> mdlMain.Stuffs.AIR

        If somethingBelowMe Then
            If myWorld.InBounds(myCell.GetX(), myCell.GetY() - 1) AndAlso myWorld.GetCell(myCell.GetX(), myCell.GetY() - 1).GetStuff() = mdlMain.Stuffs.AIR Then
                If MoveTo(NewX, myCell.GetY() - 1) Then Return True
            End If
        End If

        Return False
    End Function

    Public Sub LookLeft(ByRef StoreInformation As Object, ByRef StorePleasure As Int32)
        LookDirection(-15, StoreInformation, StorePleasure)
    End Sub

    Public Sub LookRight(ByRef StoreInformation As Object, ByRef StorePleasure As Int32)
        LookDirection(15, StoreInformation, StorePleasure)
    End Sub

    ''' <summary>
    ''' Scans up to the absolute value of Amount cells sideways and stops at the first out-of-bounds
    ''' or non-AIR cell. It then judges the cell where it stopped; other materials leave pleasure
    ''' unchanged.
    ''' </summary>
    Public Sub LookDirection(ByVal Amount As Int32, ByRef StoreInformation As Object, ByRef StorePleasure As Int32)
        Dim direction As Int32 = 1

        If Amount < 0 Then direction = -1

        Dim i As Int32

        For i = myCell.GetX() + direction To myCell.GetX() + Amount Step direction
            If Not myWorld.InBounds(i, myCell.GetY()) Then Exit For
            If myWorld.GetCell(i, myCell.GetY()).GetStuff() <> mdlMain.Stuffs.AIR Then Exit For
        Next

        ' A scan that meets only AIR ends one past its last cell, so it steps back to that cell.
        If i = myCell.GetX() + Amount + direction Then i -= direction

        ' An out-of-bounds stop is pulled back to the edge. From X = 3 looking left, i reaches -1
        ' and becomes 0; from X = 10 looking right with last index 12, i reaches 13 and becomes
        ' 12.
        If i < 0 Then i = 0
        If i > myWorld.GetWidth() Then i = myWorld.GetWidth()

        Select Case myWorld.GetCell(i, myCell.GetY()).GetStuff()
            Case mdlMain.Stuffs.PLANT
                StorePleasure = 1
            Case mdlMain.Stuffs.SKROLLY
                StorePleasure = 1
            Case mdlMain.Stuffs.FIRE
                StorePleasure = -1
        End Select
    End Sub
End Class
