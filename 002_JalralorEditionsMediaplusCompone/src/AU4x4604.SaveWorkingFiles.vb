''' <summary>
''' The rest of AU4x4604: how many working files TestComplete closes.
''' </summary>
Partial Friend Class AU4x4604

    ''' <summary>
    ''' Automatic closes the one working file the unit opened (File_DestinationName_1).
    ''' </summary>
    Friend Enum enuSaveWorkingFiles
        Automatic = 1
    End Enum

End Class
