''' <summary>
''' Drives a creature by trial and remembered experience. CAI calls named actions on the creature
''' through late binding, and each call returns a record with information and a pleasure value.
''' Records pile up until one carries pleasure, and then the whole sequence is stored in CBrain as a
''' memory. CBrain keeps memories up to its capacity, replacing the lowest-scoring one when full and
''' dropping the lowest after a long stretch without pleasure. On each tick CAI either steps through
''' a remembered sequence, abandoning it as soon as an outcome differs, or tries a random action,
''' and it favours memories more as they fill up.
''' </summary>
Public Class CAI

    Dim myBrain As CBrain
    Dim myCreature As Object

    ''' <summary>
    ''' Records collected since the last stored memory.
    ''' </summary>
    Dim myLastActions As New CActionList
    Dim myDoingAction As CActionList
    ''' <summary>
    ''' Index of the next step of myDoingAction; the plan is Nothing when nothing is being replayed.
    ''' </summary>
    Dim myDoingActionStep As Integer = -1

    Dim myRandom As New Random

    Public Sub New(ByRef Brain As CBrain, ByRef Creature As Object)
        myBrain = Brain
        myCreature = Creature
    End Sub
    Public Sub Tick()
        Brain.Tick()
        DoAction()
    End Sub
    Private Sub DoAction()
        If myDoingAction Is Nothing = False Then
            Dim Rec As CActionRecord = myDoingAction.GetItem(myDoingActionStep)
            ' A step matches only with the same action object, the same pleasure and equal
            ' information.
            If DoAction(myDoingAction.GetAction(myDoingActionStep)).MyEquals(Rec) Then
                myDoingActionStep += 1
                If myDoingActionStep >= myDoingAction.Count Then myDoingAction = Nothing
            Else
                'Not the same as we thought it would be. That memory is not related in this situation.
                myDoingAction = Nothing
            End If
        Else
            ' The chance of replaying grows with fullness. With capacity 50 and 22 memories it is
            ' 22 / 55 = 0.4, and even when full it is about 0.91, so random actions still happen.
            If (myBrain.GetMemory.Count > 0) And (myRandom.NextDouble <= myBrain.GetMemory.Count / (myBrain.GetMemory.Capacity * 1.1)) Then
                'Going to use a mem
                Dim Best As CMemory = Nothing
                ' Draws Count * 0.5 + 1 random memories, with repeats possible, and keeps the
                ' highest score. Ten memories give six draws.
                For tryit As Integer = 1 To myBrain.GetMemory.Count * 0.5 + 1
                    Dim m As CMemory = myBrain.GetMemory.Item(myRandom.Next Mod myBrain.GetMemory.Count)
                    If Best Is Nothing Then Best = m : Continue For
                    If m.GetPleasure > Best.GetPleasure Then Best = m
                Next tryit
                ' Only sets up the replay; its first step runs on the next tick.
                UseMemory(Best)
            Else
                'Going to use a random action.
                DoAction(CType(myBrain.GetActions.Item(myRandom.Next Mod myBrain.GetActions.Count), CAction))
            End If
        End If
    End Sub
    Private Sub UseMemory(ByRef Memory As CMemory)
        ' Holds the memory's own list rather than a copy.
        myDoingAction = Memory.GetActions
        myDoingActionStep = 0
    End Sub
    Private Function DoAction(ByRef Action As CAction) As CActionRecord
        Dim LastRec As CActionRecord = Action.DoIt(myCreature)
        myLastActions.Add(LastRec)
        ' The Integer is tested as a Boolean, so any non-zero pleasure, negative included, closes
        ' the sequence and stores it. A new list is started because the old one now belongs to the
        ' memory.
        If LastRec.GetPleasure Then
            Brain.AddMemory(myLastActions)
            myLastActions = New CActionList
        ElseIf myLastActions.Count > 25 Then
            ' Without pleasure, any history longer than 25 records is thrown away.
            myLastActions.Clear()
        End If
        Return LastRec
    End Function

End Class

Public Class CBrain

    Dim myMemory As New Collections.ArrayList
    Dim myActions As New Collections.ArrayList

    Dim myTicksWithoutPleasure As Integer = 0
    Dim myLongestWithoutPleasure As Integer = 100

    Public Sub New(ByVal MemoryLength As Integer)
        ' Capacity serves as the memory limit, and AddMemory compares Count against it.
        myMemory.Capacity = MemoryLength
    End Sub
    Public Sub AddAction(ByVal Name As String)
        myActions.Add(New CAction(Me, Name))
    End Sub
    Public Sub AddMemory(ByRef Actions As CActionList)
        Dim NewMem As New CMemory(Actions)

        Dim Deadest As Integer = -1
        Dim DeadestPleasure As Integer
        For i As Integer = 0 To myMemory.Count - 1
            ' A duplicate sequence is ignored before the pleasure counter is reset.
            If myMemory(i).ActionListsEqual(NewMem) Then Exit Sub
            ' Finds the lowest-scoring memory; Deadest = -1 makes the first memory the starting
            ' candidate.
            If ((myMemory(i).GetPleasure < DeadestPleasure) Or (Deadest = -1)) Then Deadest = i : DeadestPleasure = myMemory(i).GetPleasure
        Next i

        myTicksWithoutPleasure = 0

        If myMemory.Count = myMemory.Capacity Then
            myMemory.Item(Deadest) = NewMem
        Else
            myMemory.Add(NewMem)
        End If

    End Sub
    Public Sub ReduceMemories()

        If myMemory.Count = 0 Then Exit Sub

        ' Starting from 100, the counter first passes at 101: the limit becomes 101, the counter
        ' halves to 50, and the weakest memory is removed. The next removal comes at 102, after 52
        ' more ticks.
        If myTicksWithoutPleasure > myLongestWithoutPleasure Then
            myLongestWithoutPleasure = myTicksWithoutPleasure
            myTicksWithoutPleasure /= 2

            Dim Deadest As Integer = -1
            Dim DeadestPleasure As Integer

            For i As Integer = 0 To myMemory.Count - 1
                If ((myMemory(i).GetPleasure < DeadestPleasure) Or (Deadest = -1)) Then Deadest = i : DeadestPleasure = myMemory(i).GetPleasure
            Next i

            If Deadest = -1 Then Exit Sub

            myMemory.RemoveAt(Deadest)
        End If

    End Sub
    Public Sub Tick()
        ' Only AddMemory resets this counter.
        myTicksWithoutPleasure += 1
        ReduceMemories()
    End Sub
    Public Function GetMemory() As Collections.ArrayList
        Return myMemory
    End Function
    Public Function GetActions() As Collections.ArrayList
        Return myActions
    End Function

End Class

Public Class CAction

    Dim myParent As CBrain
    Dim myName As String = ""

    Public Sub New(ByRef Parent As CBrain, ByVal Name As String)
        myParent = Parent
        myName = Name
    End Sub
    Public Function DoIt(ByRef Creature As Object) As CActionRecord
        Dim Information As Object = Nothing
        Dim pleasure As Integer = 0
        ' Late-bound call. The creature picks the behaviour by name and fills Information and
        ' pleasure through the by-reference arguments.
        Creature.CallAIFunction(myName, Information, pleasure)
        Return New CActionRecord(Me, Information, pleasure)
    End Function

End Class

Public Class CMemory

    Dim myActions As CActionList
    Dim myTimeStamp As Date

    Public Sub New(ByVal Actions As CActionList)
        myActions = Actions
        myTimeStamp = Now
    End Sub
    Public Function GetActions() As CActionList
        Return myActions
    End Function
    Public Function GetPleasure() As Integer
        ' Total pleasure minus sequence length minus age in seconds. Three records worth 10 in
        ' total at an age of 4.5 s give 2.5, which rounds to 2 when returned as an Integer.
        Return (myActions.GetPleasure - myActions.Count) - Now.Subtract(myTimeStamp).TotalSeconds
    End Function
    Public Function ActionListsEqual(ByRef Another As CMemory) As Boolean
        Return myActions.MyEquals(Another.myActions)
    End Function
End Class

Public Class CActionRecord
    Dim myActionUsed As CAction
    Dim myInformation As Object
    Dim myPleasureReceived As Integer
    Public Sub New(ByRef ActionUsed As CAction, ByVal Information As Object, ByVal PleasureReceived As Integer)
        myActionUsed = ActionUsed
        myInformation = Information
        myPleasureReceived = PleasureReceived
    End Sub
    Public Function MyEquals(ByRef Another As CActionRecord) As Boolean

        ' The action is compared by identity, not by name.
        If myActionUsed Is Another.myActionUsed = False Then Return False

        If myPleasureReceived <> Another.myPleasureReceived Then Return False

        If ((myInformation Is Nothing) And (Another.myInformation Is Nothing)) Then Return True
        If ((myInformation Is Nothing) And (Another.myInformation Is Nothing = False)) OrElse _
            ((myInformation Is Nothing = False) And (Another.myInformation Is Nothing)) Then Return False

        ' Differing types count as unequal before Equals is tried.
        If myInformation.GetType.Equals(Another.myInformation.GetType) = False Then Return False

        Return myInformation.Equals(Another.myInformation)

    End Function
    Public Function GetPleasure() As Integer
        Return myPleasureReceived
    End Function
    Public Function GetAction() As CAction
        Return myActionUsed
    End Function
End Class

Public Class CActionList
    Dim myList As New Collections.ArrayList
    Public Sub Add(ByRef Item As CActionRecord)
        myList.Add(Item)
    End Sub
    Public Sub Clear()
        myList.Clear()
    End Sub
    Public Function Count() As Integer
        Return myList.Count
    End Function
    Public Sub TrimFront()
        If Count() > 0 Then myList.RemoveAt(0)
    End Sub
    Public Function GetPleasure() As Integer
        Dim total As Integer = 0
        For i As Integer = 0 To myList.Count - 1
            total += Me.GetItem(i).GetPleasure
        Next i
        Return total
    End Function
    Public Function GetItem(ByVal Index As Integer) As CActionRecord
        Return myList.Item(Index)
    End Function
    Public Function GetAction(ByVal Index As Integer) As CAction
        Return Me.GetItem(Index).GetAction
    End Function
    Public Function Similar(ByRef Another As CActionList) As Boolean
        ' Compares from the newest end over the shorter length, so lists of 5 and 3 compare only
        ' their last three records. An empty list counts as similar to anything.
        For i As Integer = 0 To Math.Min(myList.Count - 1, Another.myList.Count - 1)
            If myList.Item(myList.Count - 1 - i).MyEquals(Another.myList.Item(Another.myList.Count - 1 - i)) = False Then Return False
        Next i
        Return True
    End Function
    Public Function MyEquals(ByRef Another As CActionList) As Boolean
        ' Unlike Similar, requires the same length and a match at every position.
        If myList.Count <> Another.myList.Count Then Return False

        For i As Integer = 0 To myList.Count - 1
            If GetItem(i).MyEquals(Another.GetItem(i)) = False Then Return False
        Next i

        Return True
    End Function
End Class
