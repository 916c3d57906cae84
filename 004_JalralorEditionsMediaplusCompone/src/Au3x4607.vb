Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.ComponentTools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common

#Region "AU3x4607"

''' <summary>Classe du script du collatage.</summary>
''' <remarks>Permet de vérifier le bon insertion et positionnement d'une image.</remarks>
Partial Class AU3x4607
    Inherits V1.AssignedUnit.Manager

#Region "Property"

#Region "Public"

    ''' <summary>
    ''' Identifiant du script
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Parametre de l'application à garder pour le restaurer après le test.
    ''' </summary>
    ''' <remarks></remarks>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Protected"
    ''' <summary>Helper permettant d'accéder aux méthodes suivantes :
    '''   Chemin du dossier de la source 
    '''   Chemin du dossier de destination
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows the base property and casts the base field to this component's Paths
            ' type, so TemplatePath and FullTemplatePath with Resources are available. The
            ' getter and setter share the one base field.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#End Region

#Region "Sub"

#Region "Public"

#Region "AssignedUnitsManagerOverride"

#Region "PreInit"

    ''' <summary>Permet de préparer le test.</summary>
    ''' <remarks>Le contrôle d'entrée du paquetage se fait déjà ici.</remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit, including early returns and each catch, calls FinTrace itself to pair
        ' with this DebutTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '----- Des fichiers nécessaires au test sont-ils présents ? -----
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Any state other than Prerequisite_Good goes back to the caller as is. The
            ' working folder is then not emptied and the user settings are not saved.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return oReadyState
            End If

            '----- Le dossier de travail ne comporte que les fichiers de la source -----
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            '----- Le test est sur le langage ? -----
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            '---- Sauvegarde des paramètres ----
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown unchanged rather than wrapped a second time.
            Throw

        Catch ex As Exception

            '----- Gestion de l'exception -----
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Error numbers come from enuExceptionNumber, starting at 2021687 for PreInit and
            ' rising by one per member in declaration order (Init 2021688, PreTest 2021690,
            ' isPreTest607Ok 2021695). Inserting a member anywhere but the end shifts every
            ' later number.
            oEx.ErrorNumber = enuExceptionNumber.AU3x4607_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step passed; the base class gives the final state.
        Return MyBase.PreInit

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Initialisation 
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Declared outside Try so the Finally block can clear it.
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oFile As Client.Plugin.Base.Component.FileInfos
        Dim oFiles As Client.Plugin.Base.Component.FolderInfos
        Dim oFullFiles As Client.Plugin.Base.Component.FolderInfos

        Try

            '----- Copie du contenu du dossier source vers le dossier de travail et du dossier source vers le dossier de travaille ----

            '--- Generation de la structure pour le dossier de travail ---
            oFiles = New Client.Plugin.Base.Component.FolderInfos

            oFiles.SourceFolder = Paths.SourceFilePath
            ' The document opened below and the one PreTest looks up are both built from
            ' TemplatePath plus File_DestinationName_1, so this folder, that resource key and
            ' both path builders must stay in step.
            oFiles.DestinationFolder = Paths(Resources)

            ' Only this one file goes to TemplatePath, copied from File_SourceName_1 and saved
            ' under File_DestinationName_1.
            oFile = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFiles.FileInfosList.Add(oFile)

            '--- Copie du contenu du dossier source vers le dossier de travail ---
            FileSystem.FileCopy(oFiles)

            ' No FileInfosList entry is added here, unlike oFiles. PreInit emptied
            ' FullTemplatePath beforehand, so that folder holds only what this copy brings.
            oFullFiles = New Client.Plugin.Base.Component.FolderInfos

            oFullFiles.SourceFolder = Paths.SourceFilePath
            oFullFiles.DestinationFolder = Paths.FullTemplatePath(Resources)

            '----- Copie du contenu du dossier source vers le dossier de travaille -----
            FileSystem.FileCopy(oFullFiles)

            '----- Ouverture du fichier du dossier de travaille ----
            document = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFiles.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating first makes ActiveWindow on the next lines refer to this document.
            document.Activate()

            '----- Positionnement de la fenetre active à Maximiser
            If Not document Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            '---- Préparation de l'application Word pour certaine action ----
            My.Component.Init.SaveParamDocument(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception

            '----- Gestion de l'exception -----
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4607_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw oEx

        Finally
            ' Only the local references are cleared here. The document stays open in Word for
            ' the later phases, and TestComplete closes it.
            oFiles = Nothing
            oFile = Nothing
            oFullFiles = Nothing
            document = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init
    End Function

#End Region

#Region "InitComplete"

    ''' <summary>Traitements à effectuer avant le lancement du processus d'analyse.</summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            '----- Si un document est OUVERT, on doit revenir en mode IMPRESSION et se mettre en haut -----
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                ' Print view with picture placeholders turned off. The document is saved after
                ' these view changes.
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders = False
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

            '---- Désactive la correction automatique ----
            My.Component.ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = False
            ' Spelling and grammar marks are hidden on the active document only.
            My.Component.ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = False

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception

            '----- Gestion de l'exception -----
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4607_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

