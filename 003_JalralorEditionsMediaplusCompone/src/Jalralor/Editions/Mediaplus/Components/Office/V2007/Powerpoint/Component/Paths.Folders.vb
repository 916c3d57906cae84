Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits
Imports System.IO
Imports Microsoft.Win32
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1


Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Hérite de la classe Path qui contient les chemin nécessaire à l'AU par défaut.
    ''' Rajoute les chemins utilisés par ADO pou l'affichage du panneau de manipulation
    ''' de fichier
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class Paths
        Inherits Client.Plugin.Base.V1.Component.Paths
#Region "Variable"
        ''' <summary>
        ''' Starts empty and stays empty if neither the registry nor the setter supplies a path.
        ''' </summary>
        Private pisModeles As String = ""
#End Region

#Region "Properties"

        ''' <summary>Define or return le chemin du dossier templates.</summary>
        Public Property TemplatePath() As String
            Get
                ' The getter reloads from the registry on every read, so a value set earlier is
                ' overwritten whenever the Office 12.0 General key supplies a path.
                ReturnTemplatePath()
                Return pisModeles
            End Get
            Set(ByVal Value As String)
                pisModeles = Value
            End Set
        End Property

        ''' <summary>Retourne le chemin d'un fichier exercice.</summary>
        Default Public ReadOnly Property FullPersonalPath(ByVal oresource As ResourceManager) As String
            Get
                ' This is the Default property, so paths(resources) returns it. GetFullPath
                ' normalises any ".." segments in the resource value.
                Return Path.GetFullPath(Path.Combine(MyBase.PersonalFolder, oresource.GetStringValue("JalralorExercise_Folder")))
            End Get
        End Property

        ''' <summary>Retourne le chemin de modeles.</summary>
        ''' <param name="oresource">Un objet resource string.</param>
        Public ReadOnly Property FullTemplatePath(ByVal oresource As ResourceManager) As String
            Get
                ' This case-insensitive substring test keeps the folder from being added twice.
                ' With folder "Templates", "D:\Models" becomes "D:\Models\Templates", while
                ' "D:\Models\Templates" is returned as is. Any path containing the name, such as
                ' "D:\TemplatesOld", also counts as already including it.
                If Me.TemplatePath.ToLower.IndexOf(oresource.GetStringValue("Templates_Folder").ToLower) = -1 Then
                    Return Path.GetFullPath(Path.Combine(Me.TemplatePath, oresource.GetStringValue("Templates_Folder")))
                End If
                Return Me.TemplatePath
            End Get
        End Property

        ''' <summary>Retourne le chemin des modeles de théme.</summary>
        ''' <param name="oresource">Un objet resource string.</param>
        Public ReadOnly Property FullThemesPath(ByVal oresource As ResourceManager) As String
            Get
                Return Path.GetFullPath(Path.Combine(Me.TemplatePath, oresource.GetStringValue("Themes_Folder")))
            End Get
        End Property

        ''' <summary>Retourne le chemin des styles rapides</summary>
        ''' <param name="oresource">Un objet resource string.</param>
        Public ReadOnly Property FullQuickStylesPath(ByVal oresource As ResourceManager) As String
            Get
                ' Unlike the other paths, this one is not passed through GetFullPath.
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft", oresource.GetStringValue("QuickStyles_Folder"))
            End Get
        End Property

#End Region

#Region " Methodes "
        ''' <summary>Retourne le nom du dossier parent.</summary>
        ''' <param name="FullPath">String</param>
        ''' <returns>String</returns>
        Public Function GetParentFolder(ByVal FullPath As String) As String
            Dim ichemin As Integer = -1
            ' The search starts one character before the end, so a trailing backslash is ignored.
            ' "C:\a\b\" and "C:\a\b" both give "C:\a". Paths of two characters or fewer come back
            ' unchanged, and so does "C:\".
            If FullPath.Length > 2 Then
                ichemin = FullPath.LastIndexOf("\", FullPath.Length - 2)
                If ichemin = -1 Then
                    Return FullPath
                Else
                    Return FullPath.Substring(0, ichemin)
                End If
            End If
            Return FullPath
        End Function

        ''' <summary>Retourne le chemin de modéle.</summary>
        Private Sub ReturnTemplatePath()
            Dim oRegistryKey As RegistryKey = Nothing
            Dim ssubkey As String = ""
            Dim ProgramDataDir = ""

            oRegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Common", False)


            ' With no Office 12.0 Common\General key, pisModeles keeps its current value.
            If oRegistryKey Is Nothing Then Exit Sub
            Dim oCommonKey As RegistryKey = oRegistryKey
            oRegistryKey = oCommonKey.OpenSubKey("General", False)
            oCommonKey.Close()
            If oRegistryKey Is Nothing Then Exit Sub

            Try
                ' UserTemplates wins when present. Otherwise the Templates value is taken relative to
                ' the roaming AppData Microsoft folder. With neither, pisModeles keeps its current value.
                If oRegistryKey.GetValue("UserTemplates") Is Nothing Then
                    If oRegistryKey.GetValue("Templates") Is Nothing Then Exit Sub
                    ssubkey = oRegistryKey.GetValue("Templates").ToString

                    ProgramDataDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).ToString, "Microsoft").ToString
                    pisModeles = Path.Combine(ProgramDataDir, ssubkey).ToString
                Else
                    pisModeles = oRegistryKey.GetValue("UserTemplates").ToString
                End If
            Finally
                oRegistryKey.Close()
            End Try
        End Sub
#End Region

    End Class
End Namespace
