' Declares the error numbers that each lifecycle phase of this class puts on the exception it
' throws when it wraps an unexpected error.
Partial Friend Class AU3x4914

#Region " Enumeration "

    Friend Enum enuExceptionNumber
        AU3x4914_PreInit_Error = 2022057
        AU3x4914_Init_Error = 2022058
        AU3x4914_InitComplete_Error = 2022059
        AU3x4914_PreTest_Error = 2022060
        AU3x4914_Test_Error = 2022061
        AU3x4914_TestComplete_Error = 2022062
    End Enum

#End Region
End Class
