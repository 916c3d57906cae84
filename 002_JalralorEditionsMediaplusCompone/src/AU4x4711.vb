Imports System.IO
Imports System.Windows.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Common.Exceptions

''' <summary>
''' Assigned unit for one exercise. It walks through PreInit, Init, InitComplete, PreTest, Test and
''' TestComplete on the Excel instance held by ApplicationManager.
''' </summary>
Friend Class AU4x4711
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager


    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete. The
    ''' instance must therefore live from PreInit to TestComplete.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


#Region "Property Paths"


    '''' <summary>
    '''' Chemin accessible  par toute la classe
    '''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Method PreInit"
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Debut du trace
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            '1) Validation de l'application
            Dim ioReadyStateApplicationValid = My.Component.PreInit.IsValidApplication(Resources)
            ' Returning here skips SaveParamUser, so pioUserParameters is not set by this call.
            If ioReadyStateApplicationValid.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'if pas ok on sort sinon on continue
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ioReadyStateApplicationValid
            End If

            '2) Eventuelles taches courantes aux unités
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde les parametres utilisateurs et les remplaces par ceux définis
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As Common.Exceptions.WindowsApplicationException
            'Fin du trace
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Throw without an argument keeps the original exception and its stack trace. Errors
            ' already wrapped are not wrapped a second time.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with this phase's error number and traced before being
            ' raised.
            Dim oError As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oError.ErrorNumber = enuExceptionNumber.AU4x4711_PreInit_Error
            'Ecriture de la trace
            System.Diagnostics.Trace.TraceError("Error : " & oError.ToString)
            'Fin du trace
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            'On remonte l'erreur
            Throw oError
        End Try

        'Fin du trace
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        'Appel de la classe de base
        Return MyBase.PreInit()


    End Function
#End Region

