' Drives one Excel exercise through the plugin lifecycle that the base AssignedUnit manager calls
' in this order. PreInit checks the host and saves user settings, Init copies and opens the
' working workbook, and InitComplete removes two target custom lists and records the custom-list
' count. PreTest validates the workbook state, Test scores the user by which custom list now
' exists, and TestComplete removes added lists, closes files and restores the settings. State
' passes between phases through fields: the saved user parameters go from PreInit to TestComplete,
' and the custom-list baseline goes from InitComplete to TestComplete. Each phase brackets its
' work with TraceHelp calls, rethrows WindowsApplicationException unchanged, and wraps any other
' exception with its own error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports System.IO

Friend Class AU4x4502
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enumerations "

    'Suggestion : utiliser le préfixe de la classe dans la déclaration des id d'erreur .
    Friend Enum enuExceptionNumber As Integer

        ''' <summary>
        ''' One error number per lifecycle phase, running from 2005367 to 2005372. Each one is set
        ''' on the wrapping WindowsApplicationException built in that phase's generic catch block.
        ''' </summary>
        AU4x4502_PreInit_Error = 2005367
        AU4x4502_Init_Error = 2005368
        AU4x4502_InitComplete_Error = 2005369
        AU4x4502_PreTest_Error = 2005370
        AU4x4502_Test_Error = 2005371
        AU4x4502_TestComplete_Error = 2005372

    End Enum

#End Region

#Region " Attributs "

    ''' <summary>
    ''' User settings captured by PreInit and handed back to RestoreParamUser in TestComplete. They
    ''' stay Nothing if PreInit stopped before SaveParamUser ran.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the result of each custom-list lookup in InitComplete. A value of zero or less means
    ''' there is no list to delete.
    ''' </summary>
    Private lNumCustomList As Integer = 0
    ''' <summary>
    ''' Baseline custom-list count, taken after InitComplete has removed the target lists.
    ''' TestComplete deletes every list whose index is above it. It keeps its default of zero if no
    ''' workbook was open during InitComplete.
    ''' </summary>
    Private lCountList As Long

#End Region

