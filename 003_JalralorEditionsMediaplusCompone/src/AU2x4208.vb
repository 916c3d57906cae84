Option Strict On
Option Explicit On 

Imports Jalralor.Editions.Common.Exceptions


Imports System.Xml
Imports System.IO

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base


'Créer les objets nécessaires
'Désactiver la règle
'Déduire votre note selon le résultat de la méthode [GetPressedMso( "ViewRulerPowerPoint" )]
'Gérer vos msgs en fonction du score et du Result.Value renvoyé
Friend Class AU2x4208
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Variables classe"
#End Region

#Region "Token"


#End Region

#Region "Enumérations"

''' <summary>
''' One error number per phase, in consecutive order. Each phase's catch block tags the
''' exceptions it wraps with its own value, so a logged number identifies the failing phase.
''' </summary>
Friend Enum enuExceptionNumber
AU2x4208_PreInit_Error = 2031620
AU2x4208_Init_Error = 2031621
AU2x4208_InitComplete_Error = 2031622
AU2x4208_PreTest_Error = 2031623
AU2x4208_Test_Error = 2031624
AU2x4208_TestComplete_Error = 2031625
End Enum

#End Region

#Region " Constante Privé "


#End Region

#Region " Implémentation de Assigned Unit"


#Region " Appelée une seule fois, au début du produit"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property


#End Region