#Region "Method Init"

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ioFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim ioFolderInfos As Client.Plugin.Base.Component.FolderInfos

        'Debut du trace
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        ' The file is copied first and then opened. The opened path combines the same destination
        ' folder and File_DestinationName_1 given to FileInfos, so the copy is what gets opened.
        Try

            '1) Copie du fichier travail dans le répertoire du stagiaire s'il n'existe pas (ou refuse  
            ' l'écrasement s'il est déjà présent). Dans ce deuxième cas, on re-copie le fichier initial
            ' si dans l'aide, il est demandé à la page 1 d'utiliser le document brut (en cliquant
            ' qur le case à cocher).
            ' L'objet PioPath permet de récupérer le fichier initial  à partir de la classe Path,
            ' Pour le répertoire du stagiaire, il suffit d'utiliser la propriété check() de la méthode
            ' Paths en passant comme argument le nom de sub-folder en Exercice

            '1) Création de l'objet fichier que l'on veut copier
            '----------------------------------------------------
            'Ici on crée un objet de type FolderInfos et FileInfos qui va nous 
            'permettrà de demander au framework de copier le fichier INITIAL 
            'dans le dossier EXERCICE

            '1 Creation d'un objet FolderInfos qui nous permettra de suppimer le précédent
            'travail et de copier le fichier initial
            ioFolderInfos = New Client.Plugin.Base.Component.FolderInfos

            '2 'Definition du source
            ioFolderInfos.SourceFolder = Paths.SourceFilePath

            '3 'Definition du Destination
            ioFolderInfos.DestinationFolder = Paths(Resources)

            '4 Creation d'un objet FileInfos
            ioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            '5 Ajout de l'objet FileInfo à la liste
            ioFolderInfos.FileInfosList.Add(ioFileInfos)

            '6 'Appel du framework pour la copie du fichier
            Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos)

            '2) Ouverture du fichier EXERCICE en lecture-écriture
            '----------------------------------------------------
            ioWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(ioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' DisplayCommentIndicator and ActiveWindow both act on whatever is active, so
            ' activation must come before them for the maximize to hit the exercise window.
            ioWorkBook.Activate()


            'Masque les indicateurs de commentaires
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            'Agrandit la fenêtre de l'application
            If Not ioWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            '7) Taches courantes aux unités
            '------------------------------
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

            'Ici, on n'affiche aucun message et on quitte normalement
        Catch ex As Common.Exceptions.WindowsApplicationException
            'Fin du trace
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim oError As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oError.ErrorNumber = enuExceptionNumber.AU4x4711_Init_Error
            'Ecriture de la trace
            System.Diagnostics.Trace.TraceError("Error : " & oError.ToString)
            'Fin du trace
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            'On remonte l'erreur
            Throw oError
        Finally
            ' This only drops the local references; the workbook stays open in Excel for the later
            ' phases.
            ioWorkBook = Nothing
            ioFileInfos = Nothing
            ioFolderInfos = Nothing
        End Try
        'Fin du trace
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        ' Reached only when no exception was thrown.
        Return MyBase.Init
    End Function
#End Region

#Region "Method InitComplete"
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Debut du trace
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            '3) Sauvegarde du classeur
            If (My.Component.ApplicationManager.Application.Workbooks.Count > 0) = True Then
                ' This saves the active workbook, which is the exercise workbook only if nothing
                ' else was activated since Init. The Count check skips the save when no workbook
                ' is open.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim oError As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oError.ErrorNumber = enuExceptionNumber.AU4x4711_InitComplete_Error
            'Ecriture de la trace
            System.Diagnostics.Trace.TraceError("Error : " & oError.ToString)
            'Fin du trace
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            'On remonte l'erreur
            Throw oError
        End Try

        'Fin du trace
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete


    End Function

#End Region

#Region "Method Pretest"

    ''' <summary>
    ''' Checks run in a fixed order and the first non-Ok state is returned unchanged, so later
    ''' checks are never reached. The workbook checks cannot run before the edit-mode check and the
    ''' workbook lookup.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

            '1) Taches courantes aux unités
            '------------------------------
            ioReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' On a non-Ok state the Excel window is not activated.
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ioReadyState
            End If

            '2) Activation de la fenetre Excel
            '---------------------------------
            My.Component.ApplicationManager.Activate()

            '3) Si un Message box est affiché : 
            '----------------------------------
            ioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ioReadyState
            End If


            '4) Si le classeur est deja ouvert, je récupére une instance,
            ' dans le cas contraire, je vérifie que le classeur du stagiaire en lecture-écriture
            ' existe, j'affiche un warning si ce n'est pas le cas.
            ' Est-ce que le fichier exercice est bien ouvert ?-> je prend workbook
            ' sinon opénfile
            '------------------------------------------------

            ioReadyState = My.Component.PreTest.GetWorkBook(Resources, ioWorkBook, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' Every later check reads ioWorkBook as GetWorkBook leaves it, so those checks must
            ' stay after this one.
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ioReadyState

            End If
            '7) Si le classeur EXERCICE est masqué
            ' Faut-il afficher à nouveau le fichier exercice?
            '------------------------------------------------
            ioReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ioReadyState
            End If

            '8) Si le classeur EXERCICE est inactif
            ' Faut-il afficher à nouveau le fichier exercice?
            '------------------------------------------------
            ioReadyState = My.Component.PreTest.IsWorkBookActive(Resources, ioWorkBook)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ioReadyState
            End If


            '10) A t-on le bon nombre de feuilles?
            '----------------------------------------
            ioReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, ioWorkBook)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ioReadyState
            End If

            '11) Vérification du nom de la première feuille
            '-------------------------------------------
            ioReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, ioWorkBook, 0)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ioReadyState
            End If


            '12) A t-on les bonnes cases remplies(présence de l'adresse dans le ficher ini)?
            '----------------------------------------
            Dim oCellsList(,) As Object = New Object(0, 1) {}  'crée un tableau d'objects de deux élements (Invoice Price,D4)
            oCellsList(0, 0) = 1 'champ présent.
            oCellsList(0, 1) = Resources.GetStringValue("Cell_Address_D4") 'adresse cellule D4

            ioReadyState = My.Component.PreTest.IsValidCell(Resources, ioWorkBook, oCellsList)


            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ioReadyState
            End If


            '13) A t-on les bon commentaire
            '----------------------------------------

            ioReadyState = My.Component.PreTest.IsCommentOK(Resources, ioWorkBook, 1, Resources.GetStringValue("Cell_Address_H12"))

            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ioReadyState
            End If

            '14) A cellule remplies ?
            ioReadyState = IsCellsOK(Resources, ioWorkBook)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ioReadyState
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim oError As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException _
                      ("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oError.ErrorNumber = enuExceptionNumber.AU4x4711_PreTest_Error
            'Ecriture de la trace
            System.Diagnostics.Trace.TraceError("Error : " & oError.ToString)
            'Fin du trace
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            'On remonte l'erreur
            Throw oError
        Finally
            ' Only the reference is dropped; the workbook remains open for Test.
            ioWorkBook = Nothing
        End Try

        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

#End Region

#Region "Method Test"
    ''' <summary>
    ''' The result is replaced on every call, and the score is either 0 or 100. Only D4 is graded
    ''' here; the sheet count, sheet name, D4 presence, the H12 comment, D5 and D6 are gated in
    ''' PreTest.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim ioWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim ioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ioCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.Common

        'Initialisation du résultat
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' if  <> nothing dans le cas classeur ouvert,  =nothing cas classeur fermé
        ioWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        'Message trace
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' The graded workbook is whichever one is active; it is not looked up by file name.
        ' PreTest runs IsWorkBookActive before this point. Worksheets(1) is the first worksheet,
        ' because COM collections start at 1.
        Try



            '2)  Vérification de la cellule D4
            '------------------------------------------
            ioWorksheet = CType(ioWorkBook.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ioRange = ioWorksheet.Range(Resources.GetStringValue("Cell_Address_D4"))
            ' An empty D4 reads as Nothing. Every failing branch still returns an Ok state, so a
            ' wrong answer reaches the caller as a scored result and not as an error.
            If (ioRange.Value Is Nothing) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B") 'erreur est commise en D4.'
                'Message trace
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else
                ' Only a Double passes. Text that looks like a number, a date (read back as Date)
                ' or an error value (read back as Integer) scores 0, with the same Html_Response_B
                ' message as a wrong number.
                If (TypeOf ioRange.Value Is Double) Then
                    If (Math.Round(Convert.ToDouble(ioRange.Value), 2) <> Convert.ToDouble(ioCommon.convertDecimalSeparator(Resources.GetStringValue("Var_ValueD4")))) Then 'test valeur de la cellule D4.
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_B") 'erreur est commise en D4.'
                        'Message trace
                        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                    End If
                Else
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B") 'erreur est commise en D4.'
                    'Message trace
                    Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If


            'Remplissage du résultat
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            'Message trace
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim oError As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oError.ErrorNumber = enuExceptionNumber.AU4x4711_Test_Error
            'Ecriture de la trace
            System.Diagnostics.Trace.TraceError("Error : " & oError.ToString)
            'Message trace
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oError
        Finally
            ' The COM objects are still referenced by Excel; only the local references are
            ' released.
            ioWorkBook = Nothing
            ioWorksheet = Nothing
            ioRange = Nothing
            ioCommon = Nothing
        End Try
        'Message trace
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "Method Testcommplete"

    ''' <summary>
    ''' Steps are ordered as follows: progress filter, edit-mode filter, close the working file,
    ''' close other files, restore settings, close learner-folder files.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Debut du trace
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")


        Try
            '1) Filtre sur avancement 
            Dim ioReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only NotOK closes the files in the learner folders. Any other non-Ok state
                ' returns with the files left open.
                If ioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    'Fermer tous les fichiers se trouvant dans le répertoire personnel du stagiaire
                    Dim ioCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If ioCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Fin du trace
                        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return ioCloseReadyState
                    End If

                End If

                'Fin du trace
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ioReadyState

            End If

            '0) Filtre sur Message box en Edition
            ioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin du trace
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ioReadyState
            End If

            '2) Fermeture du classeur de travail et remise à l'état initial
            'Ici on masuqe masquer le classeur
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '3) Fermeture des autres fichiers ouverts
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Returning here skips both RestoreParamUser and the final close, so the learner's
            ' settings stay replaced until a later pass gets through.
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin du trace
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ioReadyState
            End If

            '4) Remise en route des paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            '5) Fermeture des fichiers se trouvant dasn le répertoire personel du stagiaire
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin du trace
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ioReadyState
            End If

            'Ici, on n'affiche aucun message et on quitte normalement
        Catch ex As Common.Exceptions.WindowsApplicationException
            'Fin du trace
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim oError As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oError.ErrorNumber = enuExceptionNumber.AU4x4711_TestComplete_Error
            'Ecriture de la trace
            System.Diagnostics.Trace.TraceError("Error : " & oError.ToString)
            'Fin du trace
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            'On remonte l'erreur
            Throw oError


        End Try
        'Fin du trace
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        'Appel de la classe de base
        Return MyBase.TestComplete()


    End Function

#End Region

#Region "Méthodes privées"


    ''' <summary>
    ''' Cette fonction vérifie si les cellules D5 et D6 sont remplies. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsCellsOK(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As Microsoft.Office.Interop.Excel.Workbook) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' An empty cell and a wrong value produce the same General_Message_D warning and
        ' ShowDialogAndStartAgain, so the learner is not told which of D5 or D6 failed.
        Dim omessagebox As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRange5 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRange6 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim ioCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.Common

        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "IsCellsOK")

        Try
            ' Sheets(1) also counts chart sheets. If a chart sheet comes first, the CType fails
            ' and the error is raised as AU4x4711_IsCellsOK_Error.
            oSheet = CType(oWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            oRange5 = oSheet.Range("D5")
            oRange6 = oSheet.Range("D6")

            ' Or evaluates both sides; both are plain Value reads, so this has no side effect.
            If oRange5.Value Is Nothing Or oRange6.Value Is Nothing Then 'case D5 ou D6 vide?
                With omessagebox
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                'Message trace
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "IsCellsOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, omessagebox)

            Else

                ' D5 and D6 are compared as text through Value.ToString, so a number is matched on
                ' its stored value, not on what the cell displays. A cell showing "1 234,50" but
                ' holding 1234.5 gives "1234,5" under a French culture and "1234.5" under an
                ' English one. For that reason the expected D5 text goes through
                ' convertDecimalSeparator. The expected D6 text is used as stored, so it must not
                ' depend on the decimal separator.
                If (oRange5.Value.ToString <> ioCommon.convertDecimalSeparator(resources.GetStringValue("Var_ValueD5"))) Or (oRange6.Value.ToString <> resources.GetStringValue("Var_ValueD6")) Then 'test valeurs des cellules D5 et D6.
                    With omessagebox
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    'Message trace
                    Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "IsCellsOK", "ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, omessagebox)
                End If

            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            'Message trace
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "IsCellsOK")
            Throw
        Catch ex As Exception

            Dim oError As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsCellsOK du point : " & Me.GetType.ToString, ex)
            oError.ErrorNumber = enuExceptionNumber.AU4x4711_IsCellsOK_Error
            'Ecriture de la trace
            System.Diagnostics.Trace.TraceError("Error : " & oError.ToString)
            'Message trace
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "IsCellsOK")
            Throw oError

        Finally
            oSheet = Nothing
            oRange5 = Nothing
            oRange6 = Nothing
            ioCommon = Nothing
        End Try

        'Message trace
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "IsCellsOK", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function
#End Region

#Region "Déclaration des numéros d'erreur constante"
    ''' <summary>
    ''' Members after the first take consecutive values: Init is 2005596 and IsCellsOK is 2005601.
    ''' Inserting a member in the middle renumbers every member after it, so new members go at the
    ''' end.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU4x4711_PreInit_Error = 2005595
        AU4x4711_Init_Error
        AU4x4711_InitComplete_Error
        AU4x4711_PreTest_Error
        AU4x4711_Test_Error
        AU4x4711_TestComplete_Error
        AU4x4711_IsCellsOK_Error ' Vérifie si les cellules D5 et D6 sont remplies
    End Enum
#End Region

End Class
