Namespace Tools
    Partial Public Class Tag
        ''' <summary>The slide (from 1) that holds each kind of object the chart units look at.</summary>
        Public Enum PresentationShapeType
            Graph = 4
        End Enum
    End Class

    ''' <summary>Places of the working files among the File_DestinationName_n resources.</summary>
    Friend Enum CommonFileIndex
        WorkingFileIndex1 = 1
    End Enum
End Namespace
