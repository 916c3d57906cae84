Imports System.IO.Path

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel


'*************************************************************************************************************
'* Classe : AU4x4710
'*-----------------------------------------------------------------------------------------------------------
'* Description :  Composant(s) standard(s) à utiliser
'*-----------------------------------------------------------------------------------------------------------
'* Retour : -
'*************************************************************************************************************
Friend Class AU4x4710
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Variables de classe"
    ''' <summary>
    ''' Filled by PreInit and handed back in TestComplete to restore the user's settings. It stays
    ''' Nothing when PreInit returns early or fails before saving, and RestoreParamUser then
    ''' receives Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Propriétés de la classe"

    '*************************************************************************************************************
    '* Propriété : Guid
    '*-----------------------------------------------------------------------------------------------------------
    '* Description : -
    '*-----------------------------------------------------------------------------------------------------------
    '* Retour : -
    '*************************************************************************************************************
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            '<ScriptGuid.Begin>
            '<ScriptGuid.End>
        End Get
    End Property

    '*************************************************************************************************************
    '* Propriété : Paths
    '*-----------------------------------------------------------------------------------------------------------
    '* Description : -
    '*-----------------------------------------------------------------------------------------------------------
    '* Retour : -
    '*************************************************************************************************************
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base Paths only for calls made through this class type. Code
            ' holding a base-type reference still uses the base property. The backing field
            ' pioPaths is inherited.
            Return Me.pioPaths
        End Get
        Set(ByVal aoPaths As Component.Paths)
            Me.pioPaths = aoPaths
        End Set
    End Property
#End Region

#Region "Méthodes de la classe"

