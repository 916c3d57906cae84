' Holds the state this class shares across its phase files. pioUserParameters is written in
' PreInit, used by Init, and restored in TestComplete. Paths gives a typed view of the inherited
' paths field and supplies the folders that every phase uses.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

Partial Friend Class AU3x4914
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Private variables "

    ''' <summary>
    ''' Permet de sauvegarder les paramêtres généraux de l'application.
    ''' </summary>
    ''' <remarks></remarks>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters

#End Region

#Region " Overrides "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Dim myGuid As System.Guid
            Return myGuid
        End Get
    End Property

#End Region

#Region " Properties "

    ''' <summary>
    ''' Chemins utilisés par la section.
    ''' </summary>
    Protected Property Paths As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            ' DirectCast throws InvalidCastException if the inherited field holds an object of
            ' another type, and it returns Nothing when the field is Nothing.
            Return DirectCast(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            ' The setter writes the inherited field directly, so the value is shared with the base
            ' class.
            pioPaths = value
        End Set
    End Property

#End Region

End Class
