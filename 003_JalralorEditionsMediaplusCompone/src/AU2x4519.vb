' Declares the error numbers this class puts on the WindowsApplicationException it raises.
Option Strict On
Option Explicit On
Option Infer Off

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

Partial Friend Class AU2x4519
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Public Enumeration "

    ''' <summary>
    ''' Seven consecutive values, 2031989 to 2031995, one for each phase method and one for
    ''' CheckTransition, each set in that method's general Catch.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x4519_PreInit_Error = 2031989
        AU2x4519_Init_Error = 2031990
        AU2x4519_InitComplete_Error = 2031991
        AU2x4519_PreTest_Error = 2031992
        AU2x4519_Test_Error = 2031993
        AU2x4519_TestComplete_Error = 2031994
        AU2x4519_CheckTransition_Error = 2031995

    End Enum

#End Region

End Class
