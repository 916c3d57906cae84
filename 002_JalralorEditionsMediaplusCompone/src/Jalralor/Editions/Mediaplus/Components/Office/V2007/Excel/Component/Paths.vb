' Resolves the folders used for Excel templates and working files. TemplatePath reads the current
' user's Office 12.0 template location from the registry on every read. TemplateFolder and
' WorkingFolder append a resource-named subfolder to that path or to the inherited PersonalFolder,
' and normalise the result to an absolute path.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits
Imports System.Security.Permissions
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions

Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component
    Public Class Paths
        Inherits Client.Plugin.Base.V1.Component.Paths
        Private pisModeles As String = ""

        ''' <summary>
        ''' Each Get reruns ReturnTemplatePath, which overwrites pisModeles, so a value assigned
        ''' through Set is replaced by the registry-derived path on the next read.
        ''' </summary>
        Public Property TemplatePath() As String
            Get
                ReturnTemplatePath()
                Return pisModeles
            End Get
            Set(ByVal Value As String)
                pisModeles = Value
            End Set
        End Property

        Public ReadOnly Property TemplateFolder(ByVal oresource As Client.Plugin.Base.V1.AssignedUnit.ResourceManager) As String
            Get
                ' Path.Combine returns the resource value alone when it is rooted, and GetFullPath
                ' then resolves relative segments such as ".." into an absolute path.
                Return System.IO.Path.GetFullPath(System.IO.Path.Combine(TemplatePath, oresource.GetStringValue("Templates_Folder")))
            End Get
        End Property

        Public ReadOnly Property WorkingFolder(ByVal oresource As Client.Plugin.Base.V1.AssignedUnit.ResourceManager) As String
            Get
                Return System.IO.Path.GetFullPath(System.IO.Path.Combine(PersonalFolder, oresource.GetStringValue("JalralorExercise_Folder")))
            End Get
        End Property

#Region "Private"
        Private Sub ReturnTemplatePath()
            Dim okey As Microsoft.Win32.RegistryKey = Nothing
            Dim sCheminRelatifModeles As String = ""
            Dim sUserTemplates As String = ""

            Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "ReturnTemplatePath")
            okey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Common\General", False)
            ' When UserTemplates is absent, the Templates value is used instead, defaulting to
            ' "Templates", and it is taken relative to the ApplicationData Microsoft folder,
            ' giving ApplicationData\Microsoft\Templates in that case. Otherwise UserTemplates is
            ' used as stored.
            If okey.GetValue("UserTemplates") Is Nothing Then
                sCheminRelatifModeles = okey.GetValue("Templates", "Templates").ToString()
                pisModeles = System.IO.Path.GetFullPath(IO.Path.Combine(System.IO.Path.GetFullPath(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).ToString(), "Microsoft")).ToString(), sCheminRelatifModeles)).ToString()
            Else
                pisModeles = okey.GetValue("UserTemplates").ToString
            End If
            okey.Close()

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "ReturnTemplatePath")
        End Sub
#End Region

    End Class
End Namespace
