' Declares the exercise unit class, its per-phase error numbers and the state it shares across
' phases; the phase logic itself lives in the class's other partial file.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Common
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel

''' Template version : 1.2.5.0
Friend Class AU4x4609
    Inherits JALRALOR.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumeration d'exception"

    ''' <summary>
    ''' Each phase has its own number, offset from 2005480: PreInit is 2005482 and each later phase
    ''' adds one, up to TestComplete at 2005487.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4609_PreInit_Error = 2005480 + 2
        AU4x4609_Init_Error = 2005480 + 3
        AU4x4609_InitComplete_Error = 2005480 + 4
        AU4x4609_PreTest_Error = 2005480 + 5
        AU4x4609_Test_Error = 2005480 + 6
        AU4x4609_TestComplete_Error = 2005480 + 7
    End Enum
#End Region

#Region "Variable(s) privee(s) de l'assigned"

    ''' <summary>
    ''' Filled by PreInit's SaveParamUser and handed to RestoreParamUser during TestComplete.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters

#End Region

#Region "Propriete(s) de l'assigned"
''' Retourne le Guid de l'activité.
Public Overrides ReadOnly Property Guid() As System.Guid
Get
Return Nothing
End Get
End Property
    ''' <summary>
    ''' Hides the base Paths and casts the stored pioPaths to the Excel Paths type. CType throws if
    ''' pioPaths holds any other type.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region



End Class
