Option Explicit On
Option Strict On

Imports w = Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports myAssignedUnitHelp = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports MDP = Jalralor.Editions.Mediaplus
Imports BaseReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState


''' <summary>
''' Grades one exercise through the base manager's phases: PreInit, Init, InitComplete, PreTest,
''' Test and TestComplete. Each phase wraps unexpected errors with its own error number and
''' returns the base class result once its own steps succeed.
''' </summary>
Friend Class AU3x4506
    Inherits MDP.Client.Plugin.Base.V1.AssignedUnit.Manager


#Region "Declaration des variables"
    ''' <summary>
    ''' Set only in PreInit. Init, PreTest and TestComplete read it, so PreInit must run first
    ''' or they receive Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters


    ' Code Erreur propre au point
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The number set on the wrapping exception shows which phase or check failed.
        ''' Exceptions that are already WindowsApplicationException keep their own number.
        ''' </summary>
        AU3x4506_PreInit_Error = 2021628    'Erreur pendant la phase d'initialisation de la classe
        AU3x4506_Init_Error = 2021629    'Erreur pendant la phase d'initialisation de la classe
        AU3x4506_InitComplete_Error = 2021630    'Erreur pendant la phase d'initialisation de la classe
        AU3x4506_PreTest_Error = 2021631    'Erreur pendant la phase de pretest de la classe
        AU3x4506_Test_Error = 2021632    'Erreur pendant la phase de test de la classe
        AU3x4506_TestComplete_Error = 2021633    'Erreur pendant la phase de testComplete de la classe
        AU3x4506_BottomBorder_Error = 2021634    'Erreur pendant la vérification de la fonction
        AU3x4506_TopBorder_Error = 2021635    'Erreur pendant la vérification de la fonction
        AU3x4506_ColorsOK_Error = 2021636    'Erreur pendant la vérification de la fonction
    End Enum


#End Region


