' Drives one Word exercise through the plugin lifecycle by overriding the base manager's phase
' methods. Each phase traces its entry and exit, stops at the first helper that reports a state
' other than Ok, and otherwise hands over to the base implementation. PreInit checks the Office
' install, empties the template folder and captures application settings into pioUserParameters.
' Init copies the exercise files, opens the first one in Word and records document settings;
' PreTest verifies that document; TestComplete restores both sets of settings and closes files.
' Because the phases share pioUserParameters, PreInit must run before Init and TestComplete, and
' testMessageState separately checks the day-name layout of a Word field code.
#Region "Imports"

Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports PluginComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

#End Region

''' <summary>
''' Every phase below relies on the base manager for Resources and for the pioPaths field.
''' </summary>
Class AU3x4714
	Inherits V1.AssignedUnit.Manager

#Region "Declarations"
	''' <summary>
	''' Filled by PreInit from SaveParamApplication and read back by Init for the document settings
	''' and by TestComplete for both restores. It stays Nothing if PreInit returned early or threw
	''' before that call.
	''' </summary>
	Dim pioUserParameters As Tools.UserParameters

       ''' <summary>
       ''' Error numbers stamped on the WindowsApplicationException that a phase creates when it
       ''' wraps an unexpected exception. An exception that is already a WindowsApplicationException
       ''' is rethrown with its own number untouched.
       ''' </summary>
       Friend Enum enuExceptionNumber
           ''' <summary>Une erreur est survenue durant la phase de pré initialisation de la classe</summary>
           AU3x4714_PreInit_Error = 2021933
           ''' <summary>Une erreur est survenue durant la phase d'initialisation de la classe</summary>
           AU3x4714_Init_Error = 2021934
           ''' <summary>Une erreur est survenue durant la phase d'initialisation de la classe</summary>
           AU3x4714_InitComplete_Error = 2021935
           ''' <summary>Une erreur est survenue durant la phase de pré-test de la classe</summary>
           AU3x4714_PreTest_Error = 2021937
           ''' <summary>Une erreur est survenue durant la phase de test de la classe</summary>
           AU3x4714_Test_Error = 2021939
           ''' <summary>Une erreur est survenue durant la phase du testcomplete de la classe</summary>
           AU3x4714_TestComplete_Error = 2021941
           ''' <summary>Une erreur est survenue durant la phase du testMessageState de la classe</summary>
           AU3x4714_testMessageState_Error = 2022028
	End Enum

       ''' <summary>
       ''' Outcome of testMessageState. Bravo means every applicable check passed or no recognised
       ''' operator was found. MessageG means the character after the operator is not one the branch
       ''' accepts. MessageE or MessageF depends on which day-name slot is too short or holds the
       ''' wrong name.
       ''' </summary>
       Private Enum enuMessageState
           ''' <summary>Lundi doit venir avant vendredi ou samedi </summary>
           MessageE = 0
           ''' <summary>Vendredi doit venir avant samedi</summary>
           MessageF = 1
           ''' <summary>Format de jour de la semaine non pris en compte</summary>
           MessageG = 2
           ''' <summary>Aucun message</summary>
           Bravo = 3
       End Enum

#End Region


