Option Explicit On

Imports System.IO
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.Serialization

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools

Imports Microsoft.Office.Core


Friend Class AU2x4203
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    '---------------------------------------------------------------------------
    '   PRIVATE TYPE
    '---------------------------------------------------------------------------
#Region "Private Type"

#End Region

    '---------------------------------------------------------------------------
    '   PRIVATE DATAS
    '---------------------------------------------------------------------------
#Region "Private Datas"
    ' Définir ici les variables privées
    Private pioUserParameters As UserParameters
#End Region


    '---------------------------------------------------------------------------
    '   ENUMERATIONS
    '---------------------------------------------------------------------------
#Region "Enumerations"

    ' Définir ici toutes les enumerations de la classe
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Numbers run consecutively from 2031528 in declaration order, one per phase. Inserting a
        ''' member shifts every number after it.
        ''' </summary>
        AU2x4203_PreInit_Error = 2031528
        AU2x4203_Init_Error
        AU2x4203_InitComplete_Error
        AU2x4203_PreTest_Error
        AU2x4203_Test_Error
        AU2x4203_TestComplete_Error
        AU2x4203_IsTextRewrite_Error
    End Enum

#End Region

    '---------------------------------------------------------------------------
    '   CONSTANTS
    '---------------------------------------------------------------------------
#Region "Constants"
#End Region

    '---------------------------------------------------------------------------
    '   CONSTRUCTORS
    '---------------------------------------------------------------------------
#Region "Constructors"

#End Region

    ''---------------------------------------------------------------------------
    ''   DESTRUCTORS
    ''---------------------------------------------------------------------------
#Region "Desctructors"
#End Region

    '---------------------------------------------------------------------------
    '   PROPERTIES
    '---------------------------------------------------------------------------
