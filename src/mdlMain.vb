''' <summary>
''' Holds the shared brain given to every creature that CStuff.SetStuff creates, and the Byte codes
''' for each material. LoadBrain registers the action names that CCreature.CallAIFunction
''' dispatches.
''' </summary>
Module mdlMain
    Public Brain As New Sand2.CBrain(50)

    ''' <summary>
    ''' CStuff stores these Byte values.
    ''' </summary>
    Public Enum Stuffs As Byte
        AIR = 0
        SAND = 1
        BRICK = 2
        WATER = 3
        PLANT = 4
        FIRE = 5
        OIL = 6
        SALT = 7
        SALTWATER = 8
        WOOD = 9
        WATERSPOUT = 10
        OILSPOUT = 11
        TORCH = 12
        WOODDUST = 13
        SKROLLY = 14
        MOLD = 15
    End Enum

    Public Sub LoadBrain()
        Brain.AddAction("MoveLeft")
        Brain.AddAction("MoveRight")
        Brain.AddAction("StandStill")
        Brain.AddAction("LookLeft")
        Brain.AddAction("LookRight")
        Brain.AddAction("EatLeft")
        Brain.AddAction("EatRight")
        Brain.AddAction("Sex")
    End Sub
End Module
