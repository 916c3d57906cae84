Imports System.IO
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Common.Exceptions
Imports office = Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

Partial Friend Class AU3x4819 : Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager


#Region "Variables"
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "Methodes"

    ''' <summary>
    ''' Every exit path calls FinTrace to pair with DebutTrace; a new Return or Throw needs the
    ''' same. A WindowsApplicationException is rethrown as is, while any other exception is wrapped
    ''' with this phase's error number.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Mise en place de la trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Vérification si l'application est présente sur le poste
            Dim sReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' The installation check comes first so that nothing is cleared, closed or saved when
            ' Word is absent.
            If sReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return sReadyState
            End If

            'Vidage du cache
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            'Tache commune à toutes les UAs 
            'Fermeture d'Word
            'Nettoyage du répertoire personnel
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            'Enregistrement des paramètres Word de l'utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            'Erreur
            Dim nEx As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", Me.GetType.ToString), ex)
            nEx.ErrorNumber = enuExceptionNumber.AU3x4819_PreInit_Error
            'enregistrement du log
            Trace.TraceError("Error : " & nEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'remontée de l'erreur
            Throw nEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Mise en place de la trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim fileInfos As FileInfos
        Dim sFoldersInfos As FolderInfos
        Dim tFolderInfos As FolderInfos

        Try
            'Initialisation Environnement 
            '- Copie des ressources dans le répertoire de modele
            '- Copie des ressources dans le répertoire d'UA
            Try
                'Copie du fichier de base
                sFoldersInfos = New FolderInfos
                sFoldersInfos.SourceFolder = Paths.SourceFilePath
                sFoldersInfos.DestinationFolder = Paths(Resources)

                ' The three files must all land in the unit folder: file 1 is the main document
                ' opened below, files 2 and 3 are inserted as subdocuments in InitComplete.
                fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                sFoldersInfos.FileInfosList.Add(fileInfos)
                fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
                sFoldersInfos.FileInfosList.Add(fileInfos)
                fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_3"), Resources.GetStringValue("File_DestinationName_3"))
                sFoldersInfos.FileInfosList.Add(fileInfos)

                Client.Plugin.Base.Component.FileSystem.FileCopy(sFoldersInfos)

                'Copie du répertoire "Template"
                tFolderInfos = New FolderInfos
                tFolderInfos.SourceFolder = Paths.SourceFilePath
                tFolderInfos.DestinationFolder = Paths.FullTemplatePath(Resources)
                ' No file list is set for the template copy, unlike the copy above.
                Client.Plugin.Base.Component.FileSystem.FileCopy(tFolderInfos)

                ' Ouverture du document 
                oDocument = My.Component.ApplicationManager.Application.Documents.Open(Path.GetFullPath(Path.Combine(sFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
                oDocument.Activate()

                ' Affichage du document pour chaque application
                If Not (oDocument Is Nothing) Then
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If

                'Initialisation - Paramètres
                ' Filtre le document 
                ' Modifie certains paramètres dans l'apps
                My.Component.Init.SaveParamDocument(pioUserParameters)

                'Tache commune à toutes les UAs
                My.Component.Init.FinalTasks(Resources, Paths)
            Catch wex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                'Erreur
                Dim nEx As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", Me.GetType.ToString), ex)
                nEx.ErrorNumber = enuExceptionNumber.AU3x4819_Init_Error
                'enregistrement du log
                Trace.TraceError("Error : " & nEx.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                'remontée de l'erreur
                Throw nEx
            End Try
        Finally
            ' Setting these to Nothing only drops the local references; the opened document stays
            ' open in Word for InitComplete.
            sFoldersInfos = Nothing
            fileInfos = Nothing
            tFolderInfos = Nothing
            oDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Mise en place de la trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Si un document est ouvert 
            '(Document de formation)
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                'Activation du point de démarrage
                My.Component.ApplicationManager.Application.Selection.GoTo(What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, Name:="t02")
                'Affichage en mode document maître
                My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdMasterView
                ' Changement du répertoire de travail
                My.Component.ApplicationManager.Application.ChangeFileOpenDirectory(Paths(Resources))

                ' ChangeFileOpenDirectory on the previous line is needed here because the
                ' subdocument is named by a bare file name from the resources, so Word looks for
                ' it in the unit folder where Init copied it.
                My.Component.ApplicationManager.Application.Selection.Range.Subdocuments.AddFromFile(Name:=Resources.GetStringValue("File_DestinationName_2"), ConfirmConversions:=False, Readonly:=False, PasswordDocument:="", PasswordTemplate:="", Revert:=False, WritePasswordDocument:="", WritePasswordTemplate:="")

                'Activation du point de démarrage
                My.Component.ApplicationManager.Application.Selection.GoTo(What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, Name:="t03")

                My.Component.ApplicationManager.Application.Selection.Range.Subdocuments.AddFromFile(Name:=Resources.GetStringValue("File_DestinationName_3"), ConfirmConversions:=False, Readonly:=False, PasswordDocument:="", PasswordTemplate:="", Revert:=False, WritePasswordDocument:="", WritePasswordTemplate:="")

                My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView

                My.Component.ApplicationManager.Application.Selection.EndKey(Unit:=Microsoft.Office.Interop.Word.WdUnits.wdStory)
                ' TablesOfContents(1) requires the sample document to already contain at least one
                ' table of contents; with none, this call throws and InitComplete fails with its
                ' own error number. It is updated after both subdocuments are in so their headings
                ' are listed.
                My.Component.ApplicationManager.Application.ActiveDocument.TablesOfContents(1).Update()
                My.Component.ApplicationManager.Application.Selection.EndKey(Unit:=Microsoft.Office.Interop.Word.WdUnits.wdStory)

                ' The index is built at the end of the story, where the selection is after EndKey,
                ' in two columns with no heading separator. Format is set on the Indexes
                ' collection after the index exists.
                My.Component.ApplicationManager.Application.ActiveDocument.Indexes.Add(Range:=My.Component.ApplicationManager.Application.Selection.Range, HeadingSeparator:=Microsoft.Office.Interop.Word.WdHeadingSeparator.wdHeadingSeparatorNone, NumberOfColumns:=2)
                My.Component.ApplicationManager.Application.ActiveDocument.Indexes.Format = Microsoft.Office.Interop.Word.WdIndexFormat.wdIndexFormal

                ' The learner starts from bookmark t01 once all setup edits are done.
                My.Component.ApplicationManager.Application.Selection.GoTo(What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, Name:="t01")

                ' Clearing the undo stack stops the learner from undoing the subdocuments, table
                ' of contents and index, and saving keeps that prepared state in the file PreTest
                ' later looks for.
                My.Component.ApplicationManager.Application.ActiveDocument.UndoClear()
                My.Component.ApplicationManager.Application.ActiveDocument.Save()

            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            'Erreur
            Dim nEx As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", Me.GetType.ToString), ex)
            nEx.ErrorNumber = enuExceptionNumber.AU3x4819_InitComplete_Error
            'enregistrement du log
            Trace.TraceError("Error : " & nEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'remontée de l'erreur
            Throw nEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Mise en place de la trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Try

            'Tache commune à toutes les UAs 
            Dim sReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If sReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return sReadyState
            End If

            'Activation de l'application   
            My.Component.ApplicationManager.Activate()

            'Récupère le document repère
            sReadyState = My.Component.PreTest.GetDocument(Resources, oDocument, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If sReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return sReadyState
            End If

            'Vérification que le document est actif
            sReadyState = My.Component.PreTest.IsDocumentActive(Resources, oDocument)
            If sReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return sReadyState
            End If


            'Vérification des signets du deuxième document
            Dim bookmarks() As String = New String() {"e01", "e02", "s01", Resources.GetStringValue("Var_NameBookmark"), Resources.GetStringValue("Var_NameBookmark1"), Resources.GetStringValue("Var_NameBookmark2"), Resources.GetStringValue("Var_NameBookmark3")}
            ' Each check returns on the first non-Ok state, so later checks only run on a document
            ' that passed the earlier ones.
            sReadyState = My.Component.PreTest.IsBookmarkOK(Resources, oDocument, bookmarks)
            If sReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return sReadyState
            End If

            'Vérification qu'il n'y a pas plusieurs tables des matières
            sReadyState = My.Component.PreTest.CountTableOfContents(Resources, oDocument)
            If sReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return sReadyState
            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            'Erreur
            Dim nEx As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré-test de la classe : {0}", Me.GetType.ToString), ex)
            nEx.ErrorNumber = enuExceptionNumber.AU3x4819_PreTest_Error
            'enregistrement du log
            Trace.TraceError("Error : " & nEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'remontée de l'erreur
            Throw nEx
        Finally
            oDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' result is always replaced with a new Result before any check, so a caller never sees a
    ''' previous score.
    ''' </summary>
    Public Overloads Overrides Function [Test](ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        'Mise en place de la trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        Dim oCurrentDoc As Microsoft.Office.Interop.Word.Document = My.Component.ApplicationManager.Application.ActiveDocument()

        Dim nCount As Integer = 0
        Dim oField As Microsoft.Office.Interop.Word.Field = Nothing
        Dim oSource As Microsoft.Office.Interop.Word.Source = Nothing

        Try
            'Vérification du Bibliographie et du code de champ
            nCount = CountCitation(oCurrentDoc, oField)
            'Appel de la fonction CountCitation
            If nCount = 0 Then
                ' Every wrong answer scores 0 but still returns an Ok ready state; the outcome is
                ' carried by result.Message, and only exceptions signal a failure of the test
                ' itself.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            If nCount > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' A single field of QUOTE type gets its own message rather than being checked against
            ' the bibliography sources.
            If oField.Type = Microsoft.Office.Interop.Word.WdFieldType.wdFieldQuote Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'Vérification du champ de type citation
            If Not Me.SourceCitationOK(oCurrentDoc, oField, oSource) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Both XML checks are case-insensitive substring searches on the source XML, so the
            ' expected type and author only need to appear somewhere in it.
            If oSource.XML.ToLower.IndexOf(Resources.GetStringValue("Var_XMLSourceType").ToLower) = -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'Vérification de la composante "UnIne stance" (2 possibilités : Anonyme ou personne lambda)
            If oSource.XML.ToLower.IndexOf(Resources.GetStringValue("Var_XMLAuthor").ToLower) = -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'Bravo et Feu d'artifice
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            'Erreur
            Dim nEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            nEx.ErrorNumber = enuExceptionNumber.AU3x4819_Test_Error
            'enregistrement du log
            Trace.TraceError("Error : " & nEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'remontée de l'erreur
            Throw nEx
        Finally
            oCurrentDoc = Nothing
        End Try

        'Retour OK
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Mise en place de la trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Tache commune à toutes les UAs 
            Dim sReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            'Si la tache commune ne se déroule pas normalement
            If sReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Si l'erreur n'est pas liée à l'application
                If sReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.None Then
                    'On peut fermer les fichiers qui sont dans les répertoires 
                    Dim sCRReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    'Si la fermeture des fichiers se déroule mal
                    If sCRReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        'On retourne le résultat
                        Return sCRReadyState
                    End If
                End If
                'On retourne l'erreur rencontrée lors du lancement de la tache commune
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return sReadyState
            End If


            'Restauration des paramètre de l'utilisateur
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)


            'Fermeture des documents ouverts
            'Dans ce cas, tous les documents sauf le document de formation.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des fichiers Word hors travail
            sReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            'Teste du résultat de la fermeture
            If sReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                'On retourne le résultat
                Return sReadyState
            End If

            'Restauration des paramètres de l'application de l'utilisateur 
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)


            'On est obligé de fermer une deuxième fois les fichiers car il y aussi 
            '- des fichiers provenant des UAs
            '- tache commune ==> fichier dans template ( exemple _UA_Window.htm et _UA_Window.js)
            sReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            'Teste du résultat de la fermeture
            If sReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                'On retourne le résultat
                Return sReadyState
            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            'Erreur
            Dim nEx As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du testcomplete de la classe : {0}", Me.GetType.ToString), ex)
            nEx.ErrorNumber = enuExceptionNumber.AU3x4819_TestComplete_Error
            'enregistrement du log
            Trace.TraceError("Error : " & nEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'remontée de l'erreur
            Throw nEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "ExceptionNumber"
    ''' <summary>
    ''' Each phase and helper has its own number so a logged error identifies where it happened;
    ''' keep the values unique.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4819_PreInit_Error = 2022090
        AU3x4819_Init_Error = 2022091
        AU3x4819_InitComplete_Error = 2022092
        AU3x4819_PreTest_Error = 2022093
        AU3x4819_Test_Error = 2022094
        AU3x4819_TestComplete_Error = 2022095
        AU3x4819_CountCitation_Error = 2022096
        AU3x4819_SourceCitationOK_Error = 2022097
    End Enum
#End Region


#Region "Private"

    ''' <summary>
    '''     Vérifie que la source XML est conforme au type Livre et l'Auteur correspond à un lamdba
    ''' </summary>
    ''' <param name="oField">Field de type Citation contenant le tag de la source</param>
    ''' <param name="oDocument">Document ou est situé le field.</param>
    ''' <param name="oSource">Source XML qui se trouve parmi les source de la bibliographie du document. </param>
    ''' <returns>False si pas oField de type Citation</returns>
    Private Function SourceCitationOK(ByVal oDocument As Microsoft.Office.Interop.Word.Document, ByVal oField As Microsoft.Office.Interop.Word.Field, ByRef oSource As Microsoft.Office.Interop.Word.Source) As Boolean
        'Mise en place de la trace sur la fonction gestion d'erreur puis retourne le résultat
        TraceHelp.DebutTrace(Me.GetType.ToString, "SourceCitationOK")

        Try
            Dim nNumSources As Integer
            ' With no sources the loop does not run and False is returned with oSource left as
            ' passed in. When no tag matches, oSource is left holding the last source examined, so
            ' callers must rely on the return value, not on oSource.
            For nNumSources = 1 To oDocument.Bibliography.Sources.Count
                oSource = oDocument.Bibliography.Sources(nNumSources)
                ' Matching is by containment: the first source, in collection order, whose tag
                ' appears anywhere in the field code wins, ignoring case. For example a tag "Ab"
                ' would also match a code containing "Abc01".
                If oField.Code.Text.ToLower.IndexOf(oSource.Tag.ToLower) <> -1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "SourceCitationOK", "True")
                    Return True
                End If
            Next
            'S'il n'y a pas de source avec le meme champ dans la table des source
            TraceHelp.FinTrace(Me.GetType.ToString, "SourceCitationOK", "False")
            Return False
        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "SourceCitationOK")
            Throw
        Catch ex As Exception
            Dim nEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction SourceCitationOK du point : " + Me.GetType.ToString, ex)
            nEx.ErrorNumber = enuExceptionNumber.AU3x4819_SourceCitationOK_Error
            'enregistrement du log
            Trace.TraceError("Error : " & nEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "SourceCitationOK")
            Throw nEx
        End Try

    End Function
#End Region


End Class
