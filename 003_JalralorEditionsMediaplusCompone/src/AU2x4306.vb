Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports System.Globalization
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Components.office.V2007.powerpoint.Component.Paths
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

''' <summary>
''' Each phase below is overridden in turn. pioUserParameters carries the saved settings from
''' PreInit and Init through to TestComplete, where they are restored.
''' </summary>
Friend Class AU2x4306 : Inherits Client.Plugin.Base.V1.AssignedUnit.Manager


#Region "Declaration des variables"

''' <summary>
''' Each number marks the phase in which an unexpected exception was wrapped. A
''' WindowsApplicationException is rethrown as it is and keeps its own number.
''' </summary>
Friend Enum enuExceptionNumber
    AU2x1306_PreInit_Error = 2031509
    AU2x1306_Init_Error = 2031510
    AU2x1306_InitComplete_Error = 2031511
    AU2x1306_PreTest_Error = 2031512
    AU2x1306_Test_Error = 2031513
    AU2x1306_TestComplete_Error = 2031514
End Enum

Private pioUserParameters As Tools.UserParameters

#End Region
#Region "Declaration des properties"

Public Overrides ReadOnly Property Guid() As System.Guid
    Get
        Return New System.Guid()
    End Get
End Property

''' <summary>
''' The getter casts pioPaths to Component.Paths, so CType throws if pioPaths holds any other
''' type. The setter stores whatever value it is given.
''' </summary>
Protected Shadows Property Paths() As Component.Paths
    Get
        Return CType(pioPaths, Component.Paths)
    End Get
    Set(ByVal Value As Component.Paths)
        pioPaths = Value
    End Set
End Property

#End Region
#Region "Declaration des Subs/functions"

Public Overrides Function PreInit() As ReadyState

    'La méthode preInit prépare l’environnement de l’AssignedUnit.

    'Signalons automatiquement, par un log, 
    'l’entrée du programmeur dans la fonction PreInit().
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
    Try
        'se charger de quitter PowerPoint et de vider la 
        'totalité du dossier « ... »
        Dim ppReadyState As ReadyState

        ' Any state other than Ok returns before the template folder is emptied, so nothing
        ' is deleted when this check fails.
        ppReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
        If ppReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Return ppReadyState
        End If

        Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

        'on verifie que si la boite de dialogue de PowerPoint est ouverte, on l'annule
        ppReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
        If ppReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Return ppReadyState
        End If

        'effectuer les tâches finales de la phase PreInit 
        'comme par exemple :
        '- tâches communes
        '- sauvegarde des paramètres Application
        My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
        ' Init and TestComplete both use pioUserParameters. If PreInit returns early, it is
        ' never set here.
        pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

    Catch ex As WindowsApplicationException
        'Si l'exception est levee par une autre classe, l'intercepter
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Throw with no argument rethrows the original exception with its stack. Only other
        ' exception types are wrapped with a phase number.
        Throw
    Catch ex As Exception
        'Toute erreur est memorisee dans la variable ex de type Exception
        Dim oWinEx As New WindowsApplicationException( _
           "Une erreur est survenue durant la phase de pré - initialisation " & _
           "de la classe : " & Me.GetType.ToString, ex)
        oWinEx.ErrorNumber = enuExceptionNumber.AU2x1306_PreInit_Error
        Trace.TraceError("Error : " & oWinEx.ToString)

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Throw oWinEx
    End Try
    ' Signaler, par un log, la sortie du programmeur dans la fonction PreInit().
    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

    Return MyBase.PreInit
End Function