#End Region

#Region "PreTest"
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim document As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            '----- Vérification que les préreqis sont correctement présent pour l'application script -----
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return oReadyState
            End If

            '----- Popup d'application -----
            My.Component.ApplicationManager.Activate()

            '---- Récupération du document à traiter ----
            oReadyState = My.Component.PreTest.GetDocument(Resources, document, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            ' GetDocument fills document by reference. Its path is built exactly as in Init,
            ' so both must keep pointing to the same file.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

            '----- Vérification que le déclarent existe -----
            oReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)

            ' Each check below runs only if the one before returned Prerequisite_Good, and the
            ' first failing state is returned.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

            '----- Vérification que les points de la source respectent la demande -----

            '--- Recherche du Bookmark a l'interieur de l'objet ---
            Dim oBookmarksToFind As String() = New String() {"e01", "s01"}

            ' Both bookmarks, e01 and s01, are looked up in the document; their names must
            ' match those in the exercise file.
            oReadyState = My.Component.PreTest.IsBookmarkOK(Resources, document, oBookmarksToFind)

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

            '----- Verification de la présence de forme -----
            oReadyState = My.Component.PreTest.isShapesOk(Resources, document)

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

            '----- Vérification de la position de la forme -----
            oReadyState = isPreTest607Ok(document)

            ' Last prerequisite check. Only when it passes does PreTest fall through to the
            ' base result.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception

            '----- Gestion de l'exception -----
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4607_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw oEx

        Finally
            ' Clears the local reference only; the document itself is not closed here.
            document = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function

#End Region

#Region "Test"

    '-----[NON UTILISE]-----
#End Region

#Region "TestComplete"

    ''' <summary>Permet de finir le test.</summary>
    ''' <remarks>Ferme les fichiers et remet les paramètres de word comme avant le test.</remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            '----- Vérification que les prérequis sont correctement présent pour l'application du script -----
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' Common prerequisites must pass before any settings are restored or files closed.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then

                '----- Fermeture du document -----
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.None Then
                    ' On Prerequisite_Fail, files in both working folders are closed before
                    ' returning. Any other non-good state returns without closing anything.
                    Dim oReadyState2 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

                    If oReadyState2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        ' A failure while closing replaces the original state in the value
                        ' returned to the caller.
                        Return oReadyState2

                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState

            End If

            '----- Restauration des paramètres du document ----
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            '----- Fermeture de Word ----
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' If closing the other files fails, the method returns before
            ' RestoreParamApplication and before the final folder close. In that case the
            ' application settings saved in PreInit are not restored.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState

            End If

            '---- Restauration des paramètres ----
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '----- Fermeture du document -----
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

            ' Final close of both working folders, run after the application settings are
            ' back.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState

            End If


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception

            '----- Gestion de l'exception -----
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4607_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function

#End Region

#End Region

#End Region

#Region "Private"

#Region "Traitement"

