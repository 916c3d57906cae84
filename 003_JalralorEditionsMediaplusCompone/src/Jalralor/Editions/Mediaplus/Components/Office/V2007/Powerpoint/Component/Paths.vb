Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits
Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Partial Public Class Paths
        Inherits Client.Plugin.Base.V1.Component.Paths

#Region "Public Methods"

#End Region

#Region "Public Properties"

#End Region

#Region "Shared Methods"

#End Region

#Region "Shared Properties"

#End Region

#Region "Private Methods"

#End Region

#Region "Private Properties"

#End Region

End Class
End Namespace
