' Works out the folder locations used when automating Word 2007, on top of an inherited base Paths
' class. The template root comes from the current user's Office 12.0 registry settings and is
' reloaded on every read of TemplatePath. Each other path property joins that root, the roaming
' AppData folder or the base class's PersonalFolder with a folder name looked up in the resource
' manager it is given. GetParentFolder is plain string work that strips the last segment of a
' path.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.v1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports System.IO
Imports Microsoft.Win32

Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
    Public Class Paths
        Inherits Base.V1.Component.Paths

        Private pisModeles As String

        Public Sub New()
            MyBase.New()
            pisModeles = ""
        End Sub

        ''' <summary>
        ''' Every read calls ReturnTemplatePath first, so a value assigned through the setter is
        ''' replaced by the registry value on the next read.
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

        ''' <summary>
        ''' Default property, so callers can write oPath(resources) to get PersonalFolder joined
        ''' with the resource "JalralorExercise_Folder" and normalised by GetFullPath.
        ''' </summary>
        Default Public ReadOnly Property FullPersonalPath(ByVal oresource As Base.V1.AssignedUnit.ResourceManager) As String
            Get
                Return Path.GetFullPath(Path.Combine(CType(Me, Interfaces.V1.Component.Paths).PersonalFolder, CType(oresource, Base.V1.ResourceManager).GetStringValue("JalralorExercise_Folder")))
            End Get
        End Property

        ''' <summary>
        ''' Property generating the pathway to the template used during the migration
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property FullTemplatePath(ByVal oresource As Base.V1.AssignedUnit.ResourceManager) As String
            Get
                ' The test is a case-insensitive substring search anywhere in the path. With a
                ' root ending "...\Microsoft\Templates" and a resource value "Templates", the
                ' match is found and the root comes back unchanged. Otherwise the folder name is
                ' appended.
                If TemplatePath.ToLower.IndexOf(CType(oresource, Base.V1.ResourceManager).GetStringValue("Templates_Folder").ToLower) = -1 Then
                    Return Path.GetFullPath(Path.Combine(TemplatePath, CType(oresource, Base.V1.ResourceManager).GetStringValue("Templates_Folder")))
                Else
                    Return TemplatePath
                End If
            End Get
        End Property

        ''' <summary>
        ''' Property generating the pathway to the themes folder
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property FullThemesPath(ByVal oresource As Base.V1.AssignedUnit.ResourceManager) As String
            Get
                Return Path.GetFullPath(Path.Combine(TemplatePath, CType(oresource, Base.V1.ResourceManager).GetStringValue("Themes_Folder")))
            End Get
        End Property

        ''' <summary>
        ''' Property generating the pathway to the quickstyle folder
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property FullQuickStylesPath(ByVal oresource As Base.V1.AssignedUnit.ResourceManager) As String
            Get
                ' Starts from roaming AppData plus "\Microsoft", not from the template root.
                Return Path.GetFullPath(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft", CType(oresource, Base.V1.ResourceManager).GetStringValue("QuickStyles_Folder")))
            End Get
        End Property

        ''' <summary>
        ''' Get The FullPath gallery folder
        ''' </summary>
        ''' <param name="oresource">resource manager</param>
        ''' <param name="IsFolderBackup">if true the path to use will be "...\Microsoft\Word\UserGalleries_Backup"
        ''' If FALSE the path to use will be "...\Microsoft\Word"
        ''' </param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property FullGalleriesFolder(ByVal oresource As Base.V1.AssignedUnit.ResourceManager, Optional ByVal IsFolderBackup As Boolean = False) As String
            Get
                ' The backup form appends the "Galleries_BackupFolder" resource to
                ' AppData\Microsoft\Word. The plain form returns that Word folder itself.
                If IsFolderBackup Then
                    Return Path.GetFullPath(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Word", CType(oresource, Base.V1.ResourceManager).GetStringValue("Galleries_BackupFolder")))
                Else
                    Return Path.GetFullPath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Word")
                End If

            End Get
        End Property

        ''' <summary>
        ''' Cette methode permet de retourner un Path sans le dossier final
        ''' </summary>
        ''' <param name="FullPath"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetParentFolder(ByVal FullPath As String) As String
            Dim x As Integer = -1
            Dim sr As String = ""

            If FullPath.Length > 2 Then
                ' The search starts at Length-2, so one trailing backslash is ignored. For
                ' "C:\a\b\" (length 7) the search starts at index 5 and finds index 4, giving
                ' "C:\a". "C:\a\b" also gives "C:\a".
                x = FullPath.LastIndexOf("\", FullPath.Length - 2)
                ' With no backslash before the last character, the input comes back unchanged,
                ' just as for inputs of two characters or fewer.
                If x = -1 Then
                    sr = FullPath
                Else
                    sr = FullPath.Substring(0, x)
                End If
            Else
                sr = FullPath
            End If
            Return sr
        End Function


        ''' <summary>
        ''' Récupératin du chemin du dossier "Modèles"
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ReturnTemplatePath()
            Dim CUserDossierModeles As RegistryKey = Nothing
            Dim iTemplateLocation As String = ""
            Dim sReplace As String = ""

            ' The key is opened read-only.
            CUserDossierModeles = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Common\General", False)
            ' If there is no "UserTemplates" value, the "Templates" value (default 0) is taken
            ' relative to AppData\Microsoft. With "Templates" this gives
            ' "%AppData%\Microsoft\Templates". An absolute value wins because Path.Combine returns
            ' it as is.
            If CUserDossierModeles.GetValue("UserTemplates") Is Nothing Then
                iTemplateLocation = CUserDossierModeles.GetValue("Templates", 0).ToString
                pisModeles = Path.GetFullPath(Path.Combine(Path.GetFullPath(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).ToString, "Microsoft")).ToString, iTemplateLocation)).ToString
            Else
                pisModeles = CUserDossierModeles.GetValue("UserTemplates").ToString
            End If
            CUserDossierModeles.Close()
        End Sub

    End Class
End Namespace