#Region " Appelée pour chaque question"


    ''' <summary>
    ''' Préintialisation des données membres de la classe U.A
    ''' </summary>
    ''' <returns>ReadState : retourne un booléen (True, l'init est effectuée sans erreur) et une string Description (Contenant une erreur owner)</returns>
    ''' <remarks>Valide l'installation</remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' PreInit runs once per question before Init. Each early return of a non-Ok result
        ' skips the base PreInit and leaves pioUserParameters unset.
        DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            Dim loResult As AssignedUnit.ReadyState

            ' The installation check comes first so that nothing in the template folder is
            ' touched when the application is missing.
            loResult = My.Component.PreInit.isApplicationInstalled(Resources)

            If loResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreInit")
                Return loResult
            End If

            'Vide le répertoire contenant les templates pour éviter qu'un utilisateur récupère un template et le modifie accidentellement
            'Gestion des templates Interdite

            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

            ' Vérifier qu'il n'existe pas une boîte de dialogue de confirmation de sauvegarde
            loResult = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If loResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreInit")
                Return loResult
            End If

            ' Common tasks run only after no save confirmation dialog is found.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Récupération des paramètres Application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Only errors of other types are wrapped. A WindowsApplicationException is
            ' rethrown unchanged so it keeps its own ErrorNumber.
            Dim loNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            loNewEx.ErrorNumber = enuExceptionNumber.AU2x4208_PreInit_Error
            Trace.TraceError("Error : " & loNewEx.ToString())
            FinTrace(Me.GetType().ToString(), "PreInit")
            Throw loNewEx
        End Try

        FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Initialisation de la Ua U
    ''' </summary>
    ''' <returns>ReadState : retourne un booléen (True, l'init est effectuée sans erreur) et une string Description (Contenant une erreur owner)</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim loFolderInfos As FolderInfos
        Dim loFileInfos As FileInfos

        Dim loSourceFolder As FolderInfos
        Dim loPresentation As Presentation = Nothing

        DebutTrace(Me.GetType().ToString(), "Init")

        Try


            'Définition des des FolderInfos
            loFolderInfos = New FolderInfos
            loFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            loFolderInfos.DestinationFolder = Me.Paths(Resources)

            loFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            loFolderInfos.FileInfosList.Add(loFileInfos)

            'Copie du fichier on utilise le composant de copy de fichier
            'qui prend que des FolderInfosList
            FileSystem.FileCopy(loFolderInfos)

            ApplicationManager.Application.Activate()
            ' The arguments are ReadOnly = msoFalse, Untitled = msoFalse and WithWindow =
            ' msoTrue. The copy opens editable, under its own name, and with a window, which
            ' the maximize step below relies on.
            loPresentation = ApplicationManager.Application.Presentations.Open(Path.GetFullPath ( Path.Combine(loFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            If loPresentation IsNot Nothing Then
                ' This assumes the window just opened is the active window.
                ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Enregistrer les parametres specifique a la presentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' This uses the pioUserParameters saved in PreInit. Init must not run without a
            ' successful PreInit.
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim loNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            loNewEx.ErrorNumber = enuExceptionNumber.AU2x4208_Init_Error
            Trace.TraceError("Error : " & loNewEx.ToString())
            FinTrace(Me.GetType().ToString(), "Init")
            Throw loNewEx
        Finally
            ' Only the local references are dropped. The presentation itself stays open for
            ' the later phases.
            loFolderInfos = Nothing
            loFileInfos = Nothing
            loSourceFolder = Nothing
            loPresentation = Nothing
        End Try

        FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Effectue l'initialisation complete des données membres de la classe U.A
    ''' </summary>
    ''' <returns>ReadState : retourne un booléen (True, l'init est effectuée sans erreur) et une string Description (Contenant une erreur owner)</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' Récupération d’un objet présentation via le gestionnaire d’Application pour traiter les ActivePresentation
            If ApplicationManager.Application.Presentations.Count > 0 Then

                Dim loPresentation As Presentation
                loPresentation = ApplicationManager.Application.ActivePresentation

                ' Taches communes a tous les produits
                My.Component.InitComplete.CommonTasks(loPresentation)

                ' Passer en mode normal
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 3, True)

                ' Masquer la règle si elle est affichée
                If ApplicationManager.Application.CommandBars.GetPressedMso("ViewRulerPowerPoint") = True Then
                    ApplicationManager.Application.CommandBars.ExecuteMso("ViewRulerPowerPoint")
                End If

                ' Enregistrer sans changer le nom du doc
                ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim loNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            loNewEx.ErrorNumber = enuExceptionNumber.AU2x4208_InitComplete_Error
            Trace.TraceError("Error : " & loNewEx.ToString())
            FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw loNewEx
        End Try

        FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Effectue le pré-test  de la classe U.A <br />
    '''   - Active le document en cours (Activate)<br />
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim loPresentation As Presentation = Nothing

        DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim loResult As AssignedUnit.ReadyState

            loResult = My.Component.PreTest.CommonTasks(Resources)

            If loResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return loResult
            End If

            ' Each check below runs only if the previous one returned Ok. The first non-Ok
            ' result is handed back and the test is not run.
            ApplicationManager.Activate()

            loResult = My.Component.PreTest.GetPresentation( Resources, loPresentation, Path.GetFullPath(Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If loResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType().ToString(), "PreTest")
                    Return loResult
                End If

            ' Vérifier qu'une présentation est active
            loResult = My.Component.PreTest.IsPresentationActive(Resources, LoPresentation)

            If LoResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return LoResult
            End If

            loResult = My.Component.PreTest.TagOk(Resources, loPresentation)
            If loResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return loResult
            End If

            ' Vérification Nombre de diapos
            loResult = My.Component.PreTest.SlidesOk(Resources, loPresentation, 5)
            If loResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return loResult
            End If


        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim loNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            loNewEx.ErrorNumber = enuExceptionNumber.AU2x4208_PreTest_Error
            Trace.TraceError("Error : " & loNewEx.ToString())
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw loNewEx
        Finally
            loPresentation = Nothing
        End Try

        FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Effectue le test de la classe U.A <br />
    ''' </summary>
    ''' <param name="result">Résultat du User pour le test de la classe (Score, message)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim loPresentation As Presentation = Nothing

        DebutTrace(Me.GetType().ToString(), "Test")

        result = New AssignedUnit.Result

        ' This is read outside the Try, so an exception here reaches the caller without the
        ' Test error number.
        loPresentation = ApplicationManager.Application.ActivePresentation

        Try
            ' Vérifier que la règle est affichée
            If ApplicationManager.Application.CommandBars.GetPressedMso("ViewRulerPowerPoint") = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                ' A score of 0 is a normal outcome, so Ok is returned together with the
                ' failure message.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' The only other outcome is 100. There is no partial credit.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim loNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            loNewEx.ErrorNumber = enuExceptionNumber.AU2x4208_Test_Error
            Trace.TraceError("Error : " & loNewEx.ToString())
            FinTrace(Me.GetType().ToString(), "Test")
            Throw loNewEx
        Finally
            loPresentation = Nothing
        End Try

        FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' - Restitue les paramètres de la présentation et de l'application à leurs valeurs d'origine<br />
    ''' - Ferme le document de travail (Close)<br />
    ''' - Ferme tous les documents présents dans les répertoires de travail et des templates.<br />
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim loResult As AssignedUnit.ReadyState

            ' On a non-Ok result the restore and close steps below are skipped, and the user's
            ' presentation and application settings are not put back.
            loResult = My.Component.TestComplete.CommonTasks(Resources)

            If loResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On None the files in the working and template folders are closed by
                ' force. The None itself is returned only if that close succeeds. Otherwise
                ' the close result replaces it.
                If loResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim lresultatfermetureforcee As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

                    If lresultatfermetureforcee.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return lresultatfermetureforcee
                    End If
                End If

                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return loResult
            End If

            ' Récupération des paramètres Presentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Fermer le document
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermer les autres
            loResult = My.Component.TestComplete.CloseOtherFiles(Resources)

            If loResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return loResult
            End If

            ' Récupération des paramètres Application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Vérifier que tous les documents sont fermés
            loResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

            If loResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return loResult
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()


        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim loNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            loNewEx.ErrorNumber = enuExceptionNumber.AU2x4208_TestComplete_Error
            Trace.TraceError("Error : " & loNewEx.ToString())
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw loNewEx
        End Try


        FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function


#End Region

#End Region


#Region " Procédures Privées"


#End Region

#Region "Paramétres de l'application / Document"

    ''' <summary>
    ''' This is filled by SaveParamApplication in PreInit, extended in Init and read back in
    ''' TestComplete. It belongs to one question run.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Propriétés"

    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Get
            ' The base field is cast to the PowerPoint Paths type. If another type is stored
            ' there, the cast throws InvalidCastException.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

End Class