#Region "Etapes de construction de l'unité affectée (Plug-in) au scénario"

    '*************************************************************************************************************
    '* Méthode : PreInit
    '*-----------------------------------------------------------------------------------------------------------
    '* Description : Etape de construction de l'unité affectée
    '*                   => Etape de pré-initialisation
    '*-----------------------------------------------------------------------------------------------------------
    '* Retour : -
    '*************************************************************************************************************
    Public Overrides Function PreInit() As ReadyState

        ' Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            ' Etape de pré-initialisation
            Dim n_ReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ready state returns before CommonTasks and SaveParamUser, so pioUserParameters
            ' is not set on this path.
            If n_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

                Return n_ReadyState
            End If

            ' Tâches communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Sauvegarde des paramètres utilisateurs
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch eeExceptionHandled As WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

            ' A WindowsApplicationException is rethrown unchanged so the error number set deeper
            ' keeps its value. Only other exceptions are wrapped below with this stage's number.
            ' Every exit calls FinTrace once to pair with DebutTrace, and the same pattern holds
            ' in every stage method.
            Throw

        Catch eException As Exception
            Dim eeGenericException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, eException)

            ' Numéro de l'erreur
            eeGenericException.ErrorNumber = enuExceptionNumber.AU4x4710_PreInit_Error

            ' Trace
            System.Diagnostics.Trace.TraceError("Error : " & eeGenericException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

            Throw eeGenericException
        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' Retour : Unité affectée prête !
        Return MyBase.PreInit
    End Function

    '*************************************************************************************************************
    '* Méthode : Init
    '*-----------------------------------------------------------------------------------------------------------
    '* Description : Etape de construction de l'unité affectée
    '*                   => Etape d'initialisation
    '*-----------------------------------------------------------------------------------------------------------
    '* Retour : -
    '*************************************************************************************************************
    Public Overrides Function Init() As ReadyState

        ' Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim n_wbClasseur As Workbook = Nothing
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos

        Try
            ' ***
            ' Début bloc code à modifier
            ' ***
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.Item(Resources)

            'Copy fichier test
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Only one file pair is listed, so FileCopy copies that single file.
            ' File_DestinationName_1 is read again to open the copy below and to locate it in
            ' PreTest, so all uses must name the same file.
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Ouvre le classeur
            n_wbClasseur = My.Component.ApplicationManager.Application.Workbooks.Open(GetFullPath(Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activation makes this workbook the ActiveWorkbook, which InitComplete saves and Test
            ' grades. It also gives ActiveWindow below its target.
            n_wbClasseur.Activate()

            ' Cacher les infobulles
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator

            ' Maximmisation de la fenêtre s'il y a un classeur
            If Not n_wbClasseur Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' ***
            ' Fin bloc code à modifier
            ' ***

            ' ***
            ' Tâches de finalisation du Init
            ' ***
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, GetFullPath(Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch eeExceptionHandled As WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            Throw

        Catch eException As Exception
            Dim eeGenericException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, eException)

            ' Numéro de l'erreur
            eeGenericException.ErrorNumber = enuExceptionNumber.AU4x4710_Init_Error

            ' Trace
            System.Diagnostics.Trace.TraceError("Error : " & eeGenericException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            Throw eeGenericException
        Finally
            ' Clearing these references does not close the workbook. It stays open in the
            ' application for the user to work in.
            n_wbClasseur = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        ' Retour : Unité affectée prête !
        Return MyBase.Init
    End Function

    '*************************************************************************************************************
    '* Méthode : PostInit
    '*-----------------------------------------------------------------------------------------------------------
    '* Description : Etape de construction de l'unité affectée
    '*                   => Etape d'initialisation complète
    '*-----------------------------------------------------------------------------------------------------------
    '* Retour : -
    '*************************************************************************************************************
    Public Overrides Function InitComplete() As ReadyState

        ' Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
            ' ***
            ' Début bloc code à modifier
            ' ***

            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' ActiveWorkbook is Nothing when no workbook is open, hence the Count guard. The
                ' workbook saved is whichever one is active, chosen by activation rather than by
                ' path.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
            ' ***
            ' Fin bloc code à modifier
            ' ***

        Catch eeExceptionHandled As WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

            Throw

        Catch eException As Exception
            Dim eeGenericException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, eException)

            ' Numéro de l'erreur
            eeGenericException.ErrorNumber = enuExceptionNumber.AU4x4710_InitComplete_Error

            ' Trace
            System.Diagnostics.Trace.TraceError("Error : " & eeGenericException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

            Throw eeGenericException
        End Try


        ' Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        ' Retour : Unité affectée prête !
        Return MyBase.InitComplete
    End Function

#End Region

#Region "Etapes de test de l'unité affectée"

    '*************************************************************************************************************
    '* Méthode : PreTest
    '*-----------------------------------------------------------------------------------------------------------
    '* Description : Etape de test de l'unité affectée
    '*                   => Etape de pré-test
    '*-----------------------------------------------------------------------------------------------------------
    '* Retour : -
    '*************************************************************************************************************
    Public Overrides Function PreTest() As ReadyState

        ' Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Dim nwbClasseur As Workbook = Nothing

        Try
            ' ***
            ' Etape de pré-test ***
            ' ***

            ' Tâches communes
            Dim n_ReadyState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each check returns its first non-Ready state at once, so later checks assume the
            ' earlier ones passed. Keep their order.
            If n_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return n_ReadyState
            End If

            ' Focus sur l'application applicative
            My.Component.ApplicationManager.Activate()

            ' Focus sur le workbook du scénario
            n_ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If n_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return n_ReadyState
            End If

            ' Récupération du workbook
            n_ReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, nwbClasseur, GetFullPath(Combine(Me.Paths.Item(Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path built above must match the one Init opened, with the same destination
            ' folder from Paths.Item(Resources) and the same File_DestinationName_1. The checks
            ' below read nwbClasseur, so they must stay after this call.
            If n_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return n_ReadyState
            End If

            ' Takes the file name alone, not the full path used for GetWorkBook.
            n_ReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If n_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return n_ReadyState
            End If

            ' Le classeur du scénario doit être actif
            n_ReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, nwbClasseur)
            If n_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return n_ReadyState
            End If

            ' Vérification du nombre de feuille
            n_ReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, nwbClasseur)
            If n_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return n_ReadyState
            End If

            ' Vérification du nom des feuilles
            n_ReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, nwbClasseur, 0)
            If n_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return n_ReadyState
            End If

            ' Plage de cellules autorisées
            Dim avRange(,) As Object = New Object(,) {{1, "A7"}, {1, "C9"}}
            ' Each row pairs a sheet index with a cell address. A7 and C9 are the cells Test reads
            ' from Sheets(1), so changing an address here needs the same change in Test.
            n_ReadyState = My.Component.PreTest.IsValidCell(Me.Resources, nwbClasseur, avRange)
            If n_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return n_ReadyState
            End If

            ' Affichage du commentaire
            n_ReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, nwbClasseur, 1, "L20")
            If n_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return n_ReadyState
            End If


        Catch eeExceptionHandled As WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

            Throw

        Catch eException As Exception
            Dim eeGenericException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, eException)

            ' Numéro de l'erreur
            eeGenericException.ErrorNumber = enuExceptionNumber.AU4x4710_PreTest_Error

            ' Trace
            System.Diagnostics.Trace.TraceError("Error : " & eeGenericException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

            Throw eeGenericException
        Finally
            ' Relâche la mémoire des variables
            nwbClasseur = Nothing
        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        ' Retour : Unité affectée prête !
        Return MyBase.PreTest
    End Function

    '*************************************************************************************************************
    '* Méthode : Test
    '*-----------------------------------------------------------------------------------------------------------
    '* Description : Etape de test de l'unité affectée
    '*                   => Etape de test 
    '*-----------------------------------------------------------------------------------------------------------
    '* Retour : -
    '*************************************************************************************************************
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        ' Test grades whichever workbook is active and its first sheet, not the file PreTest found
        ' by path. It relies on PreTest having checked that the scenario workbook is active. These
        ' lookups run before the Try, so a failure there, such as no active workbook, is neither
        ' traced nor wrapped as AU4x4710_Test_Error.
        Dim nwbClasseur As Workbook = Nothing
        'Déclaration de la feuille de travail
        Dim nwsSheet As Worksheet = Nothing
        'Déclaration des plages de cellules
        Dim nrg1 As Range = Nothing
        Dim nrg2 As Range = Nothing

        'Instanciation de l'objet Result
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        'Initialisation de la variable classeur
        nwbClasseur = My.Component.ApplicationManager.Application.ActiveWorkbook
        'Initialisation de la feuille de travail
        nwsSheet = nwbClasseur.Sheets(1)

        ' Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        ' Full marks need every test below to pass. A7 must pass isCorrect, start with
        ' Var_AbsCondition and equal Var_FunctionWithAbs. C9 must hold an array with a formula
        ' whose window matches Var_FirstCondition and which ends with Var_SecondCondition. The
        ' first failed test sets score 0 and its message, then returns.
        Try
            ' ***
            ' Début bloc code à modifier
            ' ***

            'Initialisation de la plage A7
            nrg1 = nwsSheet.Range("A7")

            'Si la cellule ne contient pas de formule
            If isCorrect(nrg1) = False Then
                'Le score de la réponse égale 0
                result.Score = 0

                'Précise le message associé à la réponse
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")

                ' Ready means the test ran. A wrong answer is reported only through result.Score
                ' and result.Message, and every branch returns Ready with a score of 0 or 100.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                'Sinon Si la formule contient $
                If nrg1.Formula.ToString.StartsWith(Me.Resources.GetStringValue("Var_AbsCondition")) Then
                    'Si la formule est différente de la formule attendue
                    If nrg1.Formula.ToString <> Me.Resources.GetStringValue("Var_FunctionWithAbs") Then
                        'Le score de la réponse égale 0
                        result.Score = 0

                        'Précise le message associé à la réponse
                        result.Message = Me.Resources.GetStringValue("Html_Response_D")

                        ' Trace
                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")

                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                Else
                    'Sinon Si la formule est différente de la formule attendue
                    If nrg1.Formula.ToString <> Me.Resources.GetStringValue("Var_FunctionWithNoAbs") Then
                        'Le score de la réponse égale 0
                        result.Score = 0

                        'Précise le message associé à la réponse
                        result.Message = Me.Resources.GetStringValue("Html_Response_D")

                        ' Trace
                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")

                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                End If

                'Si la formule ne contient pas $
                If Not nrg1.Formula.ToString.StartsWith(Me.Resources.GetStringValue("Var_AbsCondition")) Then
                    'Le score de la réponse égale 0
                    result.Score = 0

                    'Précise le message associé à la réponse
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")

                    ' Trace
                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")

                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                'Initialisation de la plage C9
                nrg2 = nwsSheet.Range("C9")

                'Si C9 n'est pas une plage matricielle
                If Convert.ToBoolean(nrg2.HasArray) = False Then
                    'Le score de la réponse égale 0
                    result.Score = 0

                    'Précise le message associé à la réponse
                    result.Message = Me.Resources.GetStringValue("Html_Response_E")

                    ' Trace
                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")

                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                Else
                    'Si C9 ne contient pas de formule matricielle
                    If Convert.ToBoolean(nrg2.HasFormula) = False Then
                        'Le score de la réponse égale 0
                        result.Score = 0

                        'Précise le message associé à la réponse
                        result.Message = Me.Resources.GetStringValue("Html_Response_F")

                        ' Trace
                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")

                        ' Compares a window of the array formula with Var_FirstCondition. The
                        ' window starts one character before the end of Var_ArrayFunction and is
                        ' as long as Var_FirstCondition. If Var_ArrayFunction has 5 characters and
                        ' Var_FirstCondition 3, Mid reads characters 5 to 7 (4 to 6 counted from 0).
                        ' A shorter formula gives a shorter window, which does not match, so it
                        ' scores 0 with Html_Response_F.
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    ElseIf Mid(nrg2.Formula.ToString, Me.Resources.GetStringValue("Var_ArrayFunction").Length, Me.Resources.GetStringValue("Var_FirstCondition").Length) <> Me.Resources.GetStringValue("Var_FirstCondition") Then
                        'Le score de la réponse égale 0
                        result.Score = 0

                        'Précise le message associé à la réponse
                        result.Message = Me.Resources.GetStringValue("Html_Response_F")

                        ' Trace
                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")

                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    Else
                        'Si la formule matricielle ne se termine pas par la seconde condition attendue
                        If Not nrg2.Formula.ToString.EndsWith(Me.Resources.GetStringValue("Var_SecondCondition")) Then
                            'Le score de la réponse égale 0
                            result.Score = 0

                            'Précise le message associé à la réponse
                            result.Message = Me.Resources.GetStringValue("Html_Response_G")

                            ' Trace
                            TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_G")

                            Return New ReadyState(ReadyState.EnuReadyState.Ok)
                        End If
                    End If
                End If
            End If

            'Le score de la réponse égale 100
            result.Score = 100

            'Précise le message associé à la réponse
            result.Message = Resources.HtmlWellDone

            ' ***
            ' Fin bloc code à modifier
            ' ***

        Catch eeExceptionHandled As WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")

            Throw

        Catch eException As Exception
            Dim eeGenericException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, eException)

            ' Numéro de l'erreur
            eeGenericException.ErrorNumber = enuExceptionNumber.AU4x4710_Test_Error

            ' Trace
            System.Diagnostics.Trace.TraceError("Error : " & eeGenericException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")

            Throw eeGenericException
        Finally
            ' Relâche la mémoire des variables
            nwbClasseur = Nothing
            ' Setting these to Nothing only drops the managed references. The COM objects behind
            ' them are released when the runtime collects their wrappers.
            nwsSheet = Nothing
            nrg1 = Nothing
            nrg2 = Nothing
        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")

        ' Retour : Etat de prêt ("Unité prête !" ou "Incident technique !" => voir propriétés de la classe ReadyState)
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    '*************************************************************************************************************
    '* Méthode : PostTest
    '*-----------------------------------------------------------------------------------------------------------
    '* Description : Etape de test de l'unité affectée
    '*                   => Etape de post-test
    '*-----------------------------------------------------------------------------------------------------------
    '* Retour : -
    '*************************************************************************************************************
    Public Overrides Function TestComplete() As ReadyState

        ' Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            ' ***
            ' Etape de post-test
            ' ***

            Dim n_ReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If n_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Others is the one non-Ready state that triggers closing the files in the
                ' exercise and template folders before returning. If that close fails, its own
                ' state is returned in place of the original one.
                If n_ReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    'Ferme tous les classeur dans les références
                    Dim n_ReadyStateInner As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
                    If n_ReadyStateInner.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        ' Trace
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

                        Return n_ReadyStateInner
                    End If
                End If
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

                Return n_ReadyState
            End If

            ' IsInEditMode
            n_ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If n_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

                Return n_ReadyState
            End If

            'Ferme le classeur principal sans sauvegarde
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Ferme tous les classeur dans les références
            n_ReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If n_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

                Return n_ReadyState
            End If

            ' Restauration des paramètres utilisateurs (avant l'initialisation) 
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            'Ferme tous les classeur dans les références
            n_ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
            ' The order here is: close the working file, close other files, restore user settings,
            ' then sweep the exercise and template folders. Nothing above checks whether
            ' CloseWorkingFile succeeded, so execution continues unless it throws.
            If n_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

                Return n_ReadyState
            End If

        Catch eeExceptionHandled As WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            Throw

        Catch eException As Exception
            Dim eeGenericException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, eException)

            ' Numéro de l'erreur
            eeGenericException.ErrorNumber = enuExceptionNumber.AU4x4710_TestComplete_Error

            ' Trace
            System.Diagnostics.Trace.TraceError("Error : " & eeGenericException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            Throw eeGenericException
        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        ' Retour : Unité affectée prête !
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Méthodes privées"

    '*************************************************************************************************************
    '* Méthode : isCorrect
    '*-----------------------------------------------------------------------------------------------------------
    '* Description : Vérifie si la cellule contient une formule
    '*-----------------------------------------------------------------------------------------------------------
    '* Retour : Boolean
    '*************************************************************************************************************
    Private Function isCorrect(ByVal oCell As Range) As Boolean
        'Instanciation de l'objet Common
        Dim ocommon As New Tools.Common

        ' Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "isCorrect")

        ' HasFormula is typed Object in the interop. For the single cell passed here it holds a
        ' Boolean, which Convert.ToBoolean unwraps. The checks run in order, and the first match
        ' returns False.
        Try
            ' Si la méthode "HasFormula" sur la plage de cellule "oCell" retourne false
            If Convert.ToBoolean(oCell.HasFormula) = False Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "isCorrect", "False")

                Return False
            ElseIf oCell.Formula.ToString = "" Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "isCorrect", "False")

                Return False
            ElseIf oCell.Value() Is Nothing Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "isCorrect", "False")

                Return False
            ElseIf ocommon.isErrorFormula(oCell, Me.Resources) Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "isCorrect", "False")

                Return False
            End If

        Catch eeExceptionHandled As WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "isCorrect")

            Throw

        Catch eException As Exception
            Dim eeGenericException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isCorrect du point : " & Me.GetType.ToString, eException)

            ' Numéro de l'erreur
            eeGenericException.ErrorNumber = enuExceptionNumber.AU4x4710_isCorrect_Error

            ' Trace
            System.Diagnostics.Trace.TraceError("Error : " & eeGenericException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "isCorrect")

            Throw eeGenericException
        Finally
            ocommon = Nothing
        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "isCorrect", "True")

        ' Reached only when none of the four checks above returned False.
        Return True
    End Function

#End Region

#End Region

#Region "Enumérations et constantes de la classe"

    '***************************************************************************
    '* Description : Enumération des numéros d'erreurs
    '***************************************************************************
    Friend Enum enuExceptionNumber

        ' Numéro des erreurs liées à la classe AU4x4710
        AU4x4710_PreInit_Error = 2005588
        ''' <summary>
        ''' One number per stage, consecutive from 2005588. Each stage's generic handler uses its
        ''' own number, so a logged number names the failing stage. Keep the values distinct.
        ''' </summary>
        AU4x4710_Init_Error = 2005589
        AU4x4710_InitComplete_Error = 2005590
        AU4x4710_PreTest_Error = 2005591
        AU4x4710_Test_Error = 2005592
        AU4x4710_TestComplete_Error = 2005593
        AU4x4710_isCorrect_Error = 2005594

    End Enum

#End Region

End Class