#Region "Interface IAssignedUnitCommunication - Default implementation"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "Propriétés"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialise ou récupère la variable Paths
    ''' </summary>
    ''' <value>Value contient le chemin à spécifier</value>
    ''' <remarks>
    ''' PRECONDITIONS : Aucunes
    ''' POSTCONDITIONS : Aucunes
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base property. Code that reaches Paths through a base-typed
            ' reference gets the base member, but both read and write the same pioPaths field.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Fonctions"

#Region "Fonction(s) interne(s) à la classe déclarée(s) en PRIVATE"


#End Region

#Region "Fonction(s) publique(s) spécifique(s) à la classe"

#End Region

#End Region

#Region "Fonction(s) surchargée(s)"

#Region "Fonctions Interface"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Pré-initialisation du point a exécuter.
    ''' Cette phase lance l'éxécution de l'ensemble des tâches nécessaires à la pré-initialisation de la mise en place du point.
    ''' </summary>
    ''' 
    ''' <remarks>
    ''' PRECONDITIONS : notamment l'initialisation de la variable pioPaths
    ''' POSTCONDITIONS : Execute les traitements associés à la création d'une nouvelle instance
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As myAssignedUnitHelp.ReadyState
        Dim oReadyState As myAssignedUnitHelp.ReadyState

        ' Every exit from a phase calls FinTrace to match this DebutTrace. Any new early
        ' Return needs its own FinTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' When the application is not installed, the non-Ok state is returned at once.
            ' Nothing is emptied or started and pioUserParameters stays unset.
            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If Not oReadyState.ReadyState = BaseReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' On vide le répertoire template avant de commencer le test
            Try
                ' Clears old template copies so that Init leaves only a fresh one. An
                ' IOException here is ignored and PreInit goes on.
                FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))
            Catch ex As System.IO.IOException
                'rien a faire EmptyTheFolder n'affiche pas de message d'erreur s'il n'éfface rien (par exemple s'il ne trouve rien à supprimer)
            End Try

            ' Démarrage de l'AP et fermeture de toutes ses instances ouvertes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Sauvegarde de la valeur du paramètre bMRUListLong
            ' Modification de la valeur bMRUListLong à vrai pour pouvoir contrôler 
            ' les fichiers ayant une longue liste de fichiers récemment utilisés
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch ex As WindowsApplicationException
            ' Exceptions already wrapped by the helpers are rethrown unchanged so their error
            ' number is not replaced.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other error is wrapped, and the original is kept as the inner exception.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4506_PreInit_Error

            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base class result is returned only after the local steps above have succeeded.
        Return MyBase.PreInit
    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialisation du point a exécuter.
    ''' Cette phase lance l'éxécution de l'ensemble des tâches nécessaires à l'initialisation de la mise en place du point.
    ''' </summary>
    ''' 
    ''' <remarks>
    ''' PRECONDITIONS : notamment l'initialisation de la variable pioPaths
    ''' POSTCONDITIONS : Execute les traitements associés à la création d'une nouvelle instance
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As myAssignedUnitHelp.ReadyState
        Dim oFileInfos As FileInfos
        Dim oFolderInfos, DossierInfosTemplate As FolderInfos
        Dim oDoc As w.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The working copy goes to the trainee's working folder. PreTest and TestComplete
            ' use this same FullPath.
            oFolderInfos.DestinationFolder = Paths(Me.Resources)

            ' File_DestinationName_1 also builds the path opened below and the path checked in
            ' PreTest. All three must name the same file.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Copie du fichier source dans le folder de travail
            FileSystem.FileCopy(oFolderInfos)

            ' On copie aussi la source dans le répertoire template pour pouvoir restaurer le fichier s'il est altéré
            DossierInfosTemplate = New FolderInfos
            DossierInfosTemplate.SourceFolder = Paths.SourceFilePath
            DossierInfosTemplate.DestinationFolder = Paths.FullTemplatePath(Me.Resources)
            ' A second copy of the source goes to the template folder, which PreInit emptied.
            ' It allows the exercise file to be restored if the trainee alters it.
            FileSystem.FileCopy(DossierInfosTemplate)

            ' Ouverture du document
            Dim docs As w.Documents = My.Component.ApplicationManager.Application.Documents
            ' Opens the copy in the working folder, never the source file, so the trainee's
            ' changes cannot reach the original.
            oDoc = docs.Open(FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oDoc.Activate()
            ' Maximisation de la fenêtre
            If Not oDoc Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = w.WdWindowState.wdWindowStateMaximize
            End If

            ' Modification des paramètres utilisateurs
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' Realisation des taches propres au point de généricité
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4506_Init_Error

            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            DossierInfosTemplate = Nothing
            oDoc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialisation complémentaire du point. En cas de probléme dans cette phase sonvent montrer du doigt un incompatibilité matériel ou relatif à l'application AP testée.
    ''' </summary>
    ''' 
    ''' <remarks>
    ''' PRECONDITIONS : notamment l'initialisation de la variable pioPaths
    ''' POSTCONDITIONS : Execute les traitements associés à la création d'une nouvelle instance
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As myAssignedUnitHelp.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' ActiveWindow and ActiveDocument need at least one open document. With none open,
            ' this phase does nothing.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = w.WdViewType.wdPrintView

                ' On sauvegarde le document pour que les modifications effectuées respectent les réglages
                ' de la barre d'outils Révision, comme par exemple le bon affichage ou non
                ' des barres de révision
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4506_InitComplete_Error

            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Pré-test des caractéristiques à controler lors du test principal
    ''' </summary>
    ''' 
    ''' <remarks>
    ''' PRECONDITIONS : notamment l'initialisation de la variable pioPaths
    ''' POSTCONDITIONS : Execute les traitements associés à la création d'une nouvelle instance
    ''' </remarks>
    ''' -----------------------------------------------------------------------------

    Public Overrides Function PreTest() As myAssignedUnitHelp.ReadyState
        Dim oDoc As w.Document = Nothing
        Dim oReadyState As myAssignedUnitHelp.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The checks run in this order, and the first non-Ok state is returned as is.
            ' Later checks are skipped.
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not oReadyState.ReadyState = BaseReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' On réactive l'application et le document
            My.Component.ApplicationManager.Activate()

            ' -----------------------------------------------------------------------
            ' Vérification du titre puis du corps du document = une seule commande
            ' Récuperation du document cible
            oReadyState = My.Component.PreTest.GetDocument(Me.Resources, oDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetDocument fills oDoc by reference. Every check after this one uses that
            ' document, so this check must stay ahead of them.
            If Not oReadyState.ReadyState = BaseReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' -----------------------------------------------------------------------
            ' Definition du  document actif
            oReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, oDoc)
            If Not oReadyState.ReadyState = BaseReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' -----------------------------------------------------------------------
            ' Vérifie le tableau
            oReadyState = My.Component.PreTest.isTableOk(Me.Resources, oDoc, 1, 1, 3, 3, 9)
            ' Test reads table 1, row 1 directly, and this check is the one that makes sure
            ' the document has a table.
            If Not oReadyState.ReadyState = BaseReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Contrôle s'il y a une numérotation ordre de la numérotation des paragraphes
            ' L'ordre de la numérotation est une commande de Tests Principaux.
            oReadyState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, oDoc, pioUserParameters)
            If Not oReadyState.ReadyState = BaseReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Contrôle du signet et de son emplacement
            Dim signets() As String = {"e01"}
            ' Each name listed here must exist as a bookmark in the exercise file.
            oReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, oDoc, signets)
            If Not oReadyState.ReadyState = BaseReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Contrôle du thème
            oReadyState = My.Component.PreTest.isOfficeTheme(Me.Resources, oDoc.DocumentTheme)
            If Not oReadyState.ReadyState = BaseReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4506_PreTest_Error

            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            oDoc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' test principal des caractéristiques retournées au client
    ''' </summary>
    ''' 
    ''' <remarks>
    ''' PRECONDITIONS : notamment l'initialisation de la variable pioPaths
    ''' POSTCONDITIONS : Execute les traitements associés à la création d'une nouvelle instance
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test( _
                                   ByRef result As MDP.Client.Plugin.Interfaces.AssignedUnit.Result _
                                   ) As myAssignedUnitHelp.ReadyState

        Dim oDoc As w.Document = Nothing
        Dim oRow As w.Row = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result is assigned before any check, so the caller never gets the previous
        ' run's result.
        result = New MDP.Client.Plugin.Interfaces.AssignedUnit.Result

        ' Test du mode de création 
        oDoc = My.Component.ApplicationManager.Application.ActiveDocument
        ' ActiveDocument is read before the Try. A failure there is not wrapped with
        ' AU3x4506_Test_Error.
        Try

            ' Only the first row of the first table is graded. Word collections start at 1.
            oRow = oDoc.Tables.Item(1).Rows(1)

            ' The order of the checks decides which message the trainee sees: bottom border
            ' first, then top border, then colours. The first failing check ends the test.
            If Not BottomBorder(oRow) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Ok means the test ran to completion. The trainee's result is carried by
                ' Score and Message, which is 0 here.
                Return New myAssignedUnitHelp.ReadyState(myAssignedUnitHelp.ReadyState.EnuReadyState.Ok)
            End If

            ' TopBorder returns True when any cell has a top border, so True here is a
            ' failure.
            If TopBorder(oRow) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New myAssignedUnitHelp.ReadyState(myAssignedUnitHelp.ReadyState.EnuReadyState.Ok)
            End If

            If Not ColorsOK(oRow) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New myAssignedUnitHelp.ReadyState(myAssignedUnitHelp.ReadyState.EnuReadyState.Ok)
            End If

            ' The score is all or nothing: 100 only when all three checks pass, otherwise 0.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4506_Test_Error

            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        Finally
            oDoc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New myAssignedUnitHelp.ReadyState(myAssignedUnitHelp.ReadyState.EnuReadyState.Ok)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Finalisation du point. 
    ''' Cette phase lance l'éxécution de l'ensemble des tâches nécessaires à cloturer la mise en place du point ou fermer tout ou partie des applications.
    ''' Cette phase restore les paramètres de l'application AP ainsi que ceux du document de travail utilisés pendant le testcomplete.
    ''' </summary>
    ''' 
    ''' <remarks>
    ''' PRECONDITIONS : notamment l'initialisation de la variable pioPaths
    ''' POSTCONDITIONS : Execute les traitements associés à la création d'une nouvelle instance
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As myAssignedUnitHelp.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Fermeture des applications en commun
            Dim oReadyState As myAssignedUnitHelp.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' Any non-Ok state from CommonTasks skips restoring the user parameters.
            If Not oReadyState.ReadyState = BaseReadyState.Ok Then
                ' Only NoNeed still closes the files left in the working and template folders.
                ' The state returned is NoNeed, or the failing close result if that close
                ' fails.
                If oReadyState.ReadyState = BaseReadyState.None Then
                    Dim oCloseReadyState As myAssignedUnitHelp.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If Not oCloseReadyState.ReadyState = BaseReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Remise en état des paramètres utilisateur précédent le test 

            ' -------------------------------------------------------------------------------------
            ' Restauration de la valeur du paramètre bMRUListLong 
            ' -------------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            ' -------------------------------------------------------------------------------------

            ' -------------------------------------------------------------------------------------
            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' -------------------------------------------------------------------------------------

            ' -------------------------------------------------------------------------------------
            ' Fermeture des fichiers restants
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A non-Ok result here returns before RestoreParamApplication and before the final
            ' folder close.
            If Not oReadyState.ReadyState = BaseReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' -------------------------------------------------------------------------------------

            ' Restauration des paramètres d'application de l'AP
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Fermeture de tous les fichiers restants
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' Closing the files in both folders comes after the application parameters are
            ' restored. It is the last step before the base class result.
            If Not oReadyState.ReadyState = BaseReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4506_TestComplete_Error

            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#End Region

#Region "Fonctions personnelles"

    ''' <summary>
    ''' True only when every cell of the row has a bottom border that is not None and is exactly
    ''' 3 pt wide. A single cell that differs gives False.
    ''' </summary>
    Private Function BottomBorder(ByVal oRow As w.Row) As Boolean

        Dim indexColumn As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString, "BottomBorder")
        Try

            ' Vérify Bottom Border
            For indexColumn = 1 To oRow.Cells.Count
                ' A missing border is caught first. The width test below only applies to a
                ' border that exists.
                If oRow.Cells(indexColumn).Borders(w.WdBorderType.wdBorderBottom).LineStyle = w.WdLineStyle.wdLineStyleNone Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "BottomBorder", "False")
                    Return False
                End If
                ' The width must match exactly, so a thinner or a thicker border both fail.
                If Not oRow.Cells(indexColumn).Borders(w.WdBorderType.wdBorderBottom).LineWidth = w.WdLineWidth.wdLineWidth300pt Then
                    ' A 3 pt
                    TraceHelp.FinTrace(Me.GetType.ToString, "BottomBorder", "False")
                    Return False
                End If
            Next indexColumn
            TraceHelp.FinTrace(Me.GetType.ToString, "BottomBorder", "True")
            Return True

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "BottomBorder")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction BottomBorder du point : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4506_BottomBorder_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "BottomBorder")
            Throw oEx
        End Try
    End Function

    ''' <summary>
    ''' True as soon as any cell has a top border of any style. False only when no cell in the
    ''' row has one.
    ''' </summary>
    Private Function TopBorder(ByVal oRow As w.Row) As Boolean
        Dim indexColumn As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString, "TopBorder")
        Try
            ' Vérify Top Border
            For indexColumn = 1 To oRow.Cells.Count
                ' Only the line style is looked at here. Width and colour of a top border make
                ' no difference.
                If Not oRow.Cells(indexColumn).Borders(w.WdBorderType.wdBorderTop).LineStyle = w.WdLineStyle.wdLineStyleNone Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TopBorder", "True")
                    Return True
                End If
            Next indexColumn
            TraceHelp.FinTrace(Me.GetType.ToString, "TopBorder", "False")
            Return False

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TopBorder")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TopBorder du point : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4506_TopBorder_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TopBorder")
            Throw oEx
        End Try

    End Function

    ''' <summary>
    ''' True only when every cell has both the exact pattern foreground colour and the exact
    ''' pattern background colour. One cell that differs gives False.
    ''' </summary>
    Private Function ColorsOK(ByVal oRow As w.Row) As Boolean

        Dim indexColumn As Integer
        Const BlackColor As Integer = &HFF000000 '-16777216
        ' The colours are compared as raw integers, so a close but different shade fails.
        Const CyanColor As Integer = -704577537

        TraceHelp.DebutTrace(Me.GetType.ToString, "ColorsOK")
        Try
            ' Vérifie les couleurs de motif et de fond
            For indexColumn = 1 To oRow.Cells.Count
                ' Or does not short-circuit, so both Shading colours are read for every cell,
                ' even when the first one already fails.
                If Not CType(oRow.Cells(indexColumn).Shading.ForegroundPatternColor, Integer) = BlackColor Or Not CType(oRow.Cells(indexColumn).Shading.BackgroundPatternColor, Integer) = CyanColor Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ColorsOK", "False")
                    Return False
                End If
            Next indexColumn
            TraceHelp.FinTrace(Me.GetType.ToString, "ColorsOK", "True")
            Return True

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ColorsOK")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ColorsOK du point : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4506_ColorsOK_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ColorsOK")
            Throw oEx
        End Try
    End Function

#End Region

End Class
