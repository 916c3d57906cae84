Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component
Imports OExcel = Microsoft.Office.Interop.Excel
Imports e = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports r = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

Friend Class AU4x4615
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager


    ''' <summary> Règles d'utilisation de code:
    ''' Ne rien définir en commentaire de code sauf ce qui doit être vu dans l'EGE
    ''' Ne pas utiliser de code commenté
    ''' Ne pas utiliser d'espaces
    ''' ATTENTION AUX commentaires
    ''' Ne mettre que ce qui doit devenir une ressource EGE en commentaire
    ''' Utiliser la variable, comme fichier et chemin de façon distante
    ''' Pas de . mais des FromSourceToDestination
    ''' Aucun message d'erreur hard codé dans le code
    '''</summary>

    ''' <summary>guid</summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>Codes de l'exception</summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' One error number per phase, from 2005520 to 2005526. Each is set only on exceptions
        ''' wrapped by that phase.
        ''' </summary>
        AU4x4615_PreInit_Error = 2005520
        AU4x4615_Init_Error = 2005521
        AU4x4615_InitComplete_Error = 2005522
        AU4x4615_PreTest_Error = 2005523
        AU4x4615_Test_Error = 2005524
        AU4x4615_TestComplete_Error = 2005525
        AU4x4615_RowSorted_Error = 2005526
    End Enum

    ''' <summary>paramètres utilisateurs</summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Liste des Paths
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' DirectCast throws InvalidCastException if the stored value is not an Excel
            ' Component.Paths.
            Return DirectCast(pioPaths, Excel.Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "SubClassing"

    ''' <summary>
    ''' The user settings saved here are kept in pioUserParameters until TestComplete restores them,
    ''' so this phase must run before TestComplete. MyBase.PreInit is reached only when every step
    ''' succeeded.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Dim ioParameter As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' Vérifie que l'environnement répond aux hypothèses permettant d'utiliser l'UI
            ioParameter = My.Component.PreInit.IsValidApplication(Resources)
            If ioParameter.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioParameter
            End If

            ' Tâches communes
            ' FONCTION OBLIGATOIRE QUI CHARGE LE DICO DES FICHIERS ET DES PATHS
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' Tâches spécifiques
            ' FONCTION OPTIONNELLE QUI SAUVEGARDE LES DONNEES UTILISATEUR QU'ON VA MODIFIER
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch wae As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown unchanged. Any other exception is wrapped with this phase's number from
            ' enuExceptionNumber. Every path ends the trace before leaving.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim lo_ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lo_ex.ErrorNumber = CInt(enuExceptionNumber.AU4x4615_PreInit_Error)
            Trace.TraceError("Error : " & lo_ex.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lo_ex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Dim ioFileInfos As Base.Component.FileInfos
        Dim ioFolderInfos As Base.Component.FolderInfos
        Dim obk As OExcel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            ioFolderInfos = New Base.Component.FolderInfos
            ioFolderInfos.SourceFolder = Paths.SourceFilePath
            ioFolderInfos.DestinationFolder = Paths.Item(Resources)

            ' Création de l'objet fichiers
            ioFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            'Ajout du fichier à la collection de fichiers
            ioFolderInfos.FileInfosList.Add(ioFileInfos)
            ' COPIE SOURCE VERS DESTINATION
            ' FONCTION OBLIGATOIRE QUI COPIE LES DONNEES DE L'UT VERS LE DOSSIER DE TRAVAIL
            Base.Component.FileSystem.FileCopy(ioFolderInfos)

            'Ouverture du classeur
            obk = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(ioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activation matters because PreTest requires this workbook to be active and Test
            ' reads ActiveWorkbook.
            obk.Activate()
            ' DisplayCommentIndicator is an Application property, so it affects every open
            ' workbook, not only this one.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = OExcel.XlCommentDisplayMode.xlNoIndicator
            If obk IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = OExcel.XlWindowState.xlMaximized

            'Tâches finales
            ' FONCTION OBLIGATOIRE QUI SUPPRIME LES DOSSIERS D'JALRALOR ENCAPSULATING ET CONTENUTTILISATEUR
            ' FONCTION OBLIGATOIRE QUI MAPPE UN LECTEUR SUR LE DOSSIER DE TRAVAIL
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim lo_ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lo_ex.ErrorNumber = CInt(enuExceptionNumber.AU4x4615_Init_Error)
            Trace.TraceError("Error : " & lo_ex.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw lo_ex
        Finally
            ' Only the local reference is cleared; the workbook stays open for the learner.
            obk = Nothing
            ioFileInfos = Nothing
            ioFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' The save is skipped when no workbook is open, and that case raises no error.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then My.Component.ApplicationManager.Application.ActiveWorkbook.Save()


        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim lo_ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lo_ex.ErrorNumber = CInt(enuExceptionNumber.AU4x4615_InitComplete_Error)
            Trace.TraceError("Error : " & lo_ex.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lo_ex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>This function is called to check the application is ok according to the need of the test. </summary>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState
        Dim ioParameter As ReadyState
        Dim obk As OExcel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' Tâches communes
            ' FONCTION OBLIGATOIRE QUI FAIT LES VERIFICATIONS ET ACTIONS PAR DEFAUT AVANT TOUTE WF
            ioParameter = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns at its first non-Ok state, so later checks can rely on the
            ' earlier ones. For example, the sheet and comment checks use the workbook obtained
            ' just above.
            If ioParameter.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioParameter
            End If

            'Affiche l'application si elle est cachée
            ' FONCTION OBLIGATOIRE QUI ACTIVE L'APPLICATION
            My.Component.ApplicationManager.Activate()

            ' Vérifie que le fichier est ouvert
            ' FONCTION OBLIGATOIRE QUI CONTROLE L'ETAT DU FICHIER
            ioParameter = My.Component.PreTest.IsInEditMode(Resources)
            If ioParameter.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioParameter
            End If

            ' Vérifie que le classeur est ouvert
            ' FONCTION OBLIGATOIRE QUI CONTROLE L'ETAT DU CLASSEUR
            ioParameter = My.Component.PreTest.GetWorkBook(Resources, obk, IO.Path.GetFullPath(IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ioParameter.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioParameter
            End If

            ' Vérifie que le classeur est visible
            ' FONCTION OBLIGATOIRE QUI VERIFIE QUE LE CLASSEUR EST VISIBLE
            ioParameter = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ioParameter.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioParameter
            End If

            ' Vérifie que le classeur est actif
            ' FONCTION OBLIGATOIRE QUI VERIFIE QUE LE CLASSEUR EST ACTIF
            ioParameter = My.Component.PreTest.IsWorkBookActive(Resources, obk)
            If ioParameter.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioParameter
            End If

            'Vérifie le nombre de feuilles du classeur
            ioParameter = My.Component.PreTest.IsSheetNumberOK(Resources, obk)
            If ioParameter.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioParameter
            End If

            'Vérifie que le premier onglet a bien pour nom Feuil1
            ioParameter = My.Component.PreTest.IsSheetsNameOK(Resources, obk, 0)
            If ioParameter.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioParameter
            End If

            ' Vérifie que on est bien sur la bonne feuille
            ' FONCTION OBLIGATOIRE QUI VERIFIE QUE LA FEUILLE EST ACTIVE
            ioParameter = My.Component.PreTest.IsSheetActive(Resources, CType(obk.Sheets(1), OExcel.Worksheet))
            If ioParameter.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioParameter
            End If

            'Vérifie que le commentaire en K79 a bien été modifié
            ioParameter = My.Component.PreTest.IsCommentOK(Resources, obk, 1, "K79")
            If ioParameter.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioParameter
            End If

            'Vérifie que le commentaire en K13 a bien été modifié
            ioParameter = My.Component.PreTest.IsCommentOK(Resources, obk, 2, "K13")
            If ioParameter.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioParameter
            End If

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim lo_ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lo_ex.ErrorNumber = CInt(enuExceptionNumber.AU4x4615_PreTest_Error)
            Trace.TraceError("Error : " & lo_ex.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lo_ex
        Finally
            obk = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scoring is all or nothing: the first failed check sets score 0 with its own feedback and
    ''' still returns Ok. Only a formula that passes every check reaches 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As r.AssignedUnit.Result) As ReadyState
        Dim obk As OExcel.Workbook = Nothing
        Dim osht As OExcel.Worksheet = Nothing

        Dim sFirstRowSorted As String = ""
        Dim sSecondRowSorted As String = ""
        Dim sString As String = ""
        Dim iIndex As Int32 = 0
        result = New r.AssignedUnit.Result

        'Ouvre le classeur et sélectionne la première feuille
        obk = My.Component.ApplicationManager.Application.ActiveWorkbook
        ' These lines run before the Try, so a failure here is not wrapped with the Test error
        ' number. They rely on PreTest having checked that the working workbook is active and has
        ' the right first sheet.
        osht = CType(obk.Sheets.Item(1), OExcel.Worksheet)
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'Vérification du tableau trié
            sFirstRowSorted = RowSorted(osht, True)
            sSecondRowSorted = RowSorted(osht, False)

            ' The unsorted check comes first, so a table that was never sorted gets
            ' Html_Response_C. Any other arrangement that misses the expected sorted rows gets
            ' Html_Response_D. Either row matching its unsorted value is enough to give C.
            If sFirstRowSorted = Resources.GetStringValue("Var_FirstRowNoSort") Or sSecondRowSorted = Resources.GetStringValue("Var_LastRowNoSort") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If sFirstRowSorted <> Resources.GetStringValue("Var_FirstRowSort") Or sSecondRowSorted <> Resources.GetStringValue("Var_LastRowSort") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérification de la colonne i
            If Not Convert.ToBoolean(osht.Range("i33").HasFormula) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Récupération de la formule
            sString = osht.Range("I33").Formula.ToString.Replace("+", "").Replace(";", ",")

            'Récupération de la longueur du nom de la fonction de recherche
            iIndex = Resources.GetStringValue("Var_VLookUpName").Length

            'Vérification de la formule
            If Microsoft.VisualBasic.Left(sString, iIndex).ToLower <> Resources.GetStringValue("Var_VLookUpName").ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérification de la valeur cherchée par la formule
            If sString.Substring(iIndex + 1, 3) <> "H33" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérification de la plage de recherche de la formule
            If (sString.Substring(iIndex + 5, 4) <> "A33:") And (sString.Substring(iIndex + 5, 4) <> "A32:") Or Asc(sString.Substring(iIndex + 9, 1)) < 68 Or sString.Substring(iIndex + 10, 2) <> "77" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérification de la syntaxe exacte
            If sString.Substring(iIndex + 13, 1) <> "4" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            If sString.Substring(iIndex + 14, 1) = "," Then
                ' The last argument runs from n+15 up to but not including the final character.
                ' For example, a length of 30 with n = 9 gives Substring(24, 5), which covers
                ' indices 24 to 28. It is accepted when it equals Var_ExactCode or "0", ignoring
                ' case.
                If sString.Substring(iIndex + 15, sString.Length - (iIndex + 16)).ToLower <> Resources.GetStringValue("Var_ExactCode").ToLower And sString.Substring(iIndex + 15, sString.Length - (iIndex + 16)).ToLower <> "0" Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_I")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Else
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Si toutes les conditions sont remplies
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim lo_ex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            lo_ex.ErrorNumber = CInt(enuExceptionNumber.AU4x4615_Test_Error)
            Trace.TraceError("Error : " & lo_ex.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lo_ex
        Finally
            obk = Nothing
            osht = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", ".")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        Dim ioParameter As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Tâches communes
            ' FONCTION OBLIGATOIRE QUI FAIT LES VERIFICATIONS ET ACTIONS PAR DEFAUT APRES TOUTE WF
            ioParameter = My.Component.TestComplete.CommonTasks(Resources)

            ' Vérifie le résultat du CommonTasks
            ' FONCTION OBLIGATOIRE QUI EVALUE LE RETOUR DE COMMONTASKS
            If ioParameter.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only a Warning triggers closing the files in the exercise and template folders.
                ' If that close fails, its state is returned instead of the warning. Any other
                ' non-Ok state is returned without closing anything.
                If ioParameter.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim ioCloseParameter As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If ioCloseParameter.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioCloseParameter
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioParameter
            End If

            ' Vérifie que le fichier est ouvert
            ' FONCTION OBLIGATOIRE QUI CONTROLE L'ETAT DU FICHIER
            ioParameter = My.Component.PreTest.IsInEditMode(Resources)
            If ioParameter.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioParameter
            End If

            ' Fermeture du classeur de travail sans sauvegarde
            ' FONCTION OPTIONNELLE QUI FERME LE CLASSEUR DE TRAVAIL TERMINE LE TEST
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermeture des classeurs annexes possiblement ouverts sans sauvegarde
            ' FONCTION OBLIGATOIRE QUI FERME TOUT CE QUI N'EST PAS LE CLASSEUR DE TRAVAIL NI LA MPP
            ioParameter = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The working file is closed before this step, so CloseOtherFiles runs with only the
            ' remaining workbooks open.
            If ioParameter.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioParameter
            End If

            ' Tâches spécifiques
            ' FONCTION OPTIONNELLE : RESTAURE LES DONNEES UT SAUVEGARDEES PAR PRE-INIT
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Fermeture des classeurs trainant dans les dossiers EXO et CORRECTION
            ' FONCTION OBLIGATOIRE QUI FERME TOUT CE QUI N'EST PAS LE CLASSEUR DE TRAVAIL NI LA MPP
            ioParameter = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            If ioParameter.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioParameter
            End If

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim lo_ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lo_ex.ErrorNumber = CInt(enuExceptionNumber.AU4x4615_TestComplete_Error)
            Trace.TraceError("Error : " & lo_ex.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lo_ex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Builds a signature of columns A to E of row 33 (bFirstRow True) or row 76 (False) by joining
    ''' the five values with "-". An empty cell gives an empty segment, so there are always four
    ''' separators. For example, 12, "abc", empty, 3, "x" gives "12-abc--3-x". Test compares this
    ''' text with the Var_ resource strings, so the format must match them exactly.
    ''' </summary>
    Private Function RowSorted(ByVal oSheet As OExcel.Worksheet, ByVal bFirstRow As Boolean) As String
        Dim oCell As OExcel.Range = Nothing
        Dim sValue As String = ""
        Dim sString As String = ""
        TraceHelp.DebutTrace(Me.GetType.ToString, "RowSorted")
        Try

            For i As Int32 = 1 To 5
                If bFirstRow Then
                    oCell = CType(oSheet.Cells(33, i), OExcel.Range)
                Else
                    oCell = CType(oSheet.Cells(76, i), OExcel.Range)
                End If
                If oCell.Value Is Nothing Then
                    sValue = ""
                Else
                    ' Numeric cells come back as Double, whose ToString follows the current
                    ' culture. The expected resource strings must therefore match that text.
                    sValue = oCell.Value.ToString
                End If
                If i = 1 Then
                    sString = sString & sValue
                Else
                    sString = sString & "-" & sValue

                End If
            Next i

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "RowSorted")
            Throw
        Catch ex As Exception
            Dim lo_ex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction RowSorted de la classe : " & Me.GetType.ToString, ex)
            lo_ex.ErrorNumber = CInt(enuExceptionNumber.AU4x4615_RowSorted_Error)
            Trace.TraceError("Error : " & lo_ex.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "RowSorted")
            Throw lo_ex
        Finally
            oCell = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "RowSorted", "sString" & sString)
        Return sString
    End Function

End Class