Public Overrides Function Init() As ReadyState
    Dim oFileInfos As FileInfos
    Dim oFolderInfos, oSecondFolderInfos As FolderInfos
    Dim ppPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    'Signalons automatiquement, par un log, l’entrée du programmeur dans la fonction Init().
    TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
    Try
        'La méthode Init prépare le poste informatique de l’apprenant, afin qu’il puisse résoudre le problème d’AssignedUnit.
        'effectuer les tâches spécifiques


        'créer l’objet FolderInfos, 
        ' o Inclure dans la propriété SourceFolder le chemin d’accès du dossier « ... » (disponible dans le dossier CD-Rom de l’objet Paths).
        ' o Inclure dans la propriété DestinationFolder le chemin d’accès du dossier « ... » (disponible dans le dossier Bib de l’objet Paths).

        oFolderInfos = New FolderInfos()
        oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
        ' Paths(Resources) is also the folder that PreTest searches and TestComplete cleans,
        ' so all three must name the same location.
        oFolderInfos.DestinationFolder = Me.Paths(Resources)

        ' Copier le fichier « ... » dans le dossier « ... ».
        oFileInfos = New FileInfos(CType(Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), _
               CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
        oFolderInfos.FileInfosList.Add(oFileInfos)

        Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

        'Active l'application
        My.Component.ApplicationManager.Application.Activate()

        ' Ouvrir le fichier « ... » dans PowerPoint.

        ppPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine( _
                                oFolderInfos.DestinationFolder, CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))), _
                                Microsoft.Office.Core.MsoTriState.msoFalse, _
                                Microsoft.Office.Core.MsoTriState.msoFalse, _
                                Microsoft.Office.Core.MsoTriState.msoTrue)

        ' Maximiser la présentation.
        If Not ppPresentation Is Nothing Then
            ' This assumes that ActiveWindow is the window the Open call just created.
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = _
                Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

        End If

        'sauvegarde des parametres de la presentation
        My.Component.Init.SaveParamPresentation(pioUserParameters)

        'effectuer les tâches finales de la phase Init
        'ici inclure le message dans l'objet Taskbar
        My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)


    Catch ex As WindowsApplicationException
        'Si l'exception est levee par une autre classe, l'intercepter
        Throw
    Catch ex As Exception
        'Toute erreur est memorisee dans la variable ex de type Exception
        Dim oWinEx As New WindowsApplicationException( _
           "Une erreur est survenue durant la phase d'initialisation " & _
           "de la classe : " & Me.GetType.ToString, ex)
        oWinEx.ErrorNumber = enuExceptionNumber.AU2x1306_Init_Error
        Trace.TraceError("Error : " & oWinEx.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Throw oWinEx
    Finally
        ' Setting these locals to Nothing does not close the presentation. It stays open for
        ' the learner.
        oFolderInfos = Nothing
        oFileInfos = Nothing
        oSecondFolderInfos = Nothing
        ppPresentation = Nothing
    End Try

    'Signaler, par un log, 
    'la sortie du programmeur dans la fonction Init().
    TraceHelp.FinTrace(Me.GetType.ToString, "Init")

    Return MyBase.Init
End Function

Public Overrides Function InitComplete() As ReadyState
    'Signalons automatiquement, par un log, 
    'l’entrée du programmeur dans la fonction InitComplete().
    TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
    Try
        'La méthode InitComplete de la classe prépare le 
        'poste informatique de l’apprenant, afin qu’il puisse résoudre le problème de l’AssignedUnit.
        ' vérifier que le fichier est toujours ouvert
        'N'executer les traitements si la presentation n'est pas ouverte
        If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

            'effectuer les tâches spécifiques
            ' - réaliser les différentes opérations nécessaires
            ' à la resolution du problème d'AssignedUnit qui doivent être 
            ' réalisées avant que l'assigned unit ne soit affichée à 
            ' l'apprenant

            'Rendre la diapositive 1 active dans la presentation
            Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation

            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(oPresentation)
            My.Component.InitComplete.ActiveSlide( _
                           Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, _
                           1, True)

            ' Shapes are tagged on slide 1, and Test later searches slide 1 for the
            ' Var_TagRectangle tag. The two slide numbers must stay the same.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            ' ExecuteMso("FileSave") saves the active presentation, so the tagging done above
            ' is written to the working copy.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

        End If

    Catch ex As WindowsApplicationException
        'Si l'exception est levee par une autre classe, l'intercepter
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Throw
    Catch ex As Exception
        'Toute erreur est memorisee dans la variable ex de type Exception
        Dim oWinEx As New WindowsApplicationException( _
           "Une erreur est survenue durant la phase d'initialisation " & _
           "de la classe : " & Me.GetType.ToString, ex)
        oWinEx.ErrorNumber = enuExceptionNumber.AU2x1306_InitComplete_Error
        Trace.TraceError("Error : " & oWinEx.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Throw oWinEx
    End Try
    'Signaler, par un log, la sortie du programmeur dans la fonction InitComplete().
    TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
    Return MyBase.InitComplete
End Function

Public Overrides Function PreTest() As ReadyState
    'Signalons automatiquement, par un log, l’entrée du programmeur dans la fonction PreTest().
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

    Dim Presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    Try

        'vérifier que l'application est active et 
        'vérifier que le nombre de présentations est conforme
        Dim ppReadyState As ReadyState

        ' Each check returns its non-Ok state at once. Every later check can therefore
        ' assume the earlier ones passed.
        ppReadyState = My.Component.PreTest.CommonTasks(Resources)
        If ppReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ppReadyState
        End If

        My.Component.ApplicationManager.Activate()

        'vérifier que le fichier est toujours ouvert
        ppReadyState = My.Component.PreTest.GetPresentation(Resources, Presentation, System.IO.Path.GetFullPath(System.IO.Path.Combine( _
            Paths(Resources), CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
        If ppReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ppReadyState
        End If

        'vérifier que la présentation est active
        ppReadyState = My.Component.PreTest.IsPresentationActive(Resources, Presentation)
        If ppReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ppReadyState
        End If


        ppReadyState = My.Component.PreTest.TagOk(Resources, Presentation)
        If ppReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ppReadyState
        End If

        ' The number 4 is passed to SlidesOk as it stands.
        ppReadyState = My.Component.PreTest.SlidesOk(Resources, Presentation, 4)
        If ppReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return ppReadyState
        End If

    Catch ex As WindowsApplicationException
        'Si l'exception est levee par une autre classe, l'intercepter
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Throw
    Catch ex As Exception
        'Toute erreur est memorisee dans la variable ex de type Exception
        Dim oWinEx As New WindowsApplicationException( _
           "Une erreur est survenue durant la phase de pré-test " & _
           "de la classe : " & Me.GetType.ToString, ex)
        oWinEx.ErrorNumber = enuExceptionNumber.AU2x1306_PreTest_Error
        Trace.TraceError("Error : " & oWinEx.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Throw oWinEx
    Finally
        Presentation = Nothing
    End Try
    'Signaler, par un log, la sortie du programmeur dans la fonction PreTest().
    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

    Return MyBase.PreTest
End Function

Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
    Dim pdblSide As Double
    Dim pintIndex As Integer
    Dim poCommon As Tools.Common
    Dim Presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    Dim oTagOK As Tools.Tag.ShapeState
    Dim oTag As New Tools.Tag
    poCommon = New Tools.Common

    'Signalons automatiquement, par un log, l’entrée du programmeur dans la fonction Test().
    TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

    ' result is replaced before any check, so each early return sets Score and Message on a
    ' fresh object.
    result = New Client.Plugin.Interfaces.AssignedUnit.Result()
    ' This line sits outside the Try block. An exception here is not wrapped with
    ' AU2x1306_Test_Error.
    Presentation = My.Component.ApplicationManager.Application.ActivePresentation

    Try

        ' Only slide 1 is searched for the shape tagged with Var_TagRectangle.
        oTagOK = oTag.CheckPresentationShape(Presentation, _
                                             1, _
             CType(Resources, V1.ResourceManager).GetStringValue("Var_TagRectangle"), _
                                             True)

        ' The order matters here. ShapeIndex is read only after both the LessShape check and
        ' the ShapeLevel check have passed.
        If oTagOK.LessShape Then
            result.Score = 0
            result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End If

        ' Any ShapeLevel above zero scores 0. Only level 0 goes on to the size checks.
        If oTagOK.ShapeLevel > 0 Then
            result.Score = 0
            result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_Z")
            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_Z")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End If

        ' Both resource values are compared with Width and Height, which PowerPoint gives in
        ' points. Each resource must hold the side in points, written with no more than three
        ' decimals.
        If RegionInfo.CurrentRegion.IsMetric Then
            pdblSide = Convert.ToDouble(poCommon.convertDecimalSeparator(CType(Resources, V1.ResourceManager).GetStringValue("Var_SideRectangle")))

        Else
            pdblSide = Convert.ToDouble(poCommon.convertDecimalSeparator(CType(Resources, V1.ResourceManager).GetStringValue("Var_1SideRectangle")))

        End If
        pintIndex = oTagOK.ShapeIndex

        ' The width is rounded to three decimals and then compared exactly. For example,
        ' 56.6929 becomes 56.693 and matches only a value of 56.693. A resource with a
        ' non-zero fourth decimal can never match.
        If Not Math.Round(Presentation.Slides(1).Shapes(pintIndex).Width, 3) = pdblSide Then
            result.Score = 0
            result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_B")
            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End If

        ' Height is checked only after width passes. A shape that is wrong on both sides
        ' reports only Html_Response_B.
        If Not Math.Round(Presentation.Slides(1).Shapes(pintIndex).Height, 3) = pdblSide Then
            result.Score = 0
            result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_C")
            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End If

        'si on arrive jusqu'ici, c'est que la reponse est bonne
        result.Score = 100
        ' Every exit from Test returns Ok. The outcome is carried in result.Score, 0 or
        ' 100, not in the ReadyState.
        result.Message = Resources.HtmlWellDone

    Catch ex As WindowsApplicationException
        'Si l'exception est levee par une autre classe, l'intercepter
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Throw
    Catch ex As Exception
        'Toute erreur est memorisee dans la variable ex de type Exception
        Dim oWinEx As New WindowsApplicationException( _
           "Une erreur est survenue durant la phase du test " & _
           "de la classe : " & Me.GetType.ToString, ex)
        oWinEx.ErrorNumber = enuExceptionNumber.AU2x1306_Test_Error
        Trace.TraceError("Error : " & oWinEx.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Throw oWinEx
    Finally
        Presentation = Nothing
        oTag = Nothing
        poCommon = Nothing
        oTagOK = Nothing
    End Try

    'Signaler, par un log, la sortie du programmeur dans la fonction Test().
    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
    Return New ReadyState(ReadyState.EnuReadyState.Ok)
End Function

Public Overrides Function TestComplete() As ReadyState
    'Signalons automatiquement, par un log, l’entrée du programmeur dans la fonction TestComplete().
    TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
    Try
        'se charger de quitter PowerPoint et de vider la 
        'totalité du dossier « ... »
        Dim ppReadyState As ReadyState

        ppReadyState = My.Component.TestComplete.CommonTasks(Resources)
        If ppReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

            ' Only None closes the files in both folders before returning. Any other
            ' non-Ok state returns without closing them. When that close succeeds, the
            ' None state itself is returned.
            If ppReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                Dim ppCloseReadyState As ReadyState
                ppCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), _
                                                                             Paths.FullTemplatePath(Resources), _
                                                                             Resources)

                If ppCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    'on sort de la fonction
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return ppCloseReadyState
                End If
            End If

            'on sort de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return ppReadyState
        End If

        'restauration des paramètres de la presentation
        My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

        ' The result of this call is not checked. CloseOtherFiles below is the next step that
        ' can stop the method.
        My.Component.TestComplete.CloseWorkingFile(Resources, 1)

        'effectuer les tâches finales de la phase TestComplete comme par exemple :
        'tâches communes
        ppReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
        If ppReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return ppReadyState
        End If

        'restauration des parametres de l'application
        My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

        ' This is the same folder cleanup as the ForceEnd path above. It runs here only once
        ' the normal close steps have passed.
        ppReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), _
                                                                         Paths.FullTemplatePath(Resources), _
                                                                         Resources)
        If ppReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            'on sort de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return ppReadyState
        End If

        'cette sub verifie que la presentation n'est pas la seule
        'ouverte. si c'est le cas, elle enverra un QuitReadyState.
        'Ceci est necessaire car powerpoint est invisible dans
        'certaines assigned unit et qu'il n'est pas possible 
        'd'interagir avec lui pour le fermer manuellement.
        My.Component.TestComplete.QuitAppForHiddenPresentation()

    Catch ex As WindowsApplicationException
        'Si l'exception est levée par une autre classe, l'intercepter
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Throw
    Catch ex As Exception
        'Toute erreur est memorisee dans la variable ex de type Exception
        Dim oWinEx As New WindowsApplicationException( _
           "Une erreur est survenue durant la phase du testcomplete " & _
           "de la classe : " & Me.GetType.ToString, ex)
        oWinEx.ErrorNumber = enuExceptionNumber.AU2x1306_TestComplete_Error
        Trace.TraceError("Error : " & oWinEx.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Throw oWinEx
    End Try
    'Signaler, par un log, la sortie du programmeur dans la fonction TestComplete().
    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

    Return MyBase.TestComplete
End Function

#End Region


End Class
