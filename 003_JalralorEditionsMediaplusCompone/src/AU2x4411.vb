Option Strict On
Option Explicit On 

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' This is a graded exercise on slide 2 of a working copy of the source presentation. The phases
''' prepare the file, check for one table of 4 rows by 3 columns with set heights and widths, and
''' then restore settings and close files.
''' </summary>
Friend Class AU2x4411
	Inherits V1.AssignedUnit.Manager

#Region " Constructors "

	''' <summary>
	''' La propriété Guid retourne le Guid de la classe.
	''' </summary>
	''' <value>Guid de la commande</value>
	''' <returns>Le code Guid.</returns>
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Return System.Guid.Empty
		End Get
	End Property

#End Region

#Region " Private Enums "

	''' <summary>
	''' Définition des numéros d'erreur des exceptions.
	''' </summary>
	Friend Enum enuExceptionNumber
	    ''' <summary>
	    ''' There is one number per phase, used by the matching Catch; keep them distinct so that a
	    ''' logged error names its phase.
	    ''' </summary>
	    AU2x4411_PreInit_Error = 2031794
	    AU2x4411_Init_Error = 2031795
	    AU2x4411_InitComplete_Error = 2031796
	    AU2x4411_PreTest_Error = 2031797
	    AU2x4411_Test_Error = 2031798
	    AU2x4411_TestComplete_Error = 2031799
	End Enum
#End Region

#Region " Interface IAssignedUnit "

	''' <summary>
	''' La méthode PreInit est appelée à l'initialisation de l'assigned unit.
	''' </summary>
	''' <returns>Retourne un objet ReadyState.</returns>
	Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
	    TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
	    Try
	        'Code qui s'exécutera avant la sélection de l'unité sélectionnée
	        'Ajouter les actions à effectuer avant d'entrer
	        'dans le cadre de l'unité assignée

	        'Vérifier l'installation de l'application
	        Dim oResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
	        ' Each check returns its non-Ok result at once, so the template folder is emptied
	        ' only once the application is found installed, and the application settings are saved
	        ' only after the dialog check passes.
	        If Not oResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
	            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
	            Return oResult
	        End If

	        'Vider le répertoire de template
	        FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

	        'Vérification de la fermeture de la boite de dialogue
	        oResult = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
	        If Not oResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
	            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
	            Return oResult
	        End If

	        'Stopper l'appli
	        My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

	        'Configuration de l'application
	        pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

	    Catch oEx As WindowsApplicationException
	        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
	        ' A WindowsApplicationException is rethrown as is so that an inner error number
	        ' survives; any other exception is wrapped with this phase's number.
	        Throw
	    Catch oEx As Exception
	        Dim oExtEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oEx)
	        oExtEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4411_PreInit_Error)
	        Trace.TraceError("Error : " & oExtEx.ToString)
	        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
	        Throw oExtEx
	    End Try
	    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
	    ' On success this returns whatever the base PreInit returns, not a fixed Ok.
	    Return MyBase.PreInit()
	End Function

	''' <summary>
	''' La méthode Init est appelée à l'initialisation de l'assigned unit.
	''' </summary>
	''' <returns>Retourne un objet ReadyState.</returns>
	''' <remarks>Exemple, déplacer le fichier de travail dans le dossier utilisateur.</remarks>
	Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
	    Dim oFileInfos As FileInfos
	    Dim oInitFolderInfos As FolderInfos
	    Dim oFolderInfos As FolderInfos

	    Dim oPowerpointPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

	    TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
	    Try
	        'On copie les fichiers dans le dossier de travail
	        oInitFolderInfos = New FolderInfos
	        oInitFolderInfos.SourceFolder = Me.Paths.SourceFilePath
	        oInitFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

	        ' File_DestinationName_1 is also used to open the file below and to locate it in
	        ' PreTest, so all three must name the same file.
	        oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
	        oInitFolderInfos.FileInfosList.Add(oFileInfos)

	        FileSystem.FileCopy(oInitFolderInfos)

	        My.Component.ApplicationManager.Application.Activate()

	        'Ouverture du fichier de travail
	        oPowerpointPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oInitFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

	        ' Agrandir la fenêtre Powerpoint
	        If oPowerpointPresentation IsNot Nothing Then
	            ' ActiveWindow exists here because the working copy was opened editable, under its
	            ' own name and with a window; the FileSave in InitComplete then writes back to
	            ' that copy.
	            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
	        End If

	        ' pioUserParameters was filled by PreInit, so Init must run after it.
	        My.Component.Init.SaveParamPresentation(pioUserParameters)

	        My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)
	    Catch oEx As WindowsApplicationException
	        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
	        Throw
	    Catch oEx As Exception
	        Dim oExtEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
	        oExtEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4411_Init_Error)
	        Trace.TraceError("Error : " & oExtEx.ToString)
	        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
	        Throw oExtEx
	    Finally
	        oInitFolderInfos = Nothing
	        oFileInfos = Nothing
	        oFolderInfos = Nothing
	        oPowerpointPresentation = Nothing
	    End Try
	    TraceHelp.FinTrace(Me.GetType.ToString, "Init")
	    Return MyBase.Init()
	End Function

	''' <summary>
	''' La méthode InitComplete est appelée à la fin de l'initialisation de l'assigned unit.
	''' </summary>
	''' <returns>Retourne un objet ReadyState.</returns>
	Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
	    TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
	    Try
	        'Code à exécuter à la fin de l'initialisation de l'unité
	        'Paramétrer l'application comme souhaité par l'unité

	        ' Si une présentation est ouverte
	        If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
	            ' Nothing is tagged or saved when no presentation is open.
	            Dim oCurrentPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
	            ' Commandes communes
	            My.Component.InitComplete.CommonTasks(oCurrentPresentation)
	            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)
	            ' Slide 2 is shown and tagged here, and Test reads the same slide index and the
	            ' tag; changing the index in one place means changing it in both.
	            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)
	            ' Sauvegarder le tag
	            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
	        End If
	    Catch oEx As WindowsApplicationException
	        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
	        Throw
	    Catch oEx As Exception
	        Dim oExtEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
	        oExtEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4411_InitComplete_Error)
	        Trace.TraceError("Error : " & oExtEx.ToString)
	        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
	        Throw oExtEx
	    End Try
	    TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
	    Return MyBase.InitComplete()
	End Function

	''' <summary>
	''' La méthode PreTest est appelée avant l'exécution du Test.
	''' </summary>
	''' <returns>Retourne un objet ReadyState.</returns>
	Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

	    Dim oPowerpointPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

	    TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
	    Try
	        'Code qui s'exécutera avant d'entrer dans le test

	        Dim oResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
	        ' The checks run in this order and stop at the first non-Ok result, so SlidesOk
	        ' runs only on a presentation that passed the tag check.
	        If Not oResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
	            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
	            Return oResult
	        End If

	        ' Activer l'application
	        My.Component.ApplicationManager.Activate()

	        ' Ouvrir la présentation si elle est fermée
	        oResult = My.Component.PreTest.GetPresentation(Me.Resources, oPowerpointPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
	        If Not oResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
	            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
	            Return oResult
	        End If

	        ' Activer la présentation
	        oResult = My.Component.PreTest.IsPresentationActive(Me.Resources, oPowerpointPresentation)
	        If Not oResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
	            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
	            Return oResult
	        End If

	        ' Gestion des tags
	        oResult = My.Component.PreTest.TagOk(Me.Resources, oPowerpointPresentation)
	        If Not oResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
	            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
	            Return oResult
	        End If

	        ' Vérifier le nombre de diapositives
	        oResult = My.Component.PreTest.SlidesOk(Me.Resources, oPowerpointPresentation, 5)
	        ' The value 5 is passed to SlidesOk; Test later reads Slides(2) directly.
	        If Not oResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
	            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
	            Return oResult
	        End If

	    Catch oEx As WindowsApplicationException
	        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
	        Throw
	    Catch oEx As Exception
	        Dim oExtEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
	        oExtEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4411_PreTest_Error)
	        Trace.TraceError("Error : " & oExtEx.ToString)
	        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
	        Throw oExtEx
	    Finally
	        oPowerpointPresentation = Nothing
	    End Try
	    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
	    Return MyBase.PreTest()
	End Function

	''' <summary>
	''' La méthode Test est appelée pendant l'exécution du test.
	''' </summary>
	''' <param name="result">Objet Result.</param>
	''' <returns>Retourne un objet ReadyState.</returns>
	Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
	    Dim sngHeightStart As Single
	    Dim sngHeightEnd As Single
	    Dim sngWidthStart As Single
	    Dim sngWidthEnd As Single
	    Dim intNumberOfTables As Integer = 0
	    Dim oCommon As New Tools.Common
	    Dim oPowerpointPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
	    Dim oTag As New Tag
	    Dim oShapeState As New Tag.ShapeState
	    Dim oTable As Microsoft.Office.Interop.PowerPoint.Table = Nothing

	    TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

	    ' Initialiser le résultat à faux
	    result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

	    ' This is read before the Try, so an exception here leaves Test unwrapped, without the
	    ' Test_Error number and without the closing trace.
	    oPowerpointPresentation = My.Component.ApplicationManager.Application.ActivePresentation
	    Try
	        ' Tester le travail

	        ' Rechercher la hauteur demandée et la largeur demandée
	        If System.Globalization.RegionInfo.CurrentRegion.IsMetric = True Then
	            ' IsMetric of the current region decides whether the _Cm or the _Pouce resource
	            ' values are used, and all four targets come from the same set. Each string passes
	            ' through convertDecimalSeparator before CSng, which parses with the current
	            ' culture; a string that does not parse raises an exception that is wrapped as
	            ' Test_Error.
	            sngHeightStart = CSng(oCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_HeightStart_Cm")))
	            sngHeightEnd = CSng(oCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_HeightEnd_Cm")))
	            sngWidthStart = CSng(oCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_WidthStart_Cm")))
	            sngWidthEnd = CSng(oCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_WidthEnd_Cm")))

	        Else
	            sngHeightStart = CSng(oCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_HeightStart_Pouce")))
	            sngHeightEnd = CSng(oCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_HeightEnd_Pouce")))
	            sngWidthStart = CSng(oCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_WidthStart_Pouce")))
	            sngWidthEnd = CSng(oCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_WidthEnd_Pouce")))
	        End If
	        ' Compter le nombre de tableaux 
	        For intIndex As Integer = 1 To oPowerpointPresentation.Slides(2).Shapes.Count
	            ' Every shape on slide 2 that holds a table is counted; zero tables and two or
	            ' more tables both end with Html_Response_A.
	            If oPowerpointPresentation.Slides(2).Shapes(intIndex).HasTable = Microsoft.Office.Core.MsoTriState.msoTrue Then
	                intNumberOfTables += 1
	            End If
	        Next
	        ' Sortir s'il n'y a pas exactement un tableau
	        If intNumberOfTables <> 1 Then
	            ' A wrong answer is not an error state: Ok is still returned, and only Score
	            ' and Message carry the failure.
	            result.Score = 0
	            result.Message = Me.Resources.GetStringValue("Html_Response_A")
	            'Trace de sortie des erreurs
	            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
	            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	        End If

	        ' Rechercher le tableau tagué
	        oShapeState = oTag.CheckPresentationShape(oPowerpointPresentation, 2, Me.Resources.GetStringValue("Var_TagName"), True)
	        ' Besides there being exactly one table, a shape on slide 2 must carry the tag named
	        ' by Var_TagName; a missing tag gives the same message A as a wrong table count.
	        If Not oShapeState.ShapeFound Then
	            result.Score = 0
	            result.Message = Me.Resources.GetStringValue("Html_Response_A")
	            'Trace de sortie des erreurs
	            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
	            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	        Else
	            oTable = oPowerpointPresentation.Slides(2).Shapes(oShapeState.ShapeIndex).Table
	        End If

	        ' Test 1 -  le tableau doit être de 3 colonnes et de 4 lignes 
	        If oTable.Rows.Count <> 4 Or oTable.Columns.Count <> 3 Then
	            result.Score = 0
	            result.Message = Me.Resources.GetStringValue("Html_Response_B")
	            'Trace de sortie des erreurs
	            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
	            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	        End If

	        ' Test 2 -  les lignes 2 à 4 ont la hauteur demandée 
	        For intIndex As Integer = 2 To 4
	            ' Rows 2 to 4 are rounded to two decimals before the exact comparison with the
	            ' WidthEnd-style target, using .NET's default rounding to even on midpoints:
	            ' 1.2349 becomes 1.23 and 2.125 becomes 2.12.
	            If CType(Math.Round(oTable.Rows(intIndex).Height, 2), Single) <> sngHeightEnd Then
	                result.Score = 0
	                result.Message = Me.Resources.GetStringValue("Html_Response_C")
	                'Trace de sortie des erreurs
	                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
	                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	            End If
	        Next
	        ' La première ligne a la hauteur demandée 
	        If oTable.Rows(1).Height <> sngHeightStart Then
	            result.Score = 0
	            result.Message = Me.Resources.GetStringValue("Html_Response_D")
	            'Trace de sortie des erreurs
	            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
	            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	        End If

	        ' Test 3 -  les colonnes 2 et 3 ont la largeur demandée 
	        For intIndex As Integer = 2 To 3
	            ' Columns 2 and 3 use the same two-decimal rounding as rows 2 to 4 against the
	            ' WidthEnd value; column 1 is checked separately below.
	            If CType(Math.Round(oTable.Columns(intIndex).Width, 2), Single) <> sngWidthEnd Then
	                result.Score = 0
	                result.Message = Me.Resources.GetStringValue("Html_Response_E")
	                'Trace de sortie des erreurs
	                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
	                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	            End If
	        Next
	        ' La première colonne a la largeur demandée 
	        If oTable.Columns(1).Width <> sngWidthStart Then
	            result.Score = 0
	            result.Message = Me.Resources.GetStringValue("Html_Response_F")
	            'Trace de sortie des erreurs
	            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
	            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	        End If

	        ' Le travail est correct
	        result.Score = 100
	        ' This is reached only when all checks pass; the first failing check, in order A to F,
	        ' decides the message.
	        result.Message = Me.Resources.HtmlWellDone

	    Catch oEx As WindowsApplicationException
	        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
	        Throw
	    Catch oEx As Exception
	        Dim oExtEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oEx)
	        oExtEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4411_Test_Error)
	        Trace.TraceError("Error : " & oExtEx.ToString)
	        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
	        Throw oExtEx
	    Finally
	        oPowerpointPresentation = Nothing
	        oCommon = Nothing
	        oTag = Nothing
	        oTable = Nothing
	        oShapeState = Nothing
	    End Try
	    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
	    ' Early returns inside the Try skip this line but still run the Finally.
	    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' La méthode TestComplete est appelée à la fin de l'exécution du Test.
	''' </summary>
	''' <returns>Retourne un objet ReadyState.</returns>
	Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
	    TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
	    Try
	        'Code qui s'exécutera avant de sortir de l'unité assignée

	        Dim oResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
	        If Not oResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
	            ' With None, files in the working and template folders are closed
	            ' before the original result is returned; if that closing fails, its own result is
	            ' returned instead. Other non-Ok states return without closing anything.
	            If oResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
	                ' Il faut fermer tous les fichiers qui se trouvent dans les répertoires gérés par jalralor (qu'on est sur d'avoir créés)
	                Dim oCloseResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
	                If Not oCloseResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
	                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
	                    Return oCloseResult
	                End If
	            End If
	            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
	            Return oResult
	        End If

	        'Restauration de la sauvegarde du fichier de paramétrage
	        My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

	        ' Fermeture de la présentation et de l'application 
	        My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
	        ' Presentation settings are restored before the working file is closed, and
	        ' application settings only after the other files are closed.
	        oResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
	        If Not oResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
	            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
	            Return oResult
	        End If
	        My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

	        ' Suppression des fichiers inutiles
	        oResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
	        If Not oResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
	            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
	            Return oResult
	        End If


	        ' This runs only when every earlier step returned Ok.
	        My.Component.TestComplete.QuitAppForHiddenPresentation()

	    Catch oEx As WindowsApplicationException
	        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
	        Throw
	    Catch oEx As Exception
	        Dim oExtEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEx)
	        oExtEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4411_TestComplete_Error)
	        Trace.TraceError("Error : " & oExtEx.ToString)
	        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
	        Throw oExtEx
	    End Try
	    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
	    Return MyBase.TestComplete()
	End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' This is saved by PreInit, used by Init and restored in TestComplete; it stays Nothing if
    ''' PreInit returned early or failed before SaveParamApplication.
    ''' </summary>
    Private pioUserParameters As UserParameters

    Protected Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds an object that is not a
            ' Component.Paths.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
		Set(ByVal value As Component.Paths)
			Me.pioPaths = value
        End Set
    End Property


#End Region

End Class
