' One form and one shared brain: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class WorldTests
    ' One character a stuff, in the order of mdlMain.Stuffs: "." is AIR, "K" SKROLLY.
    Const Key As String = ".SBWPFOLAXwoTDKM"

    ''' <summary>Paints each character of the rows into a new world, as the mouse does.</summary>
    Public Shared Function Build(ParamArray Rows() As String) As CWorld
        ' The width comes from the first row's length and the height from the number of rows.
        Dim world As New CWorld(Rows(0).Length, Rows.Length)
        For y As Integer = 0 To Rows.Length - 1
            For x As Integer = 0 To Rows(y).Length - 1
                world.GetCell(x, y).SetStuff(Key.IndexOf(Rows(y)(x)), False)
            Next
        Next
        Return world
    End Function

    Public Shared Function Row(World As CWorld, Y As Integer) As String
        Dim s As String = ""
        ' GetWidth is used as the last column index and the loop is inclusive, so a world built
        ' from 10-character rows gives back 10-character strings.
        For x As Integer = 0 To World.GetWidth()
            s &= Key(World.GetCell(x, Y).GetStuff())
        Next
        Return s
    End Function

    Private Shared Function Rows(World As CWorld) As String
        Dim s As String = ""
        For y As Integer = 0 To World.GetHeight()
            ' A "|" follows every row, so a 3 by 3 world reads like "BWB|BWB|BDB|".
            s &= Row(World, y) & "|"
        Next
        Return s
    End Function

    ''' <summary>Ticks as the worker does, sleeping so the stamps pass, until Done holds.</summary>
    Private Shared Function Settle(World As CWorld, Done As Func(Of Boolean), Optional MaxTicks As Integer = 500) As Boolean
        For i As Integer = 1 To MaxTicks
            Threading.Thread.Sleep(1)
            ' One pass per call, so successive calls alternate the walking direction the way the
            ' worker's ticks do.
            World.Tick(1)
            ' Done is checked after every tick, and False comes back once MaxTicks ticks pass
            ' without it holding.
            If Done() Then Return True
        Next
        Return False
    End Function

    <Fact>
    Public Sub PowdersFallAndPile()
        Dim world As CWorld = Build("M.S......L",
                                    "..........",
                                    "..........",
                                    "..........",
                                    "..........",
                                    ".BBB......",
                                    "..........",
                                    "..........",
                                    ".....S....",
                                    ".....S....")
        ' The S in column 2 must come to rest on the B row, and the two S in column 5 must end
        ' side by side on the bottom row. They may settle in either of two places, since sideways
        ' movement depends on the walking direction. M and L must reach the bottom corners.
        Assert.True(Settle(world, Function() Row(world, 4) = "..S......." AndAlso Row(world, 5) = ".BBB......" AndAlso
                        (Row(world, 9) = "M...SS...L" OrElse Row(world, 9) = "M....SS..L")), Rows(world))

        ' D starts on top of two W in a one-cell brick shaft. Fall_Test swaps sinking stuff with
        ' the liquid below, so D is expected at the bottom with the W above it.
        Dim sinking As CWorld = Build("BDB", "BWB", "BWB")
        Assert.True(Settle(sinking, Function() Rows(sinking) = "BWB|BWB|BDB|"), Rows(sinking))
    End Sub

    <Fact>
    Public Sub LiquidsFlow()
        ' The five W in the middle column are expected to spread into one full bottom row between
        ' the B walls.
        Dim box As CWorld = Build("B..W..B", "B..W..B", "B..W..B", "B..W..B", "B..W..B", "BBBBBBB")
        Assert.True(Settle(box, Function() Rows(box) = "B.....B|B.....B|B.....B|B.....B|BWWWWWB|BBBBBBB|"), Rows(box))

        Dim oil As CWorld = Build("B.O.B", "B.O.B", "B.O.B", "B...B", "BWWWB", "BBBBB")
        ' O is expected to settle as a layer on top of the W, not to mix with it.
        Assert.True(Settle(oil, Function() Rows(oil) = "B...B|B...B|B...B|BOOOB|BWWWB|BBBBB|"), Rows(oil))
    End Sub

    <Fact>
    Public Sub SaltDissolvesAndPlantsGrowIntoWater()
        Dim salt As CWorld = Build(".L.", "...", "BWB", "BBB")
        ' The L is expected to vanish and the W under it to become A.
        Assert.True(Settle(salt, Function() Rows(salt) = "...|...|BAB|BBB|"), Rows(salt))

        Dim growth As CWorld = Build(".......", "BPWBWMB", "BBBBBBB")
        ' P and M are each expected to take over the W next to them.
        Assert.True(Settle(growth, Function() Row(growth, 1) = "BPPBMMB"), Rows(growth))
    End Sub

    <Fact>
    Public Sub FireBurnsOilRisesAndGoesOut()
        Dim flames As CWorld = Build("........", "FFFFFFFF")
        Assert.True(Settle(flames, Function() Row(flames, 0).Contains("F")), Rows(flames))
        ' This check follows the earlier one that flames reached row 0, and it allows up to 2000
        ' ticks for every F to disappear.
        Assert.True(Settle(flames, Function() Not Rows(flames).Contains("F"), 2000), Rows(flames))

        ' Each flame sits inside the pool, so it cannot rise away before it lights the oil.
        Dim pool As CWorld = Build("...........", "OOOOOOOOOOO", "OFOOFOOFOOF", "OOOOOOOOOOO")
        ' Splitting on "O" gives one more piece than there are O characters, so Length - 1 counts
        ' the O. The pool starts with 29 (11 + 7 + 11), so fewer than 29 means at least one O has
        ' burned.
        Assert.True(Settle(pool, Function() Not Rows(pool).Contains("F") AndAlso Rows(pool).Split("O"c).Length - 1 < 29, 3000), Rows(pool))

        Dim torch As CWorld = Build("...", "...", ".T.")
        ' The T must stay in row 2 while an F appears in the cell above it.
        Assert.True(Settle(torch, Function() Row(torch, 1) = ".F." AndAlso Row(torch, 2) = ".T."), Rows(torch))
    End Sub

    <Fact>
    Public Sub SpoutsPourTheirLiquid()
        Dim world As CWorld = Build("w...o", ".....", ".....")
        Assert.True(Settle(world, Function() Row(world, 2).Contains("W") AndAlso Row(world, 2).Contains("O")), Rows(world))
        ' The spouts themselves are expected to stay in place in row 0 while their liquid pours
        ' down.
        Assert.Equal("w...o", Row(world, 0))
    End Sub

    <Fact>
    Public Sub SkrollyFallsEatsAndStarves()
        Dim world As CWorld = Build("..K..", ".....", "P...P", "BBBBB")
        ' K must first fall to row 2, where it stands on the B row.
        Assert.True(Settle(world, Function() Row(world, 2).Contains("K")), Rows(world))
        ' Splitting row 2 on "P" gives fewer than 3 pieces once at least one of the two P is gone.
        Assert.True(Settle(world, Function() Row(world, 2).Split("P"c).Length < 3), Rows(world))
        ' With nothing left to eat, K is expected to disappear within 3000 ticks.
        Assert.True(Settle(world, Function() Not Rows(world).Contains("K"), 3000), Rows(world))
    End Sub
End Class
