' Holds the simulation grid as a two-dimensional array of CStuff cells, along with the
' per-material rules that act on it. Each CStuff carries a material byte, an optional creature
' tied to SKROLLY, fixed coordinates and a tick stamp that CanEdit compares with
' Environment.TickCount. Material moves by copying between cells through MoveFrom, MoveTo and
' Swap, so a creature object travels with its contents while each cell keeps its coordinates.
' Fall, Liquidate, Grow, Fire, Water and the spouts take a cell's coordinates and read or write
' its neighbours. GetCell and direct indexing do no bounds check, so neighbours are tested with
' InBounds first.
Partial Public Class CWorld
    ''' <summary>
    ''' Starts empty until the constructor ReDims it to Width by Height.
    ''' </summary>
    Private myStuff(-1, -1) As CStuff
    Private myRandom As New System.Random()
    Private myTickDirection As Byte = 0

    Public Class CStuff
        Private myParent As CWorld
        Private myStuff As Byte
        Private myCreature As CCreature
        Private myX As Int32
        Private myY As Int32
        ''' <summary>
        ''' Environment.TickCount value stamped by Tick. The cell is editable again only once the
        ''' clock has moved past it.
        ''' </summary>
        Private myTick As Int32

        Public Sub New(ByRef Parent As CWorld, ByVal X As Int32, ByVal Y As Int32)
            myParent = Parent

            myX = X
            myY = Y
        End Sub

        Public Function CanEdit() As Boolean
            Return (System.Environment.TickCount > myTick)
        End Function

        Public Sub Tick()
            myTick = System.Environment.TickCount
        End Sub

        Public Function Liquid() As Boolean
            Select Case myStuff
                Case mdlMain.Stuffs.WATER
                    Return True
                Case mdlMain.Stuffs.OIL
                    Return True
                Case mdlMain.Stuffs.SALTWATER
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Public Function Immobile() As Boolean
            Select Case myStuff
                Case mdlMain.Stuffs.BRICK
                    Return True
                Case mdlMain.Stuffs.PLANT
                    Return True
                Case mdlMain.Stuffs.WOOD
                    Return True
                Case mdlMain.Stuffs.WATERSPOUT
                    Return True
                Case mdlMain.Stuffs.OILSPOUT
                    Return True
                Case mdlMain.Stuffs.TORCH
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Ignition chance that Fire_Test compares with NextDouble. OIL at 1 ignites whenever that
        ''' test is reached, and 0 practically never ignites.
        ''' </summary>
        Public Function Flammable() As Single
            Select Case myStuff
                Case mdlMain.Stuffs.PLANT, mdlMain.Stuffs.MOLD
                    Return 0.75

                Case mdlMain.Stuffs.OIL
                    Return 1

                Case mdlMain.Stuffs.WOOD
                    Return 0.1

                Case mdlMain.Stuffs.WOODDUST
                    Return 0.25

                Case mdlMain.Stuffs.SKROLLY
                    Return 0.33

                Case Else
                    Return 0
            End Select
        End Function

        ''' <summary>
        ''' Chance, read from the cell under a fire, that the fire stays and spreads into the AIR
        ''' above instead of rising. WOOD at 0.98 keeps a flame in place on most calls.
        ''' </summary>
        Public Function SlowBurner() As Single
            Select Case myStuff
                Case mdlMain.Stuffs.WOOD
                    Return 0.98
                Case mdlMain.Stuffs.WOODDUST
                    Return 0.9
                Case mdlMain.Stuffs.SKROLLY
                    Return 0.8
                Case Else
                    Return 0
            End Select
        End Function

        ''' <summary>
        ''' Any other material reaches End Function without a Return and so yields False.
        ''' </summary>
        Public Function Sinks() As Boolean
            Select Case myStuff
                Case mdlMain.Stuffs.SAND
                    Return True
                Case mdlMain.Stuffs.SALT
                    Return True
                Case mdlMain.Stuffs.WOODDUST
                    Return True
            End Select
        End Function

        Public Function Special() As Boolean
            Select Case myStuff
                Case mdlMain.Stuffs.AIR
                    Return True
                Case mdlMain.Stuffs.FIRE
                    Return True
                Case mdlMain.Stuffs.SKROLLY
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Copies content, creature reference and tick but not coordinates, so one creature object
        ''' is then referenced by both cells.
        ''' </summary>
        Public Sub SetEqual(ByRef Another As CStuff)
            myStuff = Another.myStuff
            myCreature = Another.myCreature
            myTick = Another.myTick
        End Sub

        ''' <summary>
        ''' Copies first and only then clears the source to AIR, which also drops the source's
        ''' creature reference. Clearing first would lose the content.
        ''' </summary>
        Public Sub MoveFrom(ByRef Another As CStuff, ByVal TickIt As Boolean)
            SetEqual(Another)

            Another.SetStuff(mdlMain.Stuffs.AIR, TickIt)

            If TickIt Then Tick()
        End Sub

        Public Sub MoveTo(ByRef Another As CStuff, ByVal TickIt As Boolean)
            Another.MoveFrom(Me, TickIt)
        End Sub

        ''' <summary>
        ''' Exchanges content, tick and creature, while each cell keeps its own coordinates.
        ''' </summary>
        Public Sub Swap(ByRef Another As CStuff, ByVal TickIt As Boolean)
            Dim oldStuff As Byte = myStuff
            Dim oldTick As Int32 = myTick
            Dim oldCreature As CCreature = myCreature

            myStuff = Another.myStuff
            myTick = Another.myTick
            myCreature = Another.myCreature

            Another.myStuff = oldStuff
            Another.myTick = oldTick
            Another.myCreature = oldCreature

            If TickIt Then
                Tick()
                Another.Tick()
            End If
        End Sub

        ''' <summary>
        ''' Setting SKROLLY always builds a new creature with the shared mdlMain.Brain, even if the
        ''' cell already held one. Any other value drops the creature.
        ''' </summary>
        Public Sub SetStuff(ByRef Value As Byte, ByVal TickIt As Boolean)
            myStuff = Value

            If myStuff = mdlMain.Stuffs.SKROLLY Then
                myCreature = New CCreature(myParent, Me, mdlMain.Brain)
            Else
                myCreature = Nothing
            End If

            If TickIt Then Tick()
        End Sub

        Public Function GetStuff() As Byte
            Return myStuff
        End Function

        Public Function GetCreature() As CCreature
            Return myCreature
        End Function

        Public Function GetX() As Int32
            Return myX
        End Function

        Public Function GetY() As Int32
            Return myY
        End Function
    End Class

    ''' <summary>
    ''' Width 100 gives indices 0 to 99 and GetWidth returns 99, so the inclusive loops visit every
    ''' cell once.
    ''' </summary>
    Public Sub New(ByVal Width As Int32, ByVal Height As Int32)
        ReDim myStuff(Width - 1, Height - 1)

        Dim i, p As Int32

        For i = 0 To GetWidth()
            For p = 0 To GetHeight()
                myStuff(i, p) = New CStuff(Me, i, p)
                myStuff(i, p).SetStuff(mdlMain.Stuffs.AIR, True)
            Next
        Next
    End Sub

    Public Function InBounds(ByVal X As Int32, ByVal Y As Int32) As Boolean
        Return (X >= 0 And Y >= 0 And X <= myStuff.GetUpperBound(0) And Y <= myStuff.GetUpperBound(1))
    End Function

    ''' <summary>
    ''' Returns the last valid X index, not the count.
    ''' </summary>
    Public Function GetWidth() As Int32
        Return myStuff.GetLength(0) - 1
    End Function

    Public Function GetHeight() As Int32
        Return myStuff.GetLength(1) - 1
    End Function

    Public Function GetCell(ByVal X As Int32, ByVal Y As Int32) As CStuff
        Return myStuff(X, Y)
    End Function

    ''' <summary>
    ''' Tries straight down first, then both lower diagonals in random order. It returns the
    ''' destination of the first passing Fall_Test, or Nothing.
    ''' </summary>
    Public Function Fall(ByVal X As Int32, ByVal Y As Int32) As CStuff
        If Fall_Test(X, Y, X, Y + 1) Then
            Return myStuff(X, Y + 1)
        Else
            If myRandom.Next() Mod 2 = 0 Then
                If Fall_Test(X, Y, X - 1, Y + 1) Then
                    Return myStuff(X - 1, Y + 1)
                ElseIf Fall_Test(X, Y, X + 1, Y + 1) Then
                    Return myStuff(X + 1, Y + 1)
                End If
            Else
                If Fall_Test(X, Y, X + 1, Y + 1) Then
                    Return myStuff(X + 1, Y + 1)
                ElseIf Fall_Test(X, Y, X - 1, Y + 1) Then
                    Return myStuff(X - 1, Y + 1)
                End If
            End If
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' When nothing falls, searches the row below, starting in a random direction. The result is
    ''' False only when both gap searches fail; a fall, a first-try gap or a cell on the bottom row
    ''' all give True.
    ''' </summary>
    Public Function Liquidate(ByVal X As Int32, ByVal Y As Int32) As Boolean
        If Fall(X, Y) Is Nothing Then
            If InBounds(X, Y + 1) Then
                If myRandom.Next() Mod 2 = 0 Then
                    If Not Liquidate_FindGap(X, Y + 1, -1) Then
                        Return Liquidate_FindGap(X, Y + 1, 1)
                    End If
                Else
                    If Not Liquidate_FindGap(X, Y + 1, 1) Then
                        Return Liquidate_FindGap(X, Y + 1, -1)
                    End If
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' With 4 chances in 10, picks one of the four neighbours and tries to spread this cell's
    ''' material there. The other 6 in 10 do nothing.
    ''' </summary>
    Public Function Grow(ByVal X As Int32, ByVal Y As Int32)
        Select Case myRandom.Next() Mod 10
            Case 0
                Grow_Test(X, Y - 1, myStuff(X, Y).GetStuff())
            Case 1
                Grow_Test(X, Y + 1, myStuff(X, Y).GetStuff())
            Case 2
                Grow_Test(X - 1, Y, myStuff(X, Y).GetStuff())
            Case 3
                Grow_Test(X + 1, Y, myStuff(X, Y).GetStuff())
        End Select
    End Function

    ''' <summary>
    ''' Only WATER can be taken over. Each AIR cell among the three above the target then becomes
    ''' FromStuff with a chance of 4 in 5.
    ''' </summary>
    Public Sub Grow_Test(ByVal X As Int32, ByVal Y As Int32, ByVal FromStuff As Byte)
        If InBounds(X, Y) Then
            If myStuff(X, Y).GetStuff() = mdlMain.Stuffs.WATER Then
                myStuff(X, Y).SetStuff(FromStuff, True)

                For i As Int32 = X - 1 To X + 1
                    If InBounds(i, Y - 1) Then
                        If myRandom.Next() Mod 5 <> 0 Then
                            If myStuff(i, Y - 1).GetStuff() = mdlMain.Stuffs.AIR Then
                                myStuff(i, Y - 1).SetStuff(FromStuff, True)
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' After each side gets a Fire_Test, the fire spreads into the AIR above and stays if the cell
    ''' below passes its SlowBurner chance. Otherwise it calls MoveStuff upward 2 times in 3, turns
    ''' to AIR 1 time in 6 and is left alone 1 time in 6.
    ''' </summary>
    Public Sub Fire(ByVal X As Int32, ByVal Y As Int32)
        Fire_Test(X, Y - 1)
        Fire_Test(X, Y + 1)
        Fire_Test(X - 1, Y)
        Fire_Test(X + 1, Y)

        If InBounds(X, Y + 1) AndAlso myRandom.NextDouble() <= myStuff(X, Y + 1).SlowBurner() Then
            If InBounds(X, Y - 1) Then
                If myStuff(X, Y - 1).GetStuff() = mdlMain.Stuffs.AIR Then
                    myStuff(X, Y - 1).SetStuff(mdlMain.Stuffs.FIRE, True)
                End If
            End If
        ElseIf myRandom.Next() Mod 3 <> 0 Then
            MoveStuff(X, Y, X, Y - 1)
        Else
            If myRandom.Next() Mod 2 = 0 Then
                myStuff(X, Y).SetStuff(mdlMain.Stuffs.AIR, True)
            End If
        End If
    End Sub

    Public Sub Fire_Test(ByVal X As Int32, ByVal Y As Int32)
        ' Three calls in four return at once, so a PLANT neighbour ignites with an overall chance
        ' of 0.25 × 0.75 = 0.1875 per call.
        If myRandom.Next() Mod 4 <> 0 Then Exit Sub

        If InBounds(X, Y) Then
            If myRandom.NextDouble() <= myStuff(X, Y).Flammable() Then
                myStuff(X, Y).SetStuff(mdlMain.Stuffs.FIRE, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Salt below is tried before salt above. The water cell turns to AIR only if one of them
    ''' became SALTWATER.
    ''' </summary>
    Public Sub Water(ByVal X As Int32, ByVal Y As Int32)
        If Not Water_Absorb(X, Y + 1) Then
            If Not Water_Absorb(X, Y - 1) Then
                Exit Sub
            End If
        End If

        myStuff(X, Y).SetStuff(mdlMain.Stuffs.AIR, True)
    End Sub

    ''' <summary>
    ''' Yields False through the default value when the cell is out of bounds or not SALT.
    ''' </summary>
    Private Function Water_Absorb(ByVal X As Int32, ByVal Y As Int32) As Boolean
        If InBounds(X, Y) Then
            If myStuff(X, Y).GetStuff() = mdlMain.Stuffs.SALT Then
                myStuff(X, Y).SetStuff(mdlMain.Stuffs.SALTWATER, True)
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Compares the cell below with the spout's own material rather than with Stuff, so a
    ''' WATERSPOUT above WATER rewrites it each call. TickIt is False, so the stamp of the written
    ''' cell is left as it was.
    ''' </summary>
    Public Sub Spout(ByVal X As Int32, ByVal Y As Int32, ByVal Stuff As Byte)
        If InBounds(X, Y + 1) Then
            If myStuff(X, Y + 1).GetStuff() <> myStuff(X, Y).GetStuff() Then
                myStuff(X, Y + 1).SetStuff(Stuff, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as Spout, but writes to the cell above.
    ''' </summary>
    Public Sub Upspout(ByVal X As Int32, ByVal Y As Int32, ByVal Stuff As Byte)
        If InBounds(X, Y - 1) Then
            If myStuff(X, Y - 1).GetStuff() <> myStuff(X, Y).GetStuff() Then
                myStuff(X, Y - 1).SetStuff(Stuff, False)
            End If
        End If
    End Sub
End Class
