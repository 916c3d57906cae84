Partial Friend Class AU4x4114
#Region " Private constants and variables "

    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The members that follow are numbered on from this value, 2004897 for Init up to 2004904,
        ''' so inserting a member shifts every later code.
        ''' </summary>
        AU4x4114_PreInit_Error = 2004896
        AU4x4114_Init_Error
        AU4x4114_InitComplete_Error
        AU4x4114_PreTest_Error
        AU4x4114_Test_Error
        AU4x4114_TestComplete_Error
        AU4x4114_isNumberFormatCorrect_Error
        AU4x4114_isNumberFormatLocalCorrect_Error
        AU4x4114_CheckNumberFormat_Error
    End Enum

#End Region

#Region "Public Methods"


#End Region

End Class