#Region "Properties"
    ''' <summary>Guid de l'unité assignée</summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>Tools.path to find 'xml' files</summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows, not Overrides: code that holds a Manager reference reaches the base member,
            ' not this property.
            Return Me.pioPaths
        End Get

        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

    '---------------------------------------------------------------------------
    '   PUBLIC METHODS : OVERRIDE AssignedUnit.Manager		
    '---------------------------------------------------------------------------
#Region "Public Methods : Override AssignedUnit.Manager "

    ' Ces méthodes ont besoin de traiter à un stade précis le modèle objet
    ' de l'application. Ils n'interviennent pas sur la mise en place de 
    ' l'environnement de la classe AssignedUnit.Manager.

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' <para>Permet de vérifier si le projet est installé sur le poste cliet</para>
    ''' </summary>
    ''' 
    ''' <value></value>
    ''' <returns>Retourne <b>AssignedUnit.ReadyState</b> initialisé</returns>
    ''' 
    ''' <remarks></remarks>
    ''' --------------------------------------------------------------------------
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' On vérifie que PowerPoint est installé
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = _
                                                        My.Component.PreInit.isApplicationInstalled(Me.Resources)
            '
            If (oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return oReadyState
            End If

            '  Vider le dossier Template Enistore
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' On vérifie qu'aucune boite de dialogue n'est ouverte
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            '
            If (oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return oReadyState
            End If

            ' Taches dans le cadre de la phase preinit => Definies par le component
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Sauvegarde des paramètres utilisateur de l'application
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)


        Catch oExc As WindowsApplicationException

            ' On a rencontre une erreur gérée, 
            ' on transmet l'info à l'AU

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' Already-wrapped errors are rethrown with Throw so their stack trace is kept. Any
            ' other error is wrapped below with this phase's number and traced. Every phase
            ' follows this pattern.
            Throw

        Catch oExc As System.Exception

            ' Erreur non gérée

            ' Creation de l'erreur.
            Dim oWinAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - " & _
                                                "initialisation de la classe : " & Me.GetType.ToString, oExc)
            oWinAppExc.ErrorNumber = CInt(enuExceptionNumber.AU2x4203_PreInit_Error)

            Diagnostics.Trace.TraceError("Error : " & oWinAppExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' Dans les deux cas, on lance une exeption de type WindowsApplicationException.

            Throw oWinAppExc

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Only reached when both checks return Ok. pioUserParameters is filled just before and is
        ' used again by Init and TestComplete; when PreInit returns early it stays Nothing.
        Return MyBase.PreInit()
    End Function

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' <para>Méthode éxécutées juste avant que le message [ExecStepInit] soit envoyer vers le navigateur.
    ''' Cette phase permet de preparer l'environnement de l'unité assignée (ex : créer instancier 
    ''' un objet Application, ouvrir des présentations, créer des préferences,...)</para>
    ''' </summary>
    ''' 
    ''' <value></value>
    ''' <returns>Retourne <b>AssignedUnit.ReadyState</b> initialisé</returns>
    ''' 
    ''' <remarks></remarks>
    ''' --------------------------------------------------------------------------
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim oFolderToEmpty As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' The source file is copied under its destination name into Paths(Resources). PreTest
            ' and IsTextRewrite build their paths from the same folder.
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            'SI aucune erreur => Copy de tous les fichiers
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            My.Component.ApplicationManager.Application.Activate()

            ' The flags are ReadOnly, Untitled and WithWindow. The copy opens editable, under its
            ' own file name and in a window, so the FileSave in InitComplete writes back to it.
            oPresentation = CType(My.Component.ApplicationManager.Application.Presentations.Open( _
                Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), _
                MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue) _
                                             , Microsoft.Office.Interop.PowerPoint.Presentation)

            ' The window is maximized only when Open returned a presentation.
            If Not (oPresentation Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' SaveParamPresentation : ATTENTION, ne pas appeler cette methode apres avoir modifie l'affichage car ces valeurs ne sont plus valides
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)


        Catch oExc As WindowsApplicationException

            ' On a rencontre une erreur gérée, 
            ' on transmet l'info à l'AU

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch oExc As System.Exception

            ' Erreur non gérée

            ' Creation de l'erreur.
            Dim oWinAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'" & _
                                                "initialisation de la classe : " & Me.GetType.ToString, oExc)
            oWinAppExc.ErrorNumber = CInt(enuExceptionNumber.AU2x4203_Init_Error)

            Diagnostics.Trace.TraceError("Error : " & oWinAppExc.ToString)


            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            ' Dans les deux cas, on lance une exeption de type WindowsApplicationException.
            Throw oWinAppExc
        Finally
            ' Only the local references are dropped; the presentation stays open for the next
            ' phases.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderToEmpty = Nothing
            oPresentation = Nothing
        End Try

        ' Permet d'associer un comportement par défaut lorsqu'un message
        ' arrive en provenance du navigateur.

        ' Attention, il faut appeler cette sub pour que l'environnement 
        ' soit correctement initialisé.

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' <para>Méthode éxécutées juste avant que le message [ExecStepInitComplete] soit envoyer vers le 
    ''' navigateur. Cette phase permet de terminer la mise en place de l'environnement de l'uA
    ''' (ex : positionner la présentations, les diapositives, les shapes à un endroit donnée,...)</para>
    ''' </summary>
    ''' 
    ''' <value></value>
    ''' <returns>Retourne <b>AssignedUnit.ReadyState</b> initialisé</returns>
    ''' 
    ''' <remarks></remarks>
    ''' --------------------------------------------------------------------------
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try


            ' With no open presentation, preparation and saving are skipped and the phase still
            ' completes. Slide 3 here matches the slide graded in Test.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                '# Prepare Presentation
                My.Component.InitComplete.CommonTasks(oPresentation:=My.Component.ApplicationManager.Application.ActivePresentation)
                '# Prepare View
                My.Component.InitComplete.ActiveSlide(iView:=Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, _
                                                    iNumActiveSlide:=3, _
                                                    bZoom:=True)
                '# Prepare Shapes
                My.Component.InitComplete.TagShapes(oPresentation:=My.Component.ApplicationManager.Application.ActivePresentation, _
                                                    iNumSlide:=3, _
                                                    bGroup:=False)

                ' On sauvegarde la présentation
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch oExc As WindowsApplicationException

            ' On a rencontre une erreur gérée, 
            ' on transmet l'info à l'AU

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch oExc As System.Exception

            ' Erreur non gérée
            Dim oWinAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation " & _
                                                "de la classe : " & Me.GetType.ToString, oExc)
            oWinAppExc.ErrorNumber = CInt(enuExceptionNumber.AU2x4203_InitComplete_Error)

            Diagnostics.Trace.TraceError("Error : " & oWinAppExc.ToString)

            ' Dans les deux cas, on lance une exeption de type WindowsApplicationException.

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw oWinAppExc

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' <para>Méthode éxécutées juste avant que le message [ExecStepPrevalidate] soit envoyer vers le
    ''' navigateur. Cette phase permet de vérifier si l'uA est éxécutable (ex: le fichier utiliser lors de 
    ''' la phase d'initialisation existe toujours...)</para>
    ''' </summary>
    ''' 
    ''' <value></value>
    ''' <returns>Retourne <b>AssignedUnit.ReadyState</b> initialisé</returns>
    ''' 
    ''' <remarks></remarks>
    ''' --------------------------------------------------------------------------
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' 1) Vérifier si PowerPoint est actuellement en cours d'éxécution
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = _
                                                My.Component.PreTest.CommonTasks(Me.Resources)

            ' Each check returns the first non-Ok state, and the checks after it are skipped.
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return oReadyState
            End If

            ' 2) Mettre PowerPoint au premier plan
            My.Component.ApplicationManager.Activate()

            ' The path is rebuilt from the same folder and File_DestinationName_1 resource used in
            ' Init, so the two must stay in step.
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, _
                                                                oPresentation, _
                                                                Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return oReadyState
            End If

            ' 3) Vérifier si la présentation est active
            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)

            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return oReadyState
            End If

            '4) Présence d'un Tag JALRALOR2
            oReadyState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)

            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return oReadyState
            End If

            '5) Nombre de slides ==5
            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 5)

            ' The exercise must have exactly 5 slides. Test reads slide 3 by index without
            ' checking the count itself.
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return oReadyState
            End If

        Catch oExc As WindowsApplicationException

            ' On a rencontre une erreur gérée, 
            ' on transmet l'info à l'AU

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch oExc As System.Exception

            ' Erreur non gérée

            ' Creation de l'erreur.
            Dim oWinAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oExc)
            oWinAppExc.ErrorNumber = CInt(enuExceptionNumber.AU2x4203_PreTest_Error)

            Diagnostics.Trace.TraceError("Error : " & oWinAppExc.ToString)

            ' Dans les deux cas, on lance une exeption de type WindowsApplicationException.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw oWinAppExc

        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode retournant le score final
    ''' </summary>
    ''' <param name="result">Contient le resultat du test, le score est initialisé à 0</param>
    ''' <returns>Retourne le <list type="bullet">
    ''' <item>Resultat du test</item>
    ''' <item>Etat d'éxecution de la méthode Test(ReadyState)</item>
    ''' </list></returns>
    ''' 
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTag As New Tag
        Dim oTagShape_Texte_10, oTagShape_Texte_8 As New Tag.ShapeState
        Dim oTextRange As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Creation du resultat.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Recuperation de la presentation active
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' Both tagged shapes must exist on slide 3 before any ShapeIndex is used. Only the
            ' JALRALOR2 shape's text is graded below.
            oTagShape_Texte_10 = oTag.CheckPresentationShape(oPresentation, 3, "JALRALOR1", False)
            oTagShape_Texte_8 = oTag.CheckPresentationShape(oPresentation, 3, "JALRALOR2", False)


            '1) Si page 3 : l'un ou l'autre des tags n'est pas present => 0/100
            If oTagShape_Texte_10.LessShape Or oTagShape_Texte_8.LessShape Then

                ' Every failed check sets a score of 0 and its own message but still returns Ok,
                ' so a wrong answer is a normal result, not an error.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")

                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState _
                                                                    (Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '2) Si page 3 : le paragraphe JALRALOR2 n'a pas 6 phrases => 0/100
            If oPresentation.Slides(3).Shapes(oTagShape_Texte_8.ShapeIndex).TextFrame.TextRange.Paragraphs(-1, -1).Count <> _
                CInt(Me.Resources.GetStringValue("Var_ParagraphCount")) Then

                ' Paragraphs(-1, -1) covers the whole text, so Count is the total paragraph count,
                ' which must equal Var_ParagraphCount exactly. A non-numeric resource makes CInt
                ' throw, and the error is reported as Test_Error.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState _
                                                                    (Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '3) Vérifie que la chaine "Var_WordToReplace" est modifiée 
            If oPresentation.Slides(3).Shapes(oTagShape_Texte_8.ShapeIndex).TextFrame.TextRange.Paragraphs(5, -1).Text.ToLower() <> _
                            Me.Resources.GetStringValue("Var_WordToReplace") & Chr(13) Then

                ' Paragraphs(5, -1) is the fifth paragraph alone, and its text ends with the
                ' paragraph mark unless it is the last one, hence the Chr(13). Only the slide text
                ' is lowercased, so Var_WordToReplace must be stored in lowercase to ever match.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState _
                                                                    (Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Words(2, -1) is the second word of paragraph 5. It is the only part compared against
            ' Var_WordReplacement in the two checks below.
            oTextRange = oPresentation.Slides(3).Shapes(oTagShape_Texte_8.ShapeIndex).TextFrame.TextRange.Paragraphs(5, -1).Words(2, -1)

            '4) Si page 3, passage à la majuscule effectuer => double clic 0/100
            If oTextRange.Text = Me.Resources.GetStringValue("Var_WordReplacement").ToUpper() Then

                ' Tested before the exact match so that an answer typed wholly in capitals gets
                ' Response_A rather than Response_E. Both comparisons are case-sensitive.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState _
                                                                    (Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '5) Si page 3, le mot de remplacement n'est pas correct => 0/100
            If oTextRange.Text <> Me.Resources.GetStringValue("Var_WordReplacement") Then

                ' Any other spelling or casing of the replacement word ends here.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState _
                                                                    (Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '6) Analyse XML
            If Me.IsTextRewrite(oPresentation) Then

                ' Only reached after every text check has passed. Each call writes an XML copy to
                ' disk and may throw, which is reported as Test_Error.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")

                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState _
                                                                    (Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '7) 100% si pas d'erreur
            result.Score = 100
            ' The full score is given only when every check above has passed.
            result.Message = Me.Resources.HtmlWellDone

        Catch oExc As WindowsApplicationException

            ' On a rencontré une erreur gérée, 
            ' on transmet l'info à l'AU

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch oExc As System.Exception

            ' Erreur non gérée
            ' Creation de l'erreur.
            Dim oWinAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase du test " & _
                            "de la classe : " & Me.GetType.ToString, oExc)
            oWinAppExc.ErrorNumber = CInt(enuExceptionNumber.AU2x4203_Test_Error)

            Diagnostics.Trace.TraceError("Error : " & oWinAppExc.ToString)
            ' On lance une exeption de type WindowsApplicationException.

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw oWinAppExc

        Finally

            oPresentation = Nothing
            oTag = Nothing
            oTagShape_Texte_10 = Nothing
            oTagShape_Texte_8 = Nothing

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' <para>Méthode éxécutées juste avant que le message [ExecStepTestComplete] soit envoyer vers 
    ''' le navigateur. Cette phase permet de fermer toutes les applications en cours, les présentations
    ''' les fichiers,...</para>
    ''' </summary>
    ''' 
    ''' <value></value>
    ''' <returns>Retourne <b>AssignedUnit.ReadyState</b> initialisé</returns>
    ''' 
    ''' <remarks></remarks>
    ''' --------------------------------------------------------------------------
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' 1) Vérifier si Powerpoint est en cours d'éxecution
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = _
                                            My.Component.TestComplete.CommonTasks(Me.Resources)
            '
            If (oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Only a None state triggers the folder cleanup; any other non-Ok state is
                ' returned with the files left as they are. If the cleanup fails, its state is
                ' returned instead of the original one.
                If (oReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    '
                    Dim oCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = _
                                            My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), _
                                                                                        Me.Paths.FullTemplatePath(Me.Resources), _
                                                                                        Me.Resources)

                    If (oCloseReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return oCloseReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return oReadyState
            End If

            ' 2) Restaurer les paramètres utilisateur d'ouverture de la présentations
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            ' 3) Fermer tous les fichiers associés
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Tout fermer
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' Returning here skips restoring the application settings and the folder cleanup.
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return oReadyState
            End If

            ' 4) Restaurer les paramètres utilisateur d'ouverture de l'application
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' Runs after the application settings are restored. A failure here returns before
            ' QuitAppForHiddenPresentation is called.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), _
                                                                                Me.Paths.FullTemplatePath(Me.Resources), _
                                                                                Me.Resources)

            If (oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return oReadyState
            End If

            '5) Lors de la fermeture de l'application (si aucune document visible ==> Fermeture appli.)
            My.Component.TestComplete.QuitAppForHiddenPresentation()


        Catch oExc As WindowsApplicationException

            ' On a rencontre une erreur gérée, 
            ' on transmet l'info à l'AU

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch oExc As System.Exception

            ' Erreur non gérée

            ' Creation de l'erreur.
            Dim oWinAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase du" & _
                                                " testcomplete de la classe : " & Me.GetType.ToString, oExc)
            oWinAppExc.ErrorNumber = CInt(enuExceptionNumber.AU2x4203_TestComplete_Error)

            Diagnostics.Trace.TraceError("Error : " & oWinAppExc.ToString)

            ' Dans les deux cas, on lance une exeption de type WindowsApplicationException.

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw oWinAppExc

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

    '---------------------------------------------------------------------------
    '   PUBLIC METHODS
    '---------------------------------------------------------------------------
#Region "Public Methods"
#End Region
    '---------------------------------------------------------------------------
    '   FRIEND METHODS
    '---------------------------------------------------------------------------
#Region "Internal Methods"

#End Region

    '---------------------------------------------------------------------------
    '   PRIVATE METHODS
    '---------------------------------------------------------------------------
#Region "Private Methods"
    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' <para>Permet de verifier si le texte est reécrit</para>
    ''' </summary>
    ''' 
    ''' <param name="oPresentation">Présentation à analyser</param>
    ''' 
    ''' <value></value>
    ''' <returns>Retourne <b>Boolean</b> initialisé</returns>
    ''' 
    ''' <remarks></remarks>
    ''' --------------------------------------------------------------------------
    Private Function IsTextRewrite(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
        ' Returns True, which Test scores 0, unless a run whose text is exactly "Wood" is found in
        ' the second shape of slide 3 and that run carries the dirty attribute. If the part, the
        ' shape or such a run is missing, bFinalDirty stays False and the result is True.
        Dim bFinalDirty As Boolean = False
        Dim bDirty As Boolean = False
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlNamespaceManager As Xml.XmlNamespaceManager = Nothing
        Dim oXPathNavigator As Xml.XPath.XPathNavigator = Nothing
        Dim oXPathIterator As Xml.XPath.XPathNodeIterator = Nothing
        Dim oDiaporamaTextBodyIterator As Xml.XPath.XPathNodeIterator = Nothing
        ' The copy is written beside the exercise file and is overwritten on every call.
        ' SaveCopyAs leaves the open presentation on its own path.
        Dim strSavePath As String = String.Concat(Me.Paths(Me.Resources), "\PowerPoint.xml")

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsTextRewrite")

        Try
            ' The XML presentation format writes the whole package as one flat XML file. Each part
            ' sits under a pkg:part element named by its package path, which is what the XPath
            ' below relies on.
            oPresentation.SaveCopyAs(FileName:=strSavePath, FileFormat:=Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation, EmbedTrueTypeFonts:=MsoTriState.msoTriStateMixed)
            ' With no resolver, loading fetches no external DTD or entity.
            oXmlDoc.XmlResolver = Nothing
            oXmlDoc.Load(strSavePath)
            ' Create and add namespaces (by default, managers DO NOT contain any namespaces, but contains one by default which is the predefined "xml" prefix for the xml namespace itself.)
            oXmlNamespaceManager = New Xml.XmlNamespaceManager(oXmlDoc.NameTable)
            ' XPath needs a prefix even for a default namespace, so the root element's namespace
            ' is bound to "pkg" instead of being hard-coded.
            oXmlNamespaceManager.AddNamespace(prefix:="pkg", uri:=oXmlDoc.DocumentElement.NamespaceURI)

            ' Navigateurs
            oXPathNavigator = oXmlDoc.CreateNavigator
            ' Slide parts are named by position, so this reads the third slide. That is the same
            ' index that InitComplete and Test use.
            oXPathIterator = oXPathNavigator.Select(xpath:="/pkg:package/pkg:part[@pkg:name='/ppt/slides/slide3.xml']/pkg:xmlData", resolver:=oXmlNamespaceManager)
            If oXPathIterator.MoveNext Then
                ' Moves onto the part's root element so the p and a prefixes can be looked up from
                ' the namespaces in scope there.
                oXPathIterator.Current.MoveToChild(type:=Xml.XPath.XPathNodeType.Element)
                oXmlNamespaceManager.AddNamespace(prefix:="p", uri:=oXPathIterator.Current.GetNamespace(name:="p"))
                oXmlNamespaceManager.AddNamespace(prefix:="a", uri:=oXPathIterator.Current.GetNamespace(name:="a"))
                ' sp[2] is positional: it is the second shape element in the slide's shape tree,
                ' which need not be the shape Test finds by tag.
                oDiaporamaTextBodyIterator = oXPathIterator.Current.Select(xpath:="p:cSld/p:spTree/p:sp[2]/p:txBody", resolver:=oXmlNamespaceManager)

                If oDiaporamaTextBodyIterator.MoveNext Then
                    Dim oXmlReader As Xml.XmlReader = oDiaporamaTextBodyIterator.Current.ReadSubtree

                    While oXmlReader.Read
                        ' Matching is on the qualified name, so it only works while the saved file
                        ' uses the "a" prefix for text runs.
                        If oXmlReader.Name = "a:r" Then
                            ' The node right after the run start is taken as the run's first
                            ' child, and the dirty attribute is read from that child, not from the
                            ' run itself.
                            oXmlReader.Read()
                            bDirty = Not (oXmlReader.GetAttribute(name:="dirty") Is Nothing)
                            ' ReadElementContentAsString also moves the reader past the text
                            ' element. Only the first run whose text equals "Wood" decides the
                            ' result.
                            oXmlReader.ReadToNextSibling(name:="a:t")
                            If oXmlReader.ReadElementContentAsString() = "Wood" Then
                                bFinalDirty = bDirty
                                Exit While
                            End If
                        End If

                    End While

                End If
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "IsTextRewrite", "bDirty" & Not bFinalDirty)

            ' Inverted: a dirty flag on the matched run gives False, which lets Test go on to the
            ' full score.
            IsTextRewrite = Not bFinalDirty


        Catch oExc As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "IsTextRewrite")

            Throw
        Catch oExc As System.Exception

            Dim oWinAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", oExc)
            oWinAppExc.ErrorNumber = CInt(enuExceptionNumber.AU2x4203_IsTextRewrite_Error)

            Diagnostics.Trace.TraceError("Error : " & oWinAppExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "IsTextRewrite")

            ' Dans les deux cas, on lance une exeption de type WindowsApplicationException.
            Throw oWinAppExc

        Finally
            oXmlDoc = Nothing
            oXmlNamespaceManager = Nothing
            oXPathNavigator = Nothing
            oXPathIterator = Nothing
            oDiaporamaTextBodyIterator = Nothing
            ' Desindente 
            Trace.Unindent()
        End Try

    End Function

#End Region

End Class
