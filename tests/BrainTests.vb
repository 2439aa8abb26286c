Imports System.Reflection

Public Class BrainTests
    <Fact>
    Public Sub CreatureBesidePlantLeavesAMemory()
        LoadBrain()
        Dim world As CWorld = WorldTests.Build("PKP", "BBB")
        ' The creature's AI sits in a non-public field of CCreature, so it is read by reflection.
        ' Cell (1, 0) is the K of "PKP", with a P on each side and B below.
        Dim ai As CAI = GetType(CCreature).GetField("myAI", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(world.GetCell(1, 0).GetCreature())
        ' The memory count is taken before ticking. The loop then ticks the AI up to 200 times and
        ' stops as soon as the count grows.
        Dim before As Integer = mdlMain.Brain.GetMemory.Count

        For i As Integer = 1 To 200
            ai.Tick()
            If mdlMain.Brain.GetMemory.Count > before Then Exit For
        Next

        Assert.True(mdlMain.Brain.GetMemory.Count > before)
    End Sub

    ''' <summary>
    ''' Builds one list with a record for each pleasure value, all for the same action. For example,
    ''' List(action, 1, 0) holds two records.
    ''' </summary>
    Private Shared Function List(Action As CAction, ParamArray Pleasures() As Integer) As CActionList
        Dim actions As New CActionList
        For Each p As Integer In Pleasures
            actions.Add(New CActionRecord(Action, Nothing, p))
        Next
        Return actions
    End Function

    <Fact>
    Public Sub AddMemoryIgnoresDuplicatesAndReplacesTheLowestAtCapacity()
        Dim brain As New CBrain(2)
        brain.AddAction("Sex")
        Dim action As CAction = brain.GetActions(0)
        Dim high As CActionList = List(action, 5)
        Dim low As CActionList = List(action, 1, 0)

        brain.AddMemory(high)
        ' The test expects a second list with the same content to count as a duplicate, even
        ' though it is a different object, so the count stays at 1.
        brain.AddMemory(List(action, 5))
        Assert.Equal(1, brain.GetMemory.Count)

        brain.AddMemory(low)
        Dim fresh As CActionList = List(action, 3)
        ' With two memories already held, the test expects fresh (pleasure 3) to replace low
        ' (pleasures 1 and 0). Assert.Same then checks that the very list objects high and fresh
        ' are the ones kept, in that order.
        brain.AddMemory(fresh)

        Assert.Equal(2, brain.GetMemory.Count)
        Assert.Same(high, brain.GetMemory(0).GetActions())
        Assert.Same(fresh, brain.GetMemory(1).GetActions())
    End Sub
End Class