#Region " Methodes "

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths and is backed by pioPaths. Indexing the result with Resources gives
    ''' the exercise folder, which Init copies into and PreTest and TestComplete read from.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first non-Ok state from IsValidApplication without running the remaining tasks.
    ''' Otherwise it runs CommonTasks, saves the user parameters, and defers to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        'Ink TraceHelp
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim ioRetourMethode As ReadyState

            'Verifier que l'exercice est exécuté dans Office 2007 - Excel
            ioRetourMethode = My.Component.PreInit.IsValidApplication(Resources)
            ' Every early return closes the trace itself, because the closing FinTrace after the
            ' Try block is never reached on these paths.
            If ioRetourMethode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioRetourMethode
            End If

            'Taches standard: vérifier l'existence des fichiers composant
            'l'exercice dans le répertoire personnel de l'utilisateur dans le
            'cas contraire, renvoyer l'exception appropriée.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarder les paramétres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch he As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'Relancer l'exception pour être traité par la méthode AssignedUnit.Run
            Throw
        Catch e As Exception
            ' Wrapping gives the caller this phase's error number while keeping the original
            ' exception as the inner exception.
            Dim newException As WindowsApplicationException
            newException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, e)
            newException.ErrorNumber = enuExceptionNumber.AU4x4502_PreInit_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file from the source folder into the exercise folder under its
    ''' destination name, then opens and activates that copy. It hides comment indicators, maximizes
    ''' the window and runs the final initialization tasks. Any failure is wrapped with the Init
    ''' error number.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        '**
        Dim ioClassFiles As FileInfos
        Dim ioClassFolders As FolderInfos

        Dim ioWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Ink TraceHelp
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'Copie des fichiers de l'exercice
            ioClassFolders = New FolderInfos()
            ioClassFolders.SourceFolder = Paths.SourceFilePath
            ' The file opened below, and the one PreTest looks up later, are both built from this
            ' folder plus the File_DestinationName_1 resource. The two paths must keep matching.
            ioClassFolders.DestinationFolder = Paths(Resources)

            'Déclaration du fichier à copier
            ioClassFiles = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            'Ajout du fichier à la liste des fichiers à copier
            ioClassFolders.FileInfosList.Add(ioClassFiles)

            'Copie physique
            Client.Plugin.Base.Component.FileSystem.FileCopy(ioClassFolders)

            'Ouvrir le classeur de travail
            ioWkb = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(ioClassFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            'Activer le classeur de travail
            ioWkb.Activate()

            ' DisplayCommentIndicator is an Excel application setting, not a workbook setting, so
            ' it affects every open workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If ioWkb IsNot Nothing Then
                ' ActiveWindow is the working workbook's window here, because the workbook was
                ' activated just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            'Dernière action de la phase d'initialisation: Sauvegardes de divers paramétres
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch he As WindowsApplicationException
            'Relancer l'exception pour
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch e As Exception
            Dim newException As WindowsApplicationException
            newException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            newException.ErrorNumber = enuExceptionNumber.AU4x4502_Init_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newException
        Finally
            ' Only the local references are released, on both the success path and the failure
            ' path. The workbook itself stays open for the user.
            ioWkb = Nothing
            ioClassFiles = Nothing
            ioClassFolders = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Deletes either target custom list if it already exists, so any match found in Test was
    ''' created during the exercise. It then stores the resulting list count as the baseline and
    ''' saves the active workbook.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState


        Dim vType As Object
        Dim vType1 As Object
        ' The expected list is built from resource items 1, 2 and 3. Test gives full marks when a
        ' list with these items exists.
        Dim pioListAdd As Object = New Object() {Resources.GetStringValue("Var_CustomList1"), Resources.GetStringValue("Var_CustomList2"), Resources.GetStringValue("Var_CustomList3")}
        vType = pioListAdd

        ' The second list differs only in its middle item, 4 instead of 2, and Test treats it as
        ' the wrong answer.
        pioListAdd = New Object() {Resources.GetStringValue("Var_CustomList1"), Resources.GetStringValue("Var_CustomList4"), Resources.GetStringValue("Var_CustomList3")}
        vType1 = pioListAdd

        'Ink TraceHelp
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")


        Try
            ' With no workbook open, nothing is deleted and nothing is saved, so lCountList stays
            ' at zero.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then

                ' GetCustomListNum returns 0 when no custom list matches the array, which is why
                ' only positive numbers are deleted.
                lNumCustomList = My.Component.ApplicationManager.Application.GetCustomListNum(vType)
                If lNumCustomList > 0 Then
                    My.Component.ApplicationManager.Application.DeleteCustomList(lNumCustomList)
                End If

                'Supprimer une liste existante
                lNumCustomList = My.Component.ApplicationManager.Application.GetCustomListNum(vType1)
                If lNumCustomList > 0 Then
                    My.Component.ApplicationManager.Application.DeleteCustomList(lNumCustomList)
                End If

                ' The count is read after the deletions, so removed target lists are not part of
                ' the baseline. For example, 13 lists with one target present becomes 12 after the
                ' deletion, and lCountList is 12.
                lCountList = My.Component.ApplicationManager.Application.CustomListCount

                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            End If

        Catch he As WindowsApplicationException
            'Relancer l'exception pour
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch e As Exception
            Dim newException As WindowsApplicationException
            newException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            newException.ErrorNumber = enuExceptionNumber.AU4x4502_InitComplete_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newException
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs the prerequisite checks in a fixed order and returns the first state that is not Ok,
    ''' closing the trace first. If every check passes, the base PreTest result is returned.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim ioRetourMethode As ReadyState
        Dim ioWbk As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Ink TraceHelp
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Vérifier que tous les documents sont fermés
            ioRetourMethode = My.Component.PreTest.CommonTasks(Resources)
            If ioRetourMethode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRetourMethode
            End If

            'Passer Excel en Avant plan
            My.Component.ApplicationManager.Activate()

            'Vérifier que l'utilisateur est en mode edition
            ioRetourMethode = My.Component.PreTest.IsInEditMode(Resources)
            If ioRetourMethode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRetourMethode
            End If

            'Recupérer le document de travail
            ioRetourMethode = My.Component.PreTest.GetWorkBook(Resources, ioWbk, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetWorkBook receives ioWbk along with the full path of the copied file. The checks
            ' below all inspect ioWbk, so they must stay after this call.
            If ioRetourMethode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRetourMethode
            End If

            'Vérifier que le document de travail est masqué
            ioRetourMethode = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ioRetourMethode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRetourMethode
            End If

            ioRetourMethode = My.Component.PreTest.IsWorkBookActive(Resources, ioWbk)
            If ioRetourMethode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRetourMethode
            End If

            'Vérifier que le nombre de feuilles de calcul est OK
            ioRetourMethode = My.Component.PreTest.IsSheetNumberOK(Resources, ioWbk)
            If ioRetourMethode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRetourMethode
            End If

            'Vérifier que les feuilles ont le nom attendu
            ioRetourMethode = My.Component.PreTest.IsSheetsNameOK(Resources, ioWbk, 0)
            If ioRetourMethode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRetourMethode
            End If

            ' Checks the comment on sheet 1 at cell H24 of the working workbook.
            ioRetourMethode = My.Component.PreTest.IsCommentOK(Resources, ioWbk, 1, "H24")
            If ioRetourMethode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioRetourMethode
            End If

        Catch he As WindowsApplicationException
            'Relancer l'exception pour
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch e As Exception
            Dim newException As WindowsApplicationException
            newException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, e)
            newException.ErrorNumber = enuExceptionNumber.AU4x4502_PreTest_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newException
        Finally

            ' Releases the local reference on every exit path. The workbook itself is left open.
            ioWbk = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Scores the exercise by looking up both custom lists. If neither exists, the score is 0 with
    ''' response A. If only the wrong list exists, the score is 0 with response B. If the expected
    ''' list exists, the score is 100, whether or not the wrong list also exists.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim lNumCustomList1 As Integer
        Dim lNumCustomList2 As Integer

        Dim vType As Object
        Dim vType1 As Object
        Dim ioWbk As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim pioListAdd As Object = New Object() {Resources.GetStringValue("Var_CustomList1"), Resources.GetStringValue("Var_CustomList2"), Resources.GetStringValue("Var_CustomList3")}
        vType = pioListAdd

        pioListAdd = New Object() {Resources.GetStringValue("Var_CustomList1"), Resources.GetStringValue("Var_CustomList4"), Resources.GetStringValue("Var_CustomList3")}
        vType1 = pioListAdd

        'Recuperer dans un objet le classeur de travail
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' result is created before the Try block, so the caller receives a Result object even when
        ' an exception is thrown.
        ioWbk = My.Component.ApplicationManager.Application.ActiveWorkbook

        'Ink TraceHelp
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' lNumCustomList1 holds the index of the wrong list (vType1), and lNumCustomList2
            ' holds the index of the expected list (vType).
            lNumCustomList1 = My.Component.ApplicationManager.Application.GetCustomListNum(vType1)
            lNumCustomList2 = My.Component.ApplicationManager.Application.GetCustomListNum(vType)

            'VERIFICATION DES ERREURS POSSIBLES
            If lNumCustomList1 = 0 And lNumCustomList2 = 0 Then
                ' Neither list exists, so the user created no matching custom list.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A failing score is still returned with an Ok ready state, because scoring is
                ' separate from error reporting.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' The wrong list exists and the expected one does not. For example, with indexes (12,
            ' 0) this branch gives response B, while (12, 13) falls through to full marks.
            If Not (lNumCustomList1 = 0) And lNumCustomList2 = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            'Cas où tout est bon.
            result.Score = 100
            ' Reached whenever lNumCustomList2 is nonzero, since both earlier branches require it
            ' to be zero.
            result.Message = Resources.HtmlWellDone

        Catch he As WindowsApplicationException
            'Relancer l'exception pour
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch e As Exception
            Dim newException As WindowsApplicationException
            newException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, e)
            newException.ErrorNumber = enuExceptionNumber.AU4x4502_Test_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newException
        Finally

            ioWbk = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes the exercise's side effects. It checks that documents are closed and that Excel is
    ''' not in edit mode, then deletes the custom lists added since InitComplete. Finally it closes
    ''' the working and other files, restores the user parameters and closes any remaining files in
    ''' the exercise and template folders.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        'Ink TraceHelp

        Dim ioRetourFonction As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")


        Try
            Dim lCount As Integer

            'Vérifier que tous les documents sont fermés
            ioRetourFonction = My.Component.TestComplete.CommonTasks(Resources)
            If ioRetourFonction.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state triggers an extra close of every file in the exercise folders. The
                ' cleanup result is returned only if it fails; otherwise the original CommonTasks
                ' state is returned.
                If ioRetourFonction.ReadyState = ReadyState.EnuReadyState.None Then
                    'Par sécurité relancer une fermeture d'Jalralor car il semblerait que l'utilisateur a initié
                    'une fermeture d'Jalralor durant l'exercice.
                    Dim ioRetourFermeture As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If ioRetourFermeture.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioRetourFermeture
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioRetourFonction
            End If

            'Vérifier que l'utilisateur est en mode edition
            ioRetourFonction = My.Component.PreTest.IsInEditMode(Resources)
            If ioRetourFonction.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioRetourFonction
            End If

            ' The loop counts down so that deleting the highest index does not shift the indexes
            ' still to be deleted. With a baseline of 12 and 14 lists now, indexes 14 and then 13
            ' are removed. If the count is at or below the baseline, the loop does not run.
            For lCount = My.Component.ApplicationManager.Application.CustomListCount To lCountList + 1 Step -1
                My.Component.ApplicationManager.Application.DeleteCustomList(lCount)
            Next


            'Fermer le classeur de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' CloseWorkingFile's return value is not checked, so only CloseOtherFiles can end the
            ' phase early at this point.
            ioRetourFonction = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ioRetourFonction.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioRetourFonction
            End If


            'Restaurer les paramétres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            'Fermeture d'une eventuelle autre version dans le répertoire Jalralor._Entreprise et Template
            ioRetourFonction = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' This runs after the user parameters have been restored, as a final sweep of files
            ' left open in the exercise folder and the template folder.
            If ioRetourFonction.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioRetourFonction
            End If

        Catch he As WindowsApplicationException
            'Relancer l'exception pour
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch e As Exception
            Dim newException As WindowsApplicationException
            newException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, e)
            newException.ErrorNumber = enuExceptionNumber.AU4x4502_TestComplete_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete result is returned only after every cleanup step has reported Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