#Region "isCorrectStyle"

    ''' <summary>Permet de savoir si le style appliqué à une shapes est le style désiré.</summary>
    ''' <param name="Shape">La shape à tester.</param>
    ''' <returns>True si le style est correcte sinon false.</returns>
    ''' <remarks>Modification dans le fichier mediaplus.xml à la section : 607</remarks>
    Private Function isCorrectStyle(ByVal Shape As Object) As Boolean

        ' Starts True, and any mismatch turns it False. Every property is still read after a
        ' mismatch, so all of them must be readable on the shape.
        Dim bCorrectStyle As Boolean = True
        Dim oCommon As Tools.Common = New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrectStyle")

        Try

            '--- Récupération de la shape comme inline ---
            If TypeOf (Shape) Is Microsoft.Office.Interop.Word.Shape Then

                '----- Test en fonction de la forme -----
                With CType(Shape, Microsoft.Office.Interop.Word.Shape).Line
                    ' Each expected value is resource text passed through
                    ' convertDecimalSeparator, then CSng, which parses with the current
                    ' culture. The comparison is exact equality with what Word reports, so the
                    ' resource must hold that exact value.
                    If .Weight <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_LineWeight"))) Then bCorrectStyle = False
                    ' Line dash and line style have fixed expectations, solid and single, and
                    ' are not read from resources.
                    If .DashStyle <> Microsoft.Office.Core.MsoLineDashStyle.msoLineSolid Then bCorrectStyle = False
                    If .Style <> Microsoft.Office.Core.MsoLineStyle.msoLineSingle Then bCorrectStyle = False
                    If .Transparency <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_LineTransparency"))) Then bCorrectStyle = False
                End With
                With CType(Shape, Microsoft.Office.Interop.Word.Shape).Shadow
                    If .ForeColor.RGB <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_ShadowRGB"))) Then bCorrectStyle = False
                    If .Style <> Microsoft.Office.Core.MsoShadowStyle.msoShadowStyleOuterShadow Then bCorrectStyle = False
                    If .Transparency <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_ShadowTransparency"))) Then bCorrectStyle = False
                    ' The shadow must not rotate with the shape; any other value fails the
                    ' style.
                    If .RotateWithShape <> False Then bCorrectStyle = False
                    If .Blur <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_ShadowBlur"))) Then bCorrectStyle = False
                End With

                ' The trace records the style result before returning.
                System.Diagnostics.Trace.TraceInformation("Retour : " & bCorrectStyle.ToString)

                TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectStyle", "bCorrectStyle")
                Return bCorrectStyle

                '--- Récupération de la shape comme inline ---
            ElseIf TypeOf (Shape) Is Microsoft.Office.Interop.Word.InlineShape Then

                '----- Test en fonction de la forme -----
                With CType(Shape, Microsoft.Office.Interop.Word.InlineShape).Line
                    If .Weight <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_LineWeight"))) Then bCorrectStyle = False
                    If .DashStyle <> Microsoft.Office.Core.MsoLineDashStyle.msoLineSolid Then bCorrectStyle = False
                    If .Style <> Microsoft.Office.Core.MsoLineStyle.msoLineSingle Then bCorrectStyle = False
                    If .Transparency <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_LineTransparency"))) Then bCorrectStyle = False
                End With
                With CType(Shape, Microsoft.Office.Interop.Word.InlineShape).Shadow
                    If .ForeColor.RGB <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_ShadowRGB"))) Then bCorrectStyle = False
                    If .Style <> Microsoft.Office.Core.MsoShadowStyle.msoShadowStyleOuterShadow Then bCorrectStyle = False
                    If .Transparency <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_ShadowTransparency"))) Then bCorrectStyle = False
                    If .RotateWithShape <> False Then bCorrectStyle = False
                    If .Blur <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_ShadowBlur"))) Then bCorrectStyle = False
                End With

            End If

            ' The Shape and InlineShape branches must check the same properties against the
            ' same resource keys. If the argument is neither type, no property is read and
            ' True is returned.
            TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectStyle", "bCorrectStyle")
            Return bCorrectStyle

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectStyle")

            Throw

        Catch ex As Exception

            '----- Gestion de l'exception -----
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification du style appliqué à une shape", ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4607_isCorrectStyle_Error
            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectStyle", "False")

            ' Any exception other than WindowsApplicationException is logged and reported as a
            ' wrong style (False) instead of being thrown.
            Return False

        Finally
            oCommon = Nothing

        End Try

    End Function

#End Region

