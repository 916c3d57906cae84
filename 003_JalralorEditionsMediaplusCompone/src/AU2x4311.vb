Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop


Friend Class AU2x4311
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
#Region " Structures "

    ''' <summary>
    ''' Holds what NewShapeOK found on slide 1. CountNewShape is the number of shapes that
    ''' passed CheckTag, and GroupShape is set if any of them is a group. The three WordArt
    ''' fields describe the last matching autoshape in the loop, because each match overwrites
    ''' them.
    ''' </summary>
    Private Structure NewShape

        Public GroupShape As Boolean
        Public WordArtExist As Boolean
        Public CountNewShape As Integer
        Public WordArtEffect As Boolean
        Public WordArtText As String


    End Structure

#End Region

#Region " Constantes "

    ''' <summary>
    ''' One error number per phase, running consecutively from 2031564 to 2031570. Each is
    ''' attached only when a non-WindowsApplicationException is wrapped in that phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x1311_PreInit_Error = 2031564
        AU2x1311_Init_Error = 2031565
        AU2x1311_InitComplete_Error = 2031566
        AU2x1311_PreTest_Error = 2031567
        AU2x1311_Test_Error = 2031568
        AU2x1311_TestComplete_Error = 2031569
        AU2x1311_NewShapeOK_Error = 2031570
    End Enum

#End Region

    ' Paramètres capturés au démarrage de l'application.
    Private pioUserParameters As Tools.UserParameters

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

    ''' <summary>Propriété définissant l'objet des chemins gérés par le composant</summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes "

    ''/ <summary>Pré-initialisation de la classe associé au type 4.3.11 de l'unité assignée</summary>
    ''/ <returns>La valeur indique si le composant est prêt ou non pour concrétiser un traitement</returns>
    ''' <exception cref="WindowsApplicationException">Une erreur applicative s'est produite durant le traitement</exception>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            Dim roReadyState As AssignedUnit.ReadyState

            ' Vérification de l'installation de l'application
            roReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Each early return closes the trace and hands back the non-ready state unchanged,
            ' without calling the base PreInit.
            If roReadyState.ReadyState <> EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return roReadyState
            End If

            ' Vide le répertoire de travail
            Call FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' Vérifie que la boite de dialogue du logiciel est bien fermée
            roReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If roReadyState.ReadyState <> EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return roReadyState
            End If

            ' Traitement réguliers
            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarde des paramètres de l'application
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch odexcep As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), oException)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1311_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", oWindowsApplicationException.ToString()))
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oWindowsApplicationException
        End Try

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function


    ''/ <summary>Initialisation de la classe associé au type 4.3.11 de l'unité assignée</summary>
    ''/ <returns>La valeur indique si le composant est prêt ou non pour concrétiser un traitement</returns>
    ''' <exception cref="WindowsApplicationException">Une erreur applicative s'est produite durant le traitement</exception>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oFolderCopy As FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            oFolderInfos = New FolderInfos

            ' Copie des fichiers vers le poste client
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' File_DestinationName_1 names the copy here, the file opened below, and the path
            ' checked in PreTest. All three must resolve to the same file.
            oFileInfos = New FileInfos(CType(Me.Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            FileSystem.FileCopy(oFolderInfos)

            ' Démarrage de l'application associée
            Call ApplicationManager.Application.Activate()

            ' Ouverture de la présentation
            oPresentation = CType(ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue), Microsoft.Office.Interop.PowerPoint.Presentation)

            ' Restaure la fenêtre PowerPoint
            If Not oPresentation Is Nothing Then CType(ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint._Application).ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            ' Sauvegarde des paramètres de l'application
            Call My.Component.Init.SaveParamPresentation(Me.pioUserParameters)

            ' Traitements réguliers
            Call My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch oWindowsApplicationException As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), oException)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1311_Init_Error
            Trace.TraceError(String.Concat("Error : ", oWindowsApplicationException.ToString()))
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oWindowsApplicationException
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderCopy = Nothing
            oPresentation = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function


    ''/ <summary>Traite les actions chronophages (capture textes) de la classe associé au type 4.3.11 de l'unité assignée</summary>
    ''/ <returns>La valeur indique si le composant est prêt ou non pour concrétiser un traitement</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " + Me.GetType().ToString() + ".InitComplete")
        Trace.Indent()

        ' The slide shown and tagged here is slide 1. NewShapeOK reads Slides(1) directly, so
        ' both must change together.
        Const ciNumeroSlide = 1

        Try

            ' If no presentation is open, tagging and saving are skipped silently and the base
            ' result is still returned.
            If ApplicationManager.Application.Presentations.Count > 0 Then
                Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation

                ' Récupération de la présentation active
                oPresentation = ApplicationManager.Application.ActivePresentation

                ' Traitements réguliers
                Call My.Component.InitComplete.CommonTasks(oPresentation)

                ' Affiche la diapositive au premier plan
                Call My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, ciNumeroSlide, True)

                ' Balisage des objets
                Call My.Component.InitComplete.TagShapes(ApplicationManager.Application.ActivePresentation, ciNumeroSlide, False)

                ' Sauvegarde de la présentation
                CType(ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint._Application).CommandBars.ExecuteMso("FileSave")

            End If

        Catch oWindowsApplicationException As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oException)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1311_InitComplete_Error
            Trace.TraceError("Error : " + oWindowsApplicationException.ToString())
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oWindowsApplicationException
        End Try

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''/ <summary>Prétraitement de la classe associé au type 4.3.11 de l'unité assignée</summary>
    ''/ <returns>La valeur indique si le composant est prêt ou non pour concrétiser un traitement</returns>
    ''' <exception cref="WindowsApplicationException">Une erreur applicative s'est produite durant le traitement</exception>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim roPreTestReadyState As AssignedUnit.ReadyState

            ' Traitements réguliers
            roPreTestReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' The checks run in a fixed order: common tasks, file, active presentation, tags,
            ' slides. The first state that is not ready is returned and the later checks are
            ' skipped.
            If roPreTestReadyState.ReadyState <> EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return roPreTestReadyState
            End If

            ' Démarrage de l'application associée
            Call ApplicationManager.Activate()

            ' Vérification du fichier
            roPreTestReadyState = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, Path.GetFullPath(Path.Combine(CType(Me.Paths, Component.Paths)(Me.Resources), CType(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If roPreTestReadyState.ReadyState <> EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return roPreTestReadyState
            End If

            ' Vérifie que la présentation est bien active
            roPreTestReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If roPreTestReadyState.ReadyState <> EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return roPreTestReadyState
            End If

            ' Vérification du balisage
            roPreTestReadyState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If roPreTestReadyState.ReadyState <> EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return roPreTestReadyState
            End If

            ' Vérification des diapositives
            roPreTestReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 4)
            If roPreTestReadyState.ReadyState <> EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return roPreTestReadyState
            End If

        Catch oWindowsApplicationException As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString()), oException)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1311_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", oWindowsApplicationException.ToString()))
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oWindowsApplicationException
        Finally
            oPresentation = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    ''/ <summary>Test de la classe associé au type 4.3.11 de l'unité assignée</summary>
    ''/ <param name="result">Objet permettant de connaitre le résultat du test et le texte affiché à l'utilisateur</param>
    ''/ <returns>La valeur indique si le composant est prêt ou non pour concrétiser un traitement</returns>
    ''' <exception cref="WindowsApplicationException">Une erreur applicative s'est produite durant le traitement</exception>
    ''' <remarks>Appliquer ici le test logique
    '''     Pour éviter de faire planter Test, utiliser result.Score = N au lieu de Return New AssignedUnit.ReadyState(...) car dans exécuteur il y a un score de 50% si plantage</remarks>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState

        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' Initialisation du résultat du test.
        result = New Result()

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        ' Test grades whatever presentation is active. PreTest's IsPresentationActive is what
        ' checks that this is the working file.
        oPresentation = ApplicationManager.Application.ActivePresentation

        Dim oNewShape As NewShape

        Try

            ' Vérifie qu'il y a bien de nouveaux objets dans la présentation
            oNewShape = NewShapeOK(oPresentation)
            ' This check must stay first. The WordArt fields reflect only the last matching
            ' shape, and WordArtEffect is never cleared once set, so they mean something only
            ' when at most one shape was counted.
            If (oNewShape.CountNewShape > 1) Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_B")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If

            ' Vérifie si on a un groupshape
            If (oNewShape.GroupShape) Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_D")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If

            ' CountNewShape is 0 or 1 here. A single counted shape that is not an unstyled
            ' autoshape also lands on this message.
            If oNewShape.CountNewShape = 0 Or Not oNewShape.WordArtExist Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If

            ' Compares against the text exactly as stored, carriage returns included, so text
            ' carrying an extra line end does not equal the default.
            If oNewShape.WordArtText = CType(Me.Resources, V1.ResourceManager).GetStringValue("Var_DefaultTextWordArt") Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_E")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If


            ' WordArtText is always set at this point, because WordArtExist and WordArtText
            ' are assigned together. Text made only of spaces counts as blank.
            If oNewShape.WordArtText.Trim = "" Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_F")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If

            ' The effect test runs last, so the learner sees text problems before a missing
            ' effect.
            If Not (oNewShape.WordArtEffect) Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_C")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If

            ' Full score only when every earlier check has passed. Every failure above scores
            ' 0 and returns Ok rather than throwing.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch oWindowsApplicationException As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), oException)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1311_Test_Error
            Trace.TraceError("Error : " + oWindowsApplicationException.ToString())
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oWindowsApplicationException
        Finally
            oPresentation = Nothing
            oNewShape = Nothing

        End Try

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(EnuReadyState.Ok)
    End Function


    ''/ <summary>Post traitement de la classe associé au type 4.3.11 de l'unité assignée</summary>
    ''/ <returns>La valeur indique si le composant est prêt ou non pour concrétiser un traitement</returns>
    ''' <exception cref="WindowsApplicationException">Une erreur applicative s'est produite durant le traitement</exception>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim oReadyState As AssignedUnit.ReadyState
            Dim roReadyState As AssignedUnit.ReadyState


            ' Traitements réguliers
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When CommonTasks is not ready, the normal restore sequence is skipped entirely.
            If oReadyState.ReadyState <> EnuReadyState.Ok Then

                ' Ferme tous les documents ouvert à l'initialisation
                If oReadyState.ReadyState = EnuReadyState.None Then
                    roReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If roReadyState.ReadyState <> EnuReadyState.Ok Then
                        Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return roReadyState
                    End If
                End If

                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Restore les paramètres de la présentation
            Call My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            ' Ferme le fichier de travail
            Call My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Ferme toutes les autres présentations
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Restore les paramètres de l'application
            Call My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' Ferme tous les documents ouvert à l'initialisation
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Fermeture de l'application pour la présenation masquée
            Call My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch oWindowsApplicationException As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString()), oException)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1311_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", oWindowsApplicationException.ToString()))
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oWindowsApplicationException
        End Try

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

    '''/ <summary>Vérifie qu'il y a bien de nouveaux objets dans la présentation</summary>
    '''/ <param name="oPresentation">Présentation à tester</param>
    '''/ <returns>Vrai si ok sinon faux</returns>
    Private Function NewShapeOK(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As NewShape

        Dim iIndex As Integer
        Dim oResult As New NewShape
        Dim oTag As New Tag
        Dim oWordArt As Microsoft.Office.Interop.PowerPoint.TextEffectFormat = Nothing

        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "NewShapeOK")

        Try

            oResult.CountNewShape = 0
            oResult.GroupShape = False
            oResult.WordArtEffect = False
            oResult.WordArtExist = False


            ' Recherches les différents objets dans la présentations
            For iIndex = 1 To CType(oPresentation, Microsoft.Office.Interop.PowerPoint._Presentation).Slides(1).Shapes.Count

                ' Vérifie si les objets sont balisés, si oui incrémente le compteur d'objets
                If oTag.CheckTag(CType(oPresentation, Microsoft.Office.Interop.PowerPoint._Presentation).Slides(1).Shapes(iIndex), "") Then

                    ' A group is recorded but still counted, so a lone group gives count 1 and
                    ' is caught by the GroupShape check in Test.
                    If CType(oPresentation, Microsoft.Office.Interop.PowerPoint._Presentation).Slides(1).Shapes(iIndex).Type = MsoShapeType.msoGroup Then
                        oResult.GroupShape = True
                    End If

                    oResult.CountNewShape += 1

                    ' Vérifie que l'on a un WordArt et on teste les propriétés
                    If CType(oPresentation, Microsoft.Office.Interop.PowerPoint._Presentation).Slides(1).Shapes(iIndex).Type = MsoShapeType.msoAutoShape Then
                        If CType(oPresentation, Microsoft.Office.Interop.PowerPoint._Presentation).Slides(1).Shapes(iIndex).ShapeStyle = MsoShapeStyleIndex.msoShapeStyleNotAPreset Then
                            Try
                                oWordArt = CType(oPresentation, Microsoft.Office.Interop.PowerPoint._Presentation).Slides(1).Shapes(iIndex).TextEffect
                            Catch ex As Exception
                                oResult.WordArtExist = False
                                Continue For
                            End Try
                            oResult.WordArtExist = True
                            oResult.WordArtText = oWordArt.Text

                            ' Bug du comptage du \r de fin de lignes dans le WordArt
                            oWordArt.Text = oWordArt.Text.Replace(vbCr, "")

                            ' msoTextEffect27 is the required preset. Any other preset leaves
                            ' WordArtEffect False.
                            If oWordArt.PresetTextEffect = MsoPresetTextEffect.msoTextEffect27 Then oResult.WordArtEffect = True

                            ' On remet le texte du wordart
                            oWordArt.Text = oResult.WordArtText
                        End If
                    End If
                End If
            Next
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "NewShapeOK")
            Return oResult

        Catch oWindowsApplicationException As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "NewShapeOK")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction NewShapeOK du point : " & Me.GetType().ToString(), oException)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1311_NewShapeOK_Error
            Trace.TraceError("Error : " + oWindowsApplicationException.ToString())
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "NewShapeOK")
            Throw oWindowsApplicationException
        Finally
            oWordArt = Nothing
            oTag = Nothing

        End Try
    End Function

#End Region

End Class
