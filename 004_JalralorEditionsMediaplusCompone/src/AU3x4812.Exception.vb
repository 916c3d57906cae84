' Error numbers for the class's lifecycle phases, which each phase method stamps on the
' WindowsApplicationException it builds when wrapping an unexpected failure.
Partial Friend Class AU3x4812
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    Friend Enum enuExceptionNumber
        AU3x4812_PreInit_Error = 2021983
        AU3x4812_Init_Error = 2021984
        AU3x4812_InitComplete_Error = 2021985
        AU3x4812_PreTest_Error = 2021986
        AU3x4812_Test_Error = 2021987
        AU3x4812_TestComplete_Error = 2021988
        AU3x4812_FindHyperlink_Error = 2021989
    End Enum
End Class