#Region "isPictureCrop"

    ''' <summary>Permet de savoir si la forme est rognée ou non.</summary>
    ''' <param name="Shape">La shape à tester.</param>
    ''' <returns>True si la forme est rognée</returns>
    ''' <remarks>Modification dans le fichier mediaplus.xml à la section : 608</remarks>
    Private Function isPictureCrop(ByVal Shape As Object) As Boolean

        ' Starts True and becomes False only when all four crop values are exactly 0. For
        ' example, CropLeft 0 with CropTop 3.5 counts as cropped. A shape of neither type also
        ' returns True.
        Dim bPictureCrop As Boolean = True

        TraceHelp.DebutTrace(Me.GetType.ToString, "isPictureCrop")

        Try

            '--- Récupération de la shape comme inline ---
            If TypeOf (Shape) Is Microsoft.Office.Interop.Word.Shape Then

                '----- Test en fonction de la forme -----
                With CType(Shape, Microsoft.Office.Interop.Word.Shape).PictureFormat
                    ' And evaluates all four crop properties, even after one of them is
                    ' non-zero.
                    If .CropLeft = 0 And _
                        .CropRight = 0 And _
                        .CropTop = 0 And _
                        .CropBottom = 0 Then bPictureCrop = False
                End With

                TraceHelp.FinTrace(Me.GetType.ToString, "isPictureCrop", "bPictureCrop")
                ' Inside the Shape branch the result is returned directly.
                Return bPictureCrop

                '--- Récupération de la shape comme inline ---
            ElseIf TypeOf (Shape) Is Microsoft.Office.Interop.Word.InlineShape Then

                '----- Test en fonction de la forme -----
                With CType(Shape, Microsoft.Office.Interop.Word.InlineShape).PictureFormat
                    If .CropLeft = 0 And _
                        .CropRight = 0 And _
                        .CropTop = 0 And _
                        .CropBottom = 0 Then bPictureCrop = False
                End With

            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "isPictureCrop", "bPictureCrop")
            Return bPictureCrop

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "isPictureCrop")

            Throw

        Catch ex As Exception

            '----- Gestion de l'exception -----
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification du rognage de l'image pour le point 607", ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4607_isPictureCrop_Error
            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "isPictureCrop", "True")

            ' Unexpected errors are logged and counted as cropped (True) rather than thrown.
            Return True

        End Try

    End Function

#End Region

#End Region

#End Region

#End Region

#Region "Tools"

    ''' <summary>Liste des numéros d'erreur possible par cette classe.</summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber

        ''' <summary>Permet de définir l'erreur dans la phase de préinitialisation.</summary>
        ''' <remarks>Valeurs possibles entre 2021687 et 2021717</remarks>
        AU3x4607_PreInit_Error = 2021687

        ''' <summary>Permet de définir l'erreur dans la phase d'initialisation du test.</summary>
        ''' <remarks>Valeurs possibles entre 2021687 et 2021717</remarks>
        AU3x4607_Init_Error

        ''' <summary>Permet de définir l'erreur dans la fin de la phase d'initialisation du test.</summary>
        ''' <remarks>Valeurs possibles entre 2021687 et 2021717</remarks>
        AU3x4607_InitComplete_Error

        ''' <summary>Permet de définir l'erreur dans la phase de test du pretest.</summary>
        ''' <remarks>Valeurs possibles entre 2021687 et 2021717</remarks>
        AU3x4607_PreTest_Error

        ''' <summary>Permet de définir l'erreur pendant l'exécution du test.</summary>
        ''' <remarks>Valeurs possibles entre 2021687 et 2021717</remarks>
        AU3x4607_Test_Error

        ''' <summary>Permet de définir l'erreur pendant le test complet.</summary>
        ''' <remarks>Valeurs possibles entre 2021687 et 2021717</remarks>
        AU3x4607_TestComplete_Error

        ''' <summary>Permet de définir l'erreur pendant le test de l'insertion de la shape.</summary>
        ''' <remarks>Valeurs possibles entre 2021687 et 2021717</remarks>
        AU3x4607_isCorrectStyle_Error

        ''' <summary>Permet de définir l'erreur pendant le test de l'insertion de la shape.</summary>
        ''' <remarks>Valeurs possibles entre 2021687 et 2021717</remarks>
        AU3x4607_isPictureCrop_Error

        ''' <summary>Permet de définir l'erreur pendant le test du déclarant.</summary>
        ''' <remarks>Valeurs possibles entre 2021687 et 2021717</remarks>
        AU3x4607_isPreTest607Ok_Error

    End Enum

#End Region

End Class

#End Region
