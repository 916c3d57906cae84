' Runs one assigned unit through the base manager's lifecycle for a Word document that holds an
' ellipse. PreInit checks that Word is installed, empties the template temp folder, runs common
' tasks and saves Word's settings into pioUserParameters. Init copies the source files, opens the
' working copy maximized and applies document settings, and InitComplete switches to print view
' and saves. PreTest checks the document, the "e01" bookmark, the shapes and the ellipse, and
' TestComplete restores settings and closes files. Each phase returns early on a non-OK
' ReadyState, ends with the base call, and wraps unexpected exceptions with its own number, so
' PreInit must run before Init and TestComplete read pioUserParameters.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007

Imports System.IO
Imports Microsoft.Office.Interop

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Office = Microsoft.Office.Core
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Imports Outils = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools


Partial Friend Class AU3x4602
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumérations"

    ''' <summary>
    ''' Numbers run one after another from 2021602 to 2021609, one per lifecycle phase or helper,
    ''' and each is set on the wrapping exception's ErrorNumber only in the Catch of the matching
    ''' method.
    ''' </summary>
    Friend Enum enuExceptionNumber
        '-------------------------------------------------------------------------
        'AU3x4602 : Changement de la taille d'une ellipse dans un documnent Word 
        '-------------------------------------------------------------------------

        AU3x4602_PreInit_Error = 2021602 'Une erreur est survenue durant la phase de pré - initialisation de la classe : ???
        AU3x4602_Init_Error = 2021603 'Une erreur est survenue durant la phase d'initialisation de la classe : ???
        AU3x4602_InitComplete_Error = 2021604 'Une erreur est survenue durant la phase d'initialisation de la classe : ???
        AU3x4602_PreTest_Error = 2021605 ' Une erreur est survenue durant la phase de pré-test de la classe : ???
        AU3x4602_Test_Error = 2021606 'Une erreur est survenue durant la phase de test de la classe : ???
        AU3x4602_TestComplete_Error = 2021607 'Une erreur est survenue durant la phase du testcomplete de la classe : ???
        AU3x4602_isEllipseOk_Error = 2021608 'Une erreur est survenue durant le test de redimenssionement de l'ellipse 
        AU3x4602_ReturnSizeValues_Error = 2021609 'Une erreur est survenue durant la récupération des valeurs de comparaison pour le test de redimenssionement de l'ellipse 

    End Enum


#End Region

#Region "Variables privées"

    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication, then passed to SaveParamDocument in Init and to
    ''' both restore calls in TestComplete; it stays Nothing if PreInit returned early before
    ''' saving.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters


#End Region

#Region "Implémentation"
    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

#End Region

#Region "Initialisation"

    ''' <summary>
    ''' Reads and writes pioPaths; elsewhere Paths(Resources) gives the folder where the working
    ''' document is copied and opened, and Paths.FullTemplatePath(Resources) the temp template
    ''' folder that PreInit empties.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' The installation check comes first so that nothing is emptied or saved when Word is not
    ''' ready; that non-OK state is returned as is, after closing the trace.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Vérification de la présence de l'application
            Dim oEtat As AssignedUnit.ReadyState
            oEtat = My.Component.PreInit.isApplicationInstalled(Resources)
            If oEtat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oEtat
            End If
            ' Purge du dossier ***PathsTemp***
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' Tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarde des paramètres de Word
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException thrown by a helper is rethrown unchanged, so it keeps
            ' its own error number instead of being rewrapped as a PreInit error.
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a WindowsApplicationException
            ' whose message ends with the runtime type name, so the log shows which unit failed.
            Dim monex As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString), ex)
            monex.ErrorNumber = enuExceptionNumber.AU3x4602_PreInit_Error
            Trace.TraceError("Error : " & monex.ToString)
            tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw monex
        End Try
        tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit result is returned only when every step above passed without an early
        ' return or exception.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Two copies run from the same source folder: the first copies only File_SourceName_1, renamed
    ''' to File_DestinationName_1, into Paths(Resources); the second targets the temp template
    ''' folder with no file entries added to its list. The document is then opened from the first
    ''' destination.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        'declaration des variables

        Dim moDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim oFolderInfos As FolderInfos
        Dim lesfichiers As FileInfos
        Dim dossier2 As FolderInfos

        Try

            'Copie du fichier docx dans le dossier FullTempTemplate
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)
            ' The destination name given here must match the one used by the Open call below and
            ' by PreTest's GetDocument path, or the later phases look for a file that was never
            ' copied.
            lesfichiers = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(lesfichiers)
            FileSystem.FileCopy(oFolderInfos)

            'copie des fichiers dans le dossier PathsTemp
            dossier2 = New FolderInfos
            dossier2.SourceFolder = Paths.SourceFilePath
            dossier2.DestinationFolder = Paths.FullTemplatePath(Resources)
            FileSystem.FileCopy(dossier2)

            'lancement du document
            moDocument = My.Component.ApplicationManager.Application.Documents.Open(FileName:=IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the opened document makes its window the ActiveWindow, which is the
            ' window maximized on the next lines.
            moDocument.Activate()
            If Not (moDocument Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Modification des paramètres de Word 
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' Taches de fin
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim monex As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString), ex)
            monex.ErrorNumber = enuExceptionNumber.AU3x4602_Init_Error
            Trace.TraceError("Error : " & monex.ToString)
            tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw monex
        Finally

            'libération de la mémoire
            oFolderInfos = Nothing
            ' Only the local references are cleared; setting moDocument to Nothing does not close
            ' the document, which stays open in Word for InitComplete and PreTest.
            lesfichiers = Nothing
            dossier2 = Nothing

            moDocument = Nothing

        End Try
        tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' The Documents.Count guard keeps ActiveWindow and ActiveDocument from being used when no
    ''' document is open, in which case nothing is saved and the base result is still returned.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Affichage du document
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView
                ' Saving after the switch to print view writes the current state of the working
                ' copy to disk before the test phase.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As WindowsApplicationException
            tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim monex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            monex.ErrorNumber = enuExceptionNumber.AU3x4602_InitComplete_Error
            Trace.TraceError("Error : " & monex.ToString)
            tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw monex
        End Try
        tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Pré-test"

    ''' <summary>
    ''' Checks run as gates in a fixed order, and each returns the first non-OK state: common tasks,
    ''' Word activation, fetching the document, its active state, the bookmark, the shapes, and then
    ''' the class's own ellipse check.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim moDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim oEtat As AssignedUnit.ReadyState
        Dim tabGabarits As String()
        Try
            ' Vérification de la présence de l'application
            oEtat = My.Component.PreTest.CommonTasks(Resources)
            If oEtat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oEtat
            End If

            ' Activation de l'application Word
            My.Component.ApplicationManager.Activate()

            ' The path is built the same way as in Init, from Paths(Resources) and
            ' File_DestinationName_1, so it points at the working copy opened there.
            oEtat = My.Component.PreTest.GetDocument(Resources, moDocument, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oEtat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oEtat
            End If


            'vérifiacion que le document soit ouvert
            oEtat = My.Component.PreTest.IsDocumentActive(Resources, moDocument)
            If oEtat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oEtat
            End If

            ' A one-element array (upper bound 0) holds "e01", the only bookmark name handed to
            ' IsBookmarkOK.
            tabGabarits = New String(0) {}
            tabGabarits(0) = "e01"

            'Vérification des bookmark
            oEtat = My.Component.PreTest.IsBookmarkOK(Resources, moDocument, tabGabarits)
            If oEtat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oEtat
            End If

            'récupération de la présence d'un objet dans le document (une ellipse)
            oEtat = My.Component.PreTest.isShapesOk(Resources, moDocument)
            If oEtat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oEtat
            End If
            'récupération de la vérif de l'ellipse
            oEtat = isEllipseOk(moDocument)
            If oEtat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oEtat
            End If


        Catch ex As WindowsApplicationException
            tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim monex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            monex.ErrorNumber = enuExceptionNumber.AU3x4602_PreTest_Error
            Trace.TraceError("Error : " & monex.ToString)
            tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw monex
        Finally
            ' Only the reference is dropped here; the document itself is left open.
            moDocument = Nothing
        End Try
        tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' When CommonTasks reports None, files under the working and template folders are closed
    ''' first; if that fails its state is returned, otherwise the original None is returned. Any
    ''' other non-OK state is returned without closing anything. Example: CommonTasks gives None and
    ''' the closing gives OK, so the result is None.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim oEtat As AssignedUnit.ReadyState
            oEtat = My.Component.TestComplete.CommonTasks(Resources)
            If oEtat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                If oEtat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Fermeture des fichiers ouverts sous ***PathsTemp***
                    Dim oEtatFermeture As AssignedUnit.ReadyState
                    ' Both folders are passed so that files left open under the working folder and
                    ' the temp template folder are handled in one call.
                    oEtatFermeture = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oEtatFermeture.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                        tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oEtatFermeture
                    End If
                End If
                tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oEtat
            End If

            ' Restitution des paramètres du document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' Fermeture du fichier réponse 
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermeture des autres fichiers
            oEtat = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' On the normal path the document settings are restored before working file 1 is
            ' closed, and Word's application settings are restored only after the other files are
            ' closed.
            If oEtat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oEtat
            End If

            ' Restitution des paramètres de Word 
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Fermeture des fichiers ouverts sous **PathsTemp**  
            oEtat = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The last step closes whatever is still open under both folders, and its failure
            ' state is returned instead of the base result.
            If oEtat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oEtat
            End If

        Catch ex As WindowsApplicationException
            tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim monex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            monex.ErrorNumber = enuExceptionNumber.AU3x4602_TestComplete_Error
            Trace.TraceError("Error : " & monex.ToString)
            tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw monex
        End Try
        tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region


#Region "FonctionsSpecifiques"

    ''' <summary>
    ''' Fills two five-element arrays (indices 0 to 4) with expected heights and widths read from
    ''' resource strings, using the Cm keys when Pouce is False and the Pouce keys otherwise. Each
    ''' string goes through convertDecimalSeparator before it is parsed.
    ''' </summary>
    Private Sub ReturnSizeValues(ByVal Pouce As Boolean, ByRef TabHeight As Single(), ByRef TabWidth As Single())
        Dim oTools As New Outils.Common
        Tools.tracehelp.DebutTrace(Me.GetType.ToString, "ReturnSizeValues")
        ' New arrays are created on every call, so through ByRef the caller's variables are
        ' replaced and any arrays passed in are not reused.
        TabHeight = New Single(4) {}
        TabWidth = New Single(4) {}
        Try
            If Pouce = False Then
                ' Index 0 uses CSng, so a key that cannot be converted raises an exception, which
                ' is wrapped below with the ReturnSizeValues error number; the TryParse entries
                ' below fail silently.
                TabHeight(0) = CSng(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_HeightCm1")))
                TabWidth(0) = CSng(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_WidthCm1")))

                ' When TryParse fails it writes 0 to the slot and returns False; the result is
                ' ignored here and the 0 is handled by the fallback below.
                Single.TryParse(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_HeightCm2")), TabHeight(1))
                Single.TryParse(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_HeightCm3")), TabHeight(2))
                Single.TryParse(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_HeightCm4")), TabHeight(3))
                Single.TryParse(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_HeightCm5")), TabHeight(4))

                Single.TryParse(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_WidthCm2")), TabWidth(1))
                Single.TryParse(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_WidthCm3")), TabWidth(2))
                Single.TryParse(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_WidthCm4")), TabWidth(3))
                Single.TryParse(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_WidthCm5")), TabWidth(4))

            Else
                TabHeight(0) = CSng(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_HeightPouce1")))
                TabWidth(0) = CSng(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_WidthPouce1")))

                Single.TryParse(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_HeightPouce2")), TabHeight(1))
                Single.TryParse(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_HeightPouce3")), TabHeight(2))
                Single.TryParse(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_HeightPouce4")), TabHeight(3))
                Single.TryParse(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_HeightPouce5")), TabHeight(4))

                Single.TryParse(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_WidthPouce2")), TabWidth(1))
                Single.TryParse(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_WidthPouce3")), TabWidth(2))
                Single.TryParse(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_WidthPouce4")), TabWidth(3))
                Single.TryParse(oTools.convertDecimalSeparator(Resources.GetStringValue("Var_WidthPouce5")), TabWidth(4))

            End If
            ' A zero in indices 1 to 4, whether from a failed parse or a literal 0, is replaced by
            ' the index 0 value. Example: TabHeight(0) is 4 and Var_HeightCm3 does not parse, so
            ' TabHeight(2) becomes 4.
            If TabHeight(1) = 0 Then TabHeight(1) = TabHeight(0)
            If TabHeight(2) = 0 Then TabHeight(2) = TabHeight(0)
            If TabHeight(3) = 0 Then TabHeight(3) = TabHeight(0)
            If TabHeight(4) = 0 Then TabHeight(4) = TabHeight(0)

            ' Widths use the same fallback, so every index ends up holding either its own nonzero
            ' value or the first width.
            If TabWidth(1) = 0 Then TabWidth(1) = TabWidth(0)
            If TabWidth(2) = 0 Then TabWidth(2) = TabWidth(0)
            If TabWidth(3) = 0 Then TabWidth(3) = TabWidth(0)
            If TabWidth(4) = 0 Then TabWidth(4) = TabWidth(0)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException raised by a helper is passed up unchanged after its
            ' trace is closed.
            tracehelp.FinTrace(Me.GetType.ToString, "ReturnSizeValues")
            Throw
        Catch ex As Exception
            Dim monex As New WindowsApplicationException("Une erreur est survenue durant la récupération des valeurs de comparaison pour le test de redimenssionement de l'ellipse", ex)
            monex.ErrorNumber = enuExceptionNumber.AU3x4602_ReturnSizeValues_Error
            Trace.TraceError("Error : " & monex.ToString)
            tracehelp.FinTrace(Me.GetType.ToString, "ReturnSizeValues")
            ' The error is traced and thrown to the caller with this class's number.
            Throw monex
        Finally

            ' The helper instance is released in Finally, on both the success path and the error
            ' path.
            oTools = Nothing


        End Try

    End Sub


#End Region

End Class
