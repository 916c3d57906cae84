''' <summary>
''' The rest of AU4x4313: the scores its Test gives.
''' </summary>
Partial Friend Class AU4x4313

    ''' <summary>
    ''' A wrong answer scores E0, a right one E100 (a percentage).
    ''' </summary>
    Friend Enum enuScores
        E0 = 0
        E100 = 100
    End Enum

End Class