#Region "Properties"

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			' Guid is a value type, so Nothing here yields its default value rather than a null
			' reference.
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Shadows the base Paths with a strongly typed view over the same base field pioPaths, so
	''' whatever the base stored there is what this class reads.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			' CType throws InvalidCastException if pioPaths holds an object that is not a
			' Component.Paths.
			Return CType(pioPaths, Component.Paths)
		End Get
		Set(ByVal Value As Component.Paths)
			' Writes the shared base field, so base code sees the new value as well.
			pioPaths = Value
		End Set
	End Property

#End Region


#Region "Methods"

       ''' <summary>
       ''' A non-Ok install check is returned directly, while helper failures surface as exceptions;
       ''' only a full run reaches the base PreInit. The template folder is emptied here so that the
       ''' copy Init makes into it starts from an empty folder.
       ''' </summary>
       Public Overrides Function PreInit() As AssignedUnit.ReadyState


           ' Every exit path below calls FinTrace with the same names so that trace start and end
           ' stay paired; a new return must do the same.
           TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

           Try

               'vérification que la version d'office utilisée dans la maquette 
               'est la même que celle installée sur la machine.
               'En cas d'erreur on arrete l'exécution en erreur.
               Dim oResult As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
               ' On a version mismatch the remaining steps, including the capture of
               ' pioUserParameters, are skipped and the base PreInit is not called.
               If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                   Return oResult
               End If

               'vidage du répertoire Images
               PluginComponent.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

               'réalisation des différentes tâches communes
               My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

               'sauvegarde des paramètres d'application
               Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


           Catch oExpToTransmit As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
               ' Throw alone keeps the original stack trace and the ErrorNumber the helper already
               ' set.
               Throw
           Catch ex As Exception

               ' Any other exception is wrapped, with the original kept as inner exception, and
               ' tagged with the PreInit number.
               Dim oExpToTransmit As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
               oExpToTransmit.ErrorNumber = enuExceptionNumber.AU3x4714_PreInit_Error

               Trace.TraceError("Error : " & oExpToTransmit.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

               ' Throwing the new object starts a fresh stack trace here; the original stack
               ' survives only in the inner exception.
               Throw oExpToTransmit

           End Try

           TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
           ' Reached only when every step succeeded, so the base result becomes the phase result.
           Return MyBase.PreInit

       End Function

       ''' <summary>
       ''' Copies files into two folders, opens the working copy in Word and records document
       ''' settings. The inner Try wraps errors, and the outer Finally clears the locals on every
       ''' path. The document is left open for PreTest and TestComplete.
       ''' </summary>
       Public Overrides Function Init() As AssignedUnit.ReadyState

           Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing

           TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

           'copie des fichiers sources dans le répertoire de travail
           Dim oFolders As PluginComponent.FolderInfos
           Dim oInfoFiles As PluginComponent.FileInfos
           Dim oFoldersImage As PluginComponent.FolderInfos

           Try
               Try
                   ' First copy: two resource-named files go from SourceFilePath into the working
                   ' folder Paths(Resources), each written under its destination name.
                   oFolders = New PluginComponent.FolderInfos
                   oFolders.SourceFolder = Me.Paths.SourceFilePath
                   oFolders.DestinationFolder = Me.Paths(Resources)

                   oInfoFiles = New PluginComponent.FileInfos( _
                   Resources.GetStringValue("File_SourceName_1"), _
                   Resources.GetStringValue("File_DestinationName_1"))
                   oFolders.FileInfosList.Add(oInfoFiles)

                   oInfoFiles = New PluginComponent.FileInfos( _
                   Resources.GetStringValue("File_SourceName_2"), _
                   Resources.GetStringValue("File_DestinationName_2"))
                   oFolders.FileInfosList.Add(oInfoFiles)
                   PluginComponent.FileSystem.FileCopy(oFolders)

                   ' Second copy targets the template folder that PreInit emptied; unlike the
                   ' first, no file entries are added before FileCopy is called.
                   oFoldersImage = New PluginComponent.FolderInfos
                   oFoldersImage.SourceFolder = Me.Paths.SourceFilePath
                   oFoldersImage.DestinationFolder = Me.Paths.FullTemplatePath(Resources)

                   PluginComponent.FileSystem.FileCopy(oFoldersImage)

                   'Ouverture du doc modèle
                   oDoc = My.Component.ApplicationManager.Application.Documents.Open( _
                              FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
                   ' The file just opened is File_DestinationName_1 in the working folder, the
                   ' same path PreTest later resolves. GetFullPath turns the combined path into an
                   ' absolute one before Word gets it. After this, SaveParamDocument uses
                   ' pioUserParameters, so Init must follow a PreInit that reached
                   ' SaveParamApplication.
                   oDoc.Activate()

                   If Not oDoc Is Nothing Then
                       ' The active window is the document just activated, so it is the one
                       ' maximised.
                       My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                   End If

                   'Sauvegarde des paramètres du document     
                   My.Component.Init.SaveParamDocument(pioUserParameters)

                   'Réalisation d'un certains nombre de tâches
                   My.Component.Init.FinalTasks(Resources, Paths)

               Catch ex As WindowsApplicationException
                   TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                   Throw
               Catch ex As Exception

                   ' Unexpected errors are wrapped and tagged with the Init number;
                   ' WindowsApplicationException passes through unchanged above.
                   Dim oExpToTransmit As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                   oExpToTransmit.ErrorNumber = enuExceptionNumber.AU3x4714_Init_Error

                   Trace.TraceError("Error : " & oExpToTransmit.ToString)
                   TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

                   Throw oExpToTransmit

               End Try

           Finally
               ' Runs after success or failure. Clearing oDoc only drops this variable; the Word
               ' document itself stays open.
               oFolders = Nothing
               oInfoFiles = Nothing
               oFoldersImage = Nothing

               oDoc = Nothing
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
           ' Reached only after the copies, the open and both Init helpers succeeded.
           Return MyBase.Init()

       End Function

       ''' <summary>
       ''' Runs readiness checks in a fixed order and returns the first result that is not Ok
       ''' unchanged, skipping the rest. Later checks can therefore assume that earlier ones passed,
       ''' for example that GetDocument found the document before its bookmarks are checked.
       ''' </summary>
       Public Overrides Function PreTest() As AssignedUnit.ReadyState
           Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing

           TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

           Try
               Dim oResult As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
               If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                   Return oResult
               End If

               'Activation de l'interface word
               My.Component.ApplicationManager.Activate()

               'Vérification de l'existence du document source
               oResult = My.Component.PreTest.GetDocument(Resources, oDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

               ' GetDocument gets oDoc while it is still Nothing, plus the path built from the
               ' working folder and File_DestinationName_1, matching the file Init opened. The
               ' checks that follow use oDoc.
               If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                   Return oResult
               End If

               'Vérification que le document est actif
               oResult = My.Component.PreTest.IsDocumentActive(Resources, oDoc)

               ' Requires that same document to be Word's active one.
               If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                   Return oResult
               End If

               'Vérification de l'existence des signets et des Booleans
               Dim sNameBookmarks() As String = New String(1) {"s01", "t01"}
               ' New String(1) declares upper bound 1, so the array holds exactly the two bookmark
               ' names s01 and t01.
               oResult = My.Component.PreTest.IsBookmarkOK(Resources, oDoc, sNameBookmarks)

               If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                   Return oResult
               End If

               'Vérification de la fusion du document
               oResult = My.Component.PreTest.isMergedDocument(Resources, oDoc)
               ' Last check: the document must pass isMergedDocument before the base PreTest runs.
               If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                   Return oResult
               End If

           Catch ex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
               Throw
           Catch ex As Exception
               Dim oExpToTransmit As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
               oExpToTransmit.ErrorNumber = enuExceptionNumber.AU3x4714_PreTest_Error

               Trace.TraceError("Error : " & oExpToTransmit.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

               Throw oExpToTransmit
           Finally
               ' Only the local reference is dropped; the document remains open for the test.
               oDoc = Nothing
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
           Return MyBase.PreTest

       End Function

       ''' <summary>
       ''' Restores document settings, closes the working file, closes other files, restores
       ''' application settings and finally closes every file in the working and template folders.
       ''' It stops at the first non-Ok result, and both restores depend on pioUserParameters from
       ''' PreInit.
       ''' </summary>
       Public Overrides Function TestComplete() As AssignedUnit.ReadyState

           TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

           Try
               Dim oResult As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
               If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' A None state from CommonTasks still triggers closing the files in both
                   ' folders. If that close fails its state is returned; otherwise the original
                   ' None is returned. Any other non-Ok state returns without closing anything.
                   If oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                       Dim oResult2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
                       If Not oResult2.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                           TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                           Return oResult2
                       End If
                   End If
                   TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                   Return oResult
               End If

               '*** Restauration des paramétres Document 
               'Restauration de l'état des paramètres documents
               My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

               'Fermeture du document
               My.Component.TestComplete.CloseWorkingFile(Resources, 1)

               '*** Fermeture des fichiers inutiles 
               'Fermeture des documents non enregistrés
               oResult = My.Component.TestComplete.CloseOtherFiles(Resources)
               'traitement du retour de la fonction de fermeture
               If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' Document settings were restored while the working file was still open. If
                   ' other files cannot be closed, application settings are not restored and the
                   ' folders are not closed.
                   TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                   Return oResult
               End If

               '*** Restauration des paramètres Application
               My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

               '*** Fermeture des fichiers 
               'Fermeture des fichiers dans le répertoire de travail et Images
               oResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
               ' Closing the files in the working and template folders is the last step, after
               ' application settings are restored.
               If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                   Return oResult
               End If

           Catch ex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
               Throw
           Catch ex As Exception
               ' Unexpected errors are tagged with the TestComplete number before being rethrown.
               Dim oExpToTransmit As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
               oExpToTransmit.ErrorNumber = enuExceptionNumber.AU3x4714_TestComplete_Error

               Trace.TraceError("Error : " & oExpToTransmit.ToString)

               TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
               Throw oExpToTransmit
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
           Return MyBase.TestComplete

       End Function

       ''' <summary>
       ''' Fonction testant le format du champ avec différents tests.
       ''' </summary>
       ''' <param name="sTextCodeField">Contient le champ tel qu'il a été relevé dans Word.</param>
	Private Function testMessageState(ByVal sTextCodeField As String) As enuMessageState

           ' Checks a field code of the form operator, digit, then two day names, and returns the
           ' first failure it finds. Operators are detected in the raw text with a trailing space
           ' ("= ", "< ", "> ", "<> "), but positions are taken in a copy with all spaces removed.
           ' Blocks run in the order =, <, >, <>; a block that passes falls through to the next
           ' one.
           TraceHelp.DebutTrace(Me.GetType.ToString(), "testMessageState")


           ' A Nothing argument, or nothing left after the operator so that Substring(0, 1) fails,
           ' ends in the generic catch and is rethrown wrapped with the testMessageState number.
           Try
               'Cela supprime les espaces blancs qui serait inséré par le testeur
               Dim sTextwithWhiteSpace As String = sTextCodeField.Replace(" ", "")

               'Enregistrement de la localisation afin d'éviter les erreurs de format quand ce code est exécuté sur des poste anglophone
               Dim sFriday, sSaturday As String

               ' The Var_Friday1 spelling is chosen only when the field already contains it,
               ' compared case-insensitively. Otherwise Var_Friday is used, even when the field
               ' holds neither; Saturday follows the same rule below.
               If sTextCodeField.ToLower.Contains(Resources.GetStringValue("Var_Friday1").ToLower) Then
                   sFriday = Resources.GetStringValue("Var_Friday1")
               Else
                   sFriday = Resources.GetStringValue("Var_Friday")
               End If

               If sTextCodeField.ToLower.Contains(Resources.GetStringValue("Var_Saturday1").ToLower) Then
                   sSaturday = Resources.GetStringValue("Var_Saturday1")
               Else
                   sSaturday = Resources.GetStringValue("Var_Saturday")
               End If

               Dim iPosCurseur As Integer
               Dim sParamDataCode As String

               ' Detection needs "= " with a space in the original text, while IndexOf then uses
               ' the first "=" in the space-free copy.
               If sTextCodeField.Contains("= ") Then
                   iPosCurseur = sTextwithWhiteSpace.IndexOf("=") + 1
                   ' Takes everything after the operator, so a stripped field ending in "=1..."
                   ' gives a code starting with "1".
                   sParamDataCode = sTextwithWhiteSpace.Substring(iPosCurseur, sTextwithWhiteSpace.Length - iPosCurseur)
                   ' The first character decides which day name must come first. The comparisons
                   ' below skip index 1.
                   Select Case sParamDataCode.Substring(0, 1)
                       Case "1"
                           ' Worked case: with an 8-letter sFriday and a 6-letter sSaturday, the
                           ' code needs at least 10 characters for sFriday at indexes 2 to 9. It
                           ' needs 18 (8 + 4 + 6) for sSaturday at indexes 12 to 17, with indexes
                           ' 10 and 11 skipped. Each length check precedes its Substring, so a
                           ' short code returns a state instead of throwing.
                           If sParamDataCode.Length < 2 + sFriday.Length Then
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState","enuMessageState.MessageE")
                               Return enuMessageState.MessageE
                           End If
                           ' Case-insensitive because both sides go through ToLower; a wrong first
                           ' slot gives MessageE.
                           If (sParamDataCode.Substring(2, sFriday.Length)).ToLower <> sFriday.ToLower Then
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState", "MessageE")
                               Return enuMessageState.MessageE
                           End If

                           ' A missing or wrong Saturday slot gives MessageF.
                           If sParamDataCode.Length < sFriday.Length + 4 + sSaturday.Length Then
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState","enuMessageState.MessageF")
                               Return enuMessageState.MessageF
                           End If
                           If (sParamDataCode.Substring(sFriday.Length + 4, sSaturday.Length)).ToLower = sSaturday.ToLower Then
                               'Si tout est OK
                           Else
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState", "MessageF")
                               Return enuMessageState.MessageF
                           End If
                       ' Digit 2 reverses the order: sSaturday at index 2 and sFriday at
                       ' sSaturday.Length + 4. A bad Saturday slot gives MessageF and a bad Friday
                       ' slot gives MessageE.
                       Case "2"
                           If sParamDataCode.Length < 2 + sSaturday.Length Then
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState","enuMessageState.MessageF")
                               Return enuMessageState.MessageF
                           End If
                           If (sParamDataCode.Substring(2, sSaturday.Length)).ToLower <> (sSaturday.ToLower) Then
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState", "MessageF")
                               Return enuMessageState.MessageF
                           End If

                           If sParamDataCode.Length < sSaturday.Length + 4 + sFriday.Length Then
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState","enuMessageState.MessageE")
                               Return enuMessageState.MessageE
                           End If

                           If (sParamDataCode.Substring(sSaturday.Length + 4, sFriday.Length)).ToLower = sFriday.ToLower Then
                               'Si tout est OK
                           Else
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState", "MessageE")
                               Return enuMessageState.MessageE
                           End If
                       ' Any first character other than 1 or 2 gives MessageG.
                       Case Else
                           TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState", "MessageG")
                           Return enuMessageState.MessageG
                   End Select
               End If

               ' "<> " is excluded so that such fields reach only the last block. A "< " field
               ' accepts only digit 2, with Friday first and Saturday second; a bad first slot
               ' gives MessageE and a bad second slot MessageF.
               If Not sTextCodeField.Contains("<> ") AndAlso sTextCodeField.Contains("< ") Then
                   iPosCurseur = sTextwithWhiteSpace.IndexOf("<") + 1
                   sParamDataCode = sTextwithWhiteSpace.Substring(iPosCurseur, sTextwithWhiteSpace.Length - iPosCurseur)
                   Select Case sParamDataCode.Substring(0, 1)
                       Case "2"
                           If sParamDataCode.Length < 2 + sFriday.Length Then
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState","enuMessageState.MessageE")
                               Return enuMessageState.MessageE
                           End If
                           If (sParamDataCode.Substring(2, sFriday.Length)).ToLower <> sFriday.ToLower Then
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState", "MessageE")
                               Return enuMessageState.MessageE
                           End If

                           If sParamDataCode.Length < sFriday.Length + 4 + sSaturday.Length Then
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState","enuMessageState.MessageF")
                               Return enuMessageState.MessageF
                           End If
                           If (sParamDataCode.Substring(sFriday.Length + 4, sSaturday.Length)).ToLower = sSaturday.ToLower Then
                           Else
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState", "MessageF")
                               Return enuMessageState.MessageF
                           End If
                       Case Else
                           TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState", "MessageG")
                           Return enuMessageState.MessageG
                   End Select
               End If

               ' Applies the same exclusion to "> ". This branch accepts only digit 1 with
               ' sSaturday first; a bad Saturday slot gives MessageE and a bad Friday slot gives
               ' MessageF.
               If Not sTextCodeField.Contains("<> ") AndAlso sTextCodeField.Contains("> ") Then
                   iPosCurseur = sTextwithWhiteSpace.IndexOf(">") + 1
                   sParamDataCode = sTextwithWhiteSpace.Substring(iPosCurseur, sTextwithWhiteSpace.Length - iPosCurseur)
                   Select Case sParamDataCode.Substring(0, 1)
                       Case "1"
                           If sParamDataCode.Length < 2 + sSaturday.Length Then
                               Return enuMessageState.MessageE
                           End If
                           If (sParamDataCode.Substring(2, sSaturday.Length)).ToLower <> sSaturday.ToLower Then
                               Return enuMessageState.MessageE
                           End If

                           If sParamDataCode.Length < sSaturday.Length + 4 + sFriday.Length Then
                               Return enuMessageState.MessageF
                           End If
                           If (sParamDataCode.Substring(sSaturday.Length + 4, sFriday.Length)).ToLower = sFriday.ToLower Then
                               'Si tout est OK
                           Else
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState", "MessageF")
                               Return enuMessageState.MessageF
                           End If
                       Case Else
                           TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState", "MessageG")
                           Return enuMessageState.MessageG
                   End Select
               End If

               ' For "<>", the code is taken after ">", the second character of the operator.
               ' Digit 2 expects Friday then Saturday and digit 1 expects Saturday then Friday; in
               ' both, a bad first slot gives MessageE and a bad second slot MessageF.
               If sTextCodeField.Contains("<> ") Then
                   iPosCurseur = sTextwithWhiteSpace.IndexOf(">") + 1
                   sParamDataCode = sTextwithWhiteSpace.Substring(iPosCurseur, sTextwithWhiteSpace.Length - iPosCurseur)
                   Select Case sParamDataCode.Substring(0, 1)
                       Case "2"
                           If sParamDataCode.Length < 2 + sFriday.Length Then
                               Return enuMessageState.MessageE
                           End If
                           If (sParamDataCode.Substring(2, sFriday.Length)).ToLower <> sFriday.ToLower Then
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState", "MessageE")
                               Return enuMessageState.MessageE
                           End If

                           If sParamDataCode.Length < sFriday.Length + 4 + sSaturday.Length Then
                               Return enuMessageState.MessageF
                           End If
                           If (sParamDataCode.Substring(sFriday.Length + 4, sSaturday.Length)).ToLower = sSaturday.ToLower Then
                           Else
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState", "MessageF")
                               Return enuMessageState.MessageF
                           End If

                       Case "1"
                           If sParamDataCode.Length < 2 + sSaturday.Length Then
                               Return enuMessageState.MessageE
                           End If
                           If (sParamDataCode.Substring(2, sSaturday.Length)).ToLower <> sSaturday.ToLower Then
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState", "MessageE")
                               Return enuMessageState.MessageE
                           End If

                           If sParamDataCode.Length < sSaturday.Length + 4 + sFriday.Length Then
                               Return enuMessageState.MessageF
                           End If
                           If (sParamDataCode.Substring(sSaturday.Length + 4, sFriday.Length)).ToLower = sFriday.ToLower Then
                           Else
                               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState", "MessageF")
                               Return enuMessageState.MessageF
                           End If

                       Case Else
                           TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState", "MessageG")
                           Return enuMessageState.MessageG
                   End Select
               End If
               'Si tout est OK
               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState","Bravo")
               ' Reached only when no block returned, either because every matching block passed
               ' or because no operator matched.
               Return enuMessageState.Bravo

           Catch ex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState")
               Throw
           Catch ex As Exception
               ' Failures are tagged with the testMessageState number.
               Dim oExpToTransmit As New WindowsApplicationException("Une erreur est survenue durant la phase du testMessageState de la classe : " & Me.GetType.ToString, ex)
               oExpToTransmit.ErrorNumber = enuExceptionNumber.AU3x4714_testMessageState_Error

               Trace.TraceError("Error : " & oExpToTransmit.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString(), "testMessageState")
               Throw oExpToTransmit
           End Try
       End Function

       ''' <summary>
       ''' Substring qui ne lance pas d'exception quand la position est trop éloignée
       ''' </summary>
       ''' <param name="s1">Chaine à extraire</param>
       Private Function safeSubstring(ByVal s1 As String, ByVal startIndex As Integer, ByVal length As Integer) As String
           ' Returns String.Empty when startIndex or length fall outside s1, so ("abc", 1, 5)
           ' gives String.Empty rather than throwing. Other exceptions, such as one from a Nothing
           ' s1, still propagate.
           Try
               Return s1.Substring(startIndex, length)
           Catch ae As ArgumentOutOfRangeException
               Return String.Empty
           End Try
       End Function

#End Region

End Class
