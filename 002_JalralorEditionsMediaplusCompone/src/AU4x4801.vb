Option Explicit On

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports MSExcel = Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Friend Class AU4x4801
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Numbers put in ErrorNumber of the exceptions each step wraps: one per step, plus one for
    ''' EmptyReplace.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4801_PreInit_Error = 2005616
        AU4x4801_Init_Error = 2005617
        AU4x4801_InitComplete_Error = 2005618
        AU4x4801_PreTest_Error = 2005619
        AU4x4801_Test_Error = 2005620
        AU4x4801_TestComplete_Error = 2005622
        AU4x4801_EmptyReplace_Error = 2005623
    End Enum

#Region " Champs de mémorisation des paramètres "
    '------------------------------------------------------------------ 
    ' Définition des variables
    '------------------------------------------------------------------ 
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters
#End Region

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    '------------------------------------------------------------------ 
    ' Définition de la propriété Paths
    '------------------------------------------------------------------     
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            ' Shadows hides the base Paths only for calls made through this type; code in the base
            ' class still reaches its own member. Both accessors work on the inherited pioPaths
            ' field.
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            'Utilisation du pointeur de la classe parent
            pioPaths = Value
        End Set
    End Property
#End Region

#Region " PreInit "
    '------------------------------------------------------------------ 
    ' Etape PreInit
    '------------------------------------------------------------------ 
    Public Overrides Function PreInit() As _
                                 Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Mise en place du TraceHelp
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '***** Test si L'application est disponible ****************************
            Dim preInitState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            preInitState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok goes back to the caller unchanged and the remaining steps are
            ' skipped. FinTrace is called before every exit so each DebutTrace is paired.
            If preInitState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return preInitState
            End If

            '***** Procedure commune ***********************************************
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            '***** Choix de la sauvegarde des paramètres utilisateur ****************
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch PreInitExc As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Mise en place du TraceHelp
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'On renvoie l'exception au gestionnaire...
            Throw
        Catch GenEx As Exception
            'Rem: Levée d'exception non linéaire du fait de 'Trace.TraceError(...'
            Dim myBaseException As WindowsApplicationException
            ' Exceptions already of type WindowsApplicationException were rethrown as they are,
            ' keeping their own error number. Everything else is wrapped here with this step's
            ' number, traced and rethrown. The other steps follow the same pattern.
            myBaseException = New WindowsApplicationException _
                          ("Une erreur est survenue durant la phase de pré - " & _
                           "initialisation de la classe : " & _
                           Me.GetType.ToString, GenEx)
            myBaseException.ErrorNumber = enuExceptionNumber.AU4x4801_PreInit_Error
            Trace.TraceError("Error : " & myBaseException.ToString)
            'Mise en place du TraceHelp
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'On renvoie l'exception au gestionnaire...
            Throw myBaseException
        End Try

        'Mise en place du TraceHelp
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init "
    '------------------------------------------------------------------ 
    ' Etape Init
    '------------------------------------------------------------------ 
    Public Overrides Function Init() As _
                                Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Mise en place du TraceHelp
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oBook As MSExcel.Workbook = Nothing
        Dim FolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim FileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try
            '------------------------------------------------------------------ 
            ' COPIE DES FICHIER SRC dans DEST
            '------------------------------------------------------------------ 

            FolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            FolderInfos.SourceFolder = Paths.SourceFilePath
            FolderInfos.DestinationFolder = Paths.Item(Resources)

            FileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos _
                        (resources.GetStringValue("File_SourceName_1"), _
                        resources.GetStringValue("File_DestinationName_1"))


            FolderInfos.FileInfosList.Add(FileInfos)

            ' The copy must finish before the Open below, which reads the destination folder. The
            ' learner works on the copy, so the source file is left as it was.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)

            '------------------------------------------------------------------ 
            ' OUVERTURE des FICHIERS 
            '------------------------------------------------------------------ 

            'Ouverture du fichier
            oBook = My.Component. _
                    ApplicationManager.Application.Workbooks. _
                    Open((System.IO.Path.GetFullPath _
                    (IO.Path.Combine(FolderInfos.DestinationFolder, resources.GetStringValue("File_DestinationName_1")))))
            ' Activate first so that ActiveWindow below refers to this workbook's window. The
            ' comment indicator setting that follows is application-wide and applies to every open
            ' workbook.
            oBook.Activate()
            'Cache les indicateur de commentaire
            My.Component. _
                ApplicationManager.Application.DisplayCommentIndicator = MSExcel.XlCommentDisplayMode.xlNoIndicator
            If Not oBook Is Nothing Then
                My.Component. _
                        ApplicationManager.Application.ActiveWindow.WindowState = MSExcel.XlWindowState.xlNormal
            End If
            '***** Tâches finales  *************************************************
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, _
                IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))


        Catch InitExc As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Mise en place du TraceHelp
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'On renvoie l'exception au gestionnaire...
            Throw
        Catch GenEx As Exception
            'Rem: Levée d'exception non linéaire du fait de 'Trace.TraceError(...'
            Dim myBaseException As WindowsApplicationException
            myBaseException = New WindowsApplicationException _
                          ("Une erreur est survenue durant la phase d'" & _
                           "initialisation de la classe : " & _
                           Me.GetType.ToString, GenEx)
            myBaseException.ErrorNumber = enuExceptionNumber.AU4x4801_Init_Error
            Trace.TraceError("Error : " & myBaseException.ToString)
            'Mise en place du TraceHelp
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'On renvoie l'exception au gestionnaire...
            Throw myBaseException
        Finally
            ' Only the local references are dropped; the workbook stays open in Excel for the
            ' learner.
            oBook = Nothing
            FileInfos = Nothing
            FolderInfos = Nothing
        End Try

        'Mise en place du TraceHelp
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region " InitComplete "
    '------------------------------------------------------------------ 
    ' Etape InitComplete
    '------------------------------------------------------------------ 
    Public Overrides Function InitComplete() As _
                        Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Mise en place du TraceHelp
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            '***** Sauvegarde du classeur *******************************************
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' Saves whichever workbook is active, expected to be the one opened in Init. With
                ' no workbook open, nothing is saved.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch InitExc As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Mise en place du TraceHelp
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'On renvoie l'exception au gestionnaire...
            Throw
        Catch GenEx As Exception
            'Rem: Levée d'exception non linéaire du fait de 'Trace.TraceError(...'
            Dim myBaseException As WindowsApplicationException
            myBaseException = New WindowsApplicationException _
                         ("Une erreur est survenue durant la phase d'" & _
                          "initialisation de la classe : " & _
                          Me.GetType.ToString, GenEx)
            myBaseException.ErrorNumber = enuExceptionNumber.AU4x4801_InitComplete_Error
            Trace.TraceError("Error : " & myBaseException.ToString)
            'Mise en place du TraceHelp
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'On renvoie l'exception au gestionnaire...
            Throw myBaseException
        End Try

        'Mise en place du TraceHelp
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region " PreTest "
    '------------------------------------------------------------------ 
    ' Etape PreTest
    '------------------------------------------------------------------ 
    Public Overrides Function PreTest() As _
                        Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        Dim Result As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oBook As MSExcel.Workbook = Nothing
        'Mise en place du TraceHelp
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            '***** Procedure commune ***********************************************
            Result = My.Component.PreTest.CommonTasks(Resources)

            ' Each check ends the sequence at its first state other than Ok and returns that state,
            ' so later checks are not run.
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            '***** Activation de l'application *************************************
            My.Component.ApplicationManager.Activate()

            '***** Fichier ouvert et en modif **************************************
            Result = My.Component.PreTest.IsInEditMode(Resources)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            '***** Get du Classeur *************************************************
            Result = My.Component.PreTest.GetWorkBook(Resources, oBook, _
                     IO.Path.GetFullPath(IO.Path.Combine(paths.Item(Resources), Resources.GetStringValue(("File_DestinationName_1")))))
            ' oBook is Nothing until this call, and the checks below take oBook as an argument, so
            ' they must stay after GetWorkBook. The path matches the one Init opened.
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If
            '***** Pré - test sur la presence de la fenetre cachée ****************
            Result = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If
            '***** Pre-test sur le classeur actif ***********************************
            Result = My.Component.PreTest.IsWorkBookActive(Resources, oBook)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If
            '***** Test sur le nombre de feuille correcte ****************************
            Result = My.Component.PreTest.IsSheetNumberOK(Resources, oBook)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            '***** Pré-test sur l'indice du nom de feuille *************************
            Result = My.Component.PreTest.IsSheetsNameOK(Resources, oBook, 0)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If
            '***** Pré-test commentaire ********************************************
            Result = My.Component.PreTest.IsCommentOK(Resources, oBook, 1, "K50")
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

        Catch PreTestExc As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Mise en place du TraceHelp
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'On renvoie l'exception au gestionnaire...
            Throw
        Catch GenEx As Exception
            'Rem: Levée d'exception non linéaire du fait de 'Trace.TraceError(...'
            Dim myBaseException As WindowsApplicationException
            myBaseException = New WindowsApplicationException _
                          ("Une erreur est survenue durant la phase de pré-" & _
                           "test de la classe : " & _
                           Me.GetType.ToString, GenEx)
            myBaseException.ErrorNumber = enuExceptionNumber.AU4x4801_PreTest_Error
            Trace.TraceError("Error : " & myBaseException.ToString)
            'Mise en place du TraceHelp
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'On renvoie l'exception au gestionnaire...
            Throw myBaseException
        Finally
            oBook = Nothing
        End Try

        'Mise en place du TraceHelp
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region " Test "
    '------------------------------------------------------------------ 
    ' Etape Test
    '------------------------------------------------------------------ 
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) _
                         As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oBook As MSExcel.Workbook = Nothing

        'Racourci objet
        Dim oWorkSheet As MSExcel.Worksheet = Nothing

        ' result is replaced before any work, so the caller gets a fresh Result even if an
        ' exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        '------------------------------------------------------------------ 
        'Mise a jour des objets
        '------------------------------------------------------------------ 

        'Créer un raccourci vers le WorkBook actif
        oBook = My.Component. _
                        ApplicationManager.Application.ActiveWorkbook

        'Mise en place du TraceHelp
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Test reads the active workbook rather than the file path; PreTest's IsWorkBookActive
        ' check is what ties it to the exercise file. If no workbook is active, oBook is Nothing
        ' and Sheets(1) throws, which is wrapped with the Test error number. Sheets(1) is the
        ' first sheet because Excel collections start at 1.
        Try
            'Créer un raccourci sur la première WorkSheet
            oWorkSheet = oBook.Sheets(1)

            '***** Test sur la presence d'une valeur *******************************
            Try
                ' When the text is not found, Find returns Nothing and the chained Activate
                ' throws. The catch below reads that as the text having been removed. Only A1:Z100
                ' of the first sheet is searched, matching any part of a cell's formula and
                ' ignoring case.
                oWorkSheet.Range("A1:Z100").Find( _
                         Resources.GetStringValue("Var_FindText"), _
                         Type.Missing, _
                         MSExcel.XlFindLookIn.xlFormulas, _
                         MSExcel.XlLookAt.xlPart, _
                         MSExcel.XlSearchOrder.xlByRows, _
                         MSExcel.XlSearchDirection.xlNext, _
                         False, , False).Activate()

                ' The text is still present, so the work scores 0. Ok is still returned,
                ' because a wrong answer is a completed test, not a failed step.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As NullReferenceException
                'Rechercher si une cellule du range a était formater 
                If EmptyReplace(oWorkSheet) = True Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End Try

            ' Reached only when the text is gone and EmptyReplace returned False; both score-0
            ' paths return earlier.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch TestExc As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Mise en place du TraceHelp
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'On renvoie l'exception au gestionnaire...
            Throw
        Catch GenEx As Exception
            'Rem: Levée d'exception non linéaire du fait de 'Trace.TraceError(...'
            Dim myBaseException As WindowsApplicationException
            myBaseException = New WindowsApplicationException _
                           ("Une erreur est survenue durant la phase du " & _
                            "test de la classe : " & _
                            Me.GetType.ToString, GenEx)
            myBaseException.ErrorNumber = enuExceptionNumber.AU4x4801_Test_Error
            Trace.TraceError("Error : " & myBaseException.ToString)
            'Mise en place du TraceHelp
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'On renvoie l'exception au gestionnaire...
            Throw myBaseException
        Finally
            oBook = Nothing
            oWorkSheet = Nothing
        End Try

        'Mise en place du TraceHelp
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region " TestComplete "
    '------------------------------------------------------------------ 
    ' Etape Testcomplete
    '------------------------------------------------------------------ 
    Public Overrides Function TestComplete() As _
                        Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Mise en place du TraceHelp
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            '***** Procedure commune ********************************
            Dim Result As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            Result = My.Component.TestComplete.CommonTasks(Resources)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks returns None, files in the exercise folders are closed before
                ' returning. Any other state except 1 is returned without closing anything.
                If Result.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                    oResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oResult.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Mise en place du TraceHelp
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Result
            End If

            '***** Fichier ouvert et en modif **************************************
            Result = My.Component.PreTest.IsInEditMode(Resources)
            ' Checked before anything is closed, so a state other than Ok here leaves every file
            ' open.
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Result
            End If
            '***** Fermeture du classeur en cours sans sauvegarde  *****************
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '***** Fermeture des autres fichiers ouverts sans sauvegarde ***********
            Result = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Order: the working file is closed without saving, then the other files, then user
            ' parameters are restored, and the folders are closed last. The result of
            ' CloseWorkingFile is not checked.
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Mise en place du TraceHelp
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Result
            End If

            '***** Restauration des valeurs des paramètres utilisateur *************
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            '***** Fermeture de tous les fichiers du répertoire *
            Result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Mise en place du TraceHelp
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Result
            End If

        Catch TestCompleteExc As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Mise en place du TraceHelp
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'On renvoie l'exception au gestionnaire...
            Throw
        Catch GenEx As Exception
            'Rem: Levée d'exception non linéaire du fait de 'Trace.TraceError(...'
            Dim myBaseException As WindowsApplicationException
            myBaseException = New WindowsApplicationException _
                         ("Une erreur est survenue durant la phase du " & _
                          "testcomplete de la classe : " & _
                          Me.GetType.ToString, GenEx)
            myBaseException.ErrorNumber = enuExceptionNumber.AU4x4801_TestComplete_Error
            Trace.TraceError("Error : " & myBaseException.ToString)
            'Mise en place du TraceHelp
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'On renvoie l'exception au gestionnaire...
            Throw myBaseException
        End Try

        'Mise en place du TraceHelp
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region " Methodes Privées de tests spécifiques "

    ''' <summary>
    ''' Returns True as soon as C11, C12, C13 or C14 shows 1, 2, 3 or 4 respectively. Cells are read
    ''' top to bottom and the first hit ends the check. Empty or non-numeric cells are skipped
    ''' because IsNumeric is False for them.
    ''' </summary>
    Private Function EmptyReplace(ByVal oSheet As MSExcel.Worksheet) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "EmptyReplace")
        Try
            ' Text is the displayed value, so the cell's number format decides what is tested.
            ' CInt rounds half to even: a displayed 1.4 in C11 gives 1 and counts, a displayed 2.5
            ' in C12 gives 2 and counts, and a displayed 1.5 in C11 gives 2 and does not count.
            If IsNumeric(oSheet.Range("C11").Text) Then
                ' Text beyond the Integer range, such as 3000000000, passes IsNumeric, but CInt
                ' then throws an OverflowException, which is wrapped below with 2005623.
                If CInt(oSheet.Range("C11").Text.ToString.Trim) = 1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "EmptyReplace", "True")
                    Return True
                End If
            End If

            If IsNumeric(oSheet.Range("C12").Text) Then
                If CInt(oSheet.Range("C12").Text.ToString.Trim) = 2 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "EmptyReplace", "True")
                    Return True
                End If
            End If

            If IsNumeric(oSheet.Range("C13").Text) Then
                If CInt(oSheet.Range("C13").Text.ToString.Trim) = 3 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "EmptyReplace", "True")
                    Return True
                End If
            End If

            If IsNumeric(oSheet.Range("C14").Text) Then
                If CInt(oSheet.Range("C14").Text.ToString.Trim) = 4 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "EmptyReplace", "True")
                    Return True
                End If
            End If

        Catch btex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "EmptyReplace")
            Throw
        Catch Ex As Exception
            Dim btline As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            btline = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountPicture du point : " & Me.GetType.ToString, Ex)
            ' Same value as enuExceptionNumber.AU4x4801_EmptyReplace_Error, so change both
            ' together. As a WindowsApplicationException, it passes through Test's outer handler
            ' unchanged instead of being wrapped with the Test error number.
            btline.ErrorNumber = 2005623
            System.Diagnostics.Trace.TraceError("Error : " & btline.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "EmptyReplace")
            Throw btline
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "EmptyReplace", "False")
        Return False

    End Function
#End Region

End Class
