''' <summary>
''' Holds the shared list of effects that DeleteAllActiveEffects stops and empties.
''' </summary>
Public Module GtaVisuals
    Public MISSION_EFFECTS As New Collections.ObjectModel.Collection(Of VisualEffect)
End Module
