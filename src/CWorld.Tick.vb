Partial Public Class CWorld
    ''' <summary>
    ''' Each of the Speed passes flips myTickDirection, so rows are walked left to right and right
    ''' to left in turn, from the bottom row up. Only cells whose CanEdit is True act.
    ''' </summary>
    Public Sub Tick(ByVal Speed As Int32)
        For pass As Int32 = 1 To Speed
            myTickDirection = 1 - myTickDirection

            For Y As Int32 = GetHeight() To 0 Step -1
                For i As Int32 = 0 To GetWidth()
                    Dim X As Int32 = i
                    If myTickDirection = 0 Then X = GetWidth() - i

                    Dim cell As CStuff = myStuff(X, Y)
                    If Not cell.CanEdit() Then Continue For

                    Select Case cell.GetStuff()
                        Case mdlMain.Stuffs.FIRE
                            Fire(X, Y)
                        Case mdlMain.Stuffs.SKROLLY
                            cell.GetCreature().Tick(cell)
                        Case mdlMain.Stuffs.WATER
                            Water(X, Y)
                        Case mdlMain.Stuffs.PLANT, mdlMain.Stuffs.MOLD
                            Grow(X, Y)
                        Case mdlMain.Stuffs.WATERSPOUT
                            Spout(X, Y, mdlMain.Stuffs.WATER)
                        Case mdlMain.Stuffs.OILSPOUT
                            Spout(X, Y, mdlMain.Stuffs.OIL)
                        Case mdlMain.Stuffs.TORCH
                            Upspout(X, Y, mdlMain.Stuffs.FIRE)
                    End Select

                    ' Special stuff (air, fire, creatures) moves by its own code above.
                    If Not (cell.Immobile() Or cell.Special()) Then
                        If cell.Liquid() Then
                            Liquidate(X, Y)
                        Else
                            Fall(X, Y)
                        End If
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' The stuff moves only into AIR, and both cells are stamped.
    ''' </summary>
    Public Function MoveStuff(ByVal X As Int32, ByVal Y As Int32, ByVal X2 As Int32, ByVal Y2 As Int32) As Boolean
        If InBounds(X2, Y2) Then
            If myStuff(X2, Y2).GetStuff() = mdlMain.Stuffs.AIR Then
                myStuff(X, Y).MoveTo(myStuff(X2, Y2), True)
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Stuff that sinks trades places with a liquid below it.
    ''' </summary>
    Public Function Fall_Test(ByVal X As Int32, ByVal Y As Int32, ByVal X2 As Int32, ByVal Y2 As Int32) As Boolean
        If MoveStuff(X, Y, X2, Y2) Then Return True

        If InBounds(X2, Y2) AndAlso myStuff(X, Y).Sinks() AndAlso myStuff(X2, Y2).Liquid() Then
            myStuff(X, Y).Swap(myStuff(X2, Y2), True)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' (X, Y) is the cell under the liquid. Row Y is walked in steps of Direction while the
    ''' liquid's own row above is AIR, and the liquid moves into the first AIR cell found.
    ''' </summary>
    Public Function Liquidate_FindGap(ByVal X As Int32, ByVal Y As Int32, ByVal Direction As Int32) As Boolean
        Dim i As Int32 = X + Direction

        While InBounds(i, Y) AndAlso myStuff(i, Y - 1).GetStuff() = mdlMain.Stuffs.AIR
            If myStuff(i, Y).GetStuff() = mdlMain.Stuffs.AIR Then Return MoveStuff(X, Y - 1, i, Y)

            i += Direction
        End While

        Return False
    End Function
End Class
