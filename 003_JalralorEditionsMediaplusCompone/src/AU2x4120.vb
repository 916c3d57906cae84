' Runs one PowerPoint exercise through the base manager's lifecycle phases and scores whether the
' active presentation is unsaved, carries a date later than the exercise start, and uses either no
' template or the default theme. PreInit checks PowerPoint and saves the user's settings into a
' field that Init and TestComplete reuse later. InitComplete stamps the start time and records
' which presentations are already open, and Test compares the active presentation against that
' stamp. TestComplete restores the settings and closes files. Each phase passes
' WindowsApplicationException through unchanged, wraps any other exception with a phase-specific
' number, and every phase except Test ends by returning the base implementation's result.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Friend Class AU2x4120
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Membres "

    ''' <summary>
    ''' Settings snapshot returned by SaveParamApplication in PreInit; Init passes it on, and
    ''' TestComplete restores from it. It stays Nothing if PreInit returns or fails before reaching
    ''' that call.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Start time taken in InitComplete; Test passes only when the active presentation's date is
    ''' strictly later than this value.
    ''' </summary>
    Private dDate As Date

    ''' <summary>
    ''' Full names of the presentations open when InitComplete ran, handed to CloseNewFilesCreated
    ''' in TestComplete. Entries are only ever appended, so a second InitComplete call adds the same
    ''' names again.
    ''' </summary>
    Private oList As New List(Of String)

#End Region

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths to expose the PowerPoint-specific type, whose Paths(Resources) and
    ''' FullTemplatePath(Resources) are used below. The getter casts the shared pioPaths field with
    ''' CType, which throws InvalidCastException if that field holds an object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Fonctions Protégées "

    ''' <summary>
    ''' A non-Ok state from the installation or dialog check is handed back as is, without calling
    ''' the base PreInit. The template folder is emptied only once PowerPoint is confirmed
    ''' installed, and the settings are saved last, so a failure in any earlier step leaves
    ''' pioUserParameters Nothing.
    ''' </summary>
    Public Overloads Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' In PreInit every exit path, whether an early return, a rethrow or a normal return, calls
        ' FinTrace to pair with this DebutTrace.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            'Vérifie si l'application Microsoft PowerPoint est installée
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not (oReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If
            'On vide le dossier de template
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not (oReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If

            'Appelle de la fonction Commontasks du component Preinit
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des parametres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Already a WindowsApplicationException, so it is rethrown with Throw alone, which
            ' keeps its error number and its stack trace as raised.
            Throw
        Catch oEx As Exception
            ' Any other exception is wrapped so that callers see a single exception type carrying
            ' the phase number; the original exception is kept as the inner exception.
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x1120_PreInit_Error
            Trace.TraceError("Error : " & oNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oNewEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only after both checks returned Ok and the settings were saved.
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Passes the settings captured in PreInit to both SaveParamPresentation and FinalTasks, so it
    ''' depends on PreInit having run to completion.
    ''' </summary>
    Public Overloads Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFolder, oFolder2 As FolderInfos
        Dim oFile As FileInfos
        Dim oPrs As Microsoft.Office.Interop.PowerPoint.Presentation

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            oFolder = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFolder.SourceFolder = Paths.SourceFilePath
            oFolder.DestinationFolder = Paths(Resources)

            'Sauvegarde des paramètres de la présentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)


            'Appelle de la fonction Finaltasks corrspondant à cet ue
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x1120_Init_Error
            Trace.TraceError("Error : " & oNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oNewEx
        Finally
            oFolder = Nothing
            oFile = Nothing
            oFolder2 = Nothing
            oPrs = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Captures the baseline that Test and TestComplete rely on: the current time, and the names of
    ''' every presentation open at this point.
    ''' </summary>
    Public Overloads Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim iCpt As Integer = 0

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            dDate = Now

            'Récupère la liste des présentations ouvertes
            For iCpt = 1 To My.Component.ApplicationManager.Application.Presentations.Count
                ' PowerPoint's Presentations collection is 1-based, so the loop runs from 1 to
                ' Count. With no presentation open, the body never runs and the list stays as it
                ' was.
                oList.Add(My.Component.ApplicationManager.Application.Presentations.Item(iCpt).FullName)
            Next

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x1120_InitComplete_Error
            Trace.TraceError("Error : " & oNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oNewEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function


    ''' <summary>
    ''' A non-Ok state from the component's CommonTasks is returned unchanged; only an Ok state goes
    ''' on to the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        'Appel fonction Pretest de PreTest Component
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim x As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not (x.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return x
            End If

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x1120_PreTest_Error
            Trace.TraceError("Error : " & oNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oNewEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Checks run in order, and the first one that fails sets Score to 0 with a resource message.
    ''' Each of those paths still returns an Ok ReadyState, so the state reports that the test ran
    ''' while Score carries the verdict. Score is 100 only when every check passes.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oPrs As Microsoft.Office.Interop.PowerPoint.Presentation

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' The result is replaced before any check runs, so whatever the caller passed in is
        ' discarded, and the caller holds this fresh object even if an exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            ' With no presentation open at all, the result is response A; the later checks read
            ' ActivePresentation and so need one to exist.
            If My.Component.ApplicationManager.Application.Presentations.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A non-empty Path means the active presentation has already been saved to disk, which
            ' gives response B.
            If My.Component.ApplicationManager.Application.ActivePresentation.Path <> "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Example: with dDate at 10:00:00, a property value of 10:00:00 or earlier gives
            ' response B, and only a strictly later value passes. A failure inside GetDocumentDate
            ' arrives as WindowsApplicationException and is rethrown below unchanged, keeping its
            ' GetDocumentDate number.
            If Not (GetDocumentDate(My.Component.ApplicationManager.Application.ActivePresentation) > dDate) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A blank TemplateName passes. Otherwise both names are lowercased before comparing,
            ' so a TemplateName of "Abc" against a Var_ThemeDefault value of "abc" passes, while
            ' any other name gives response C.
            If (My.Component.ApplicationManager.Application.ActivePresentation.TemplateName <> "") And _
               (My.Component.ApplicationManager.Application.ActivePresentation.TemplateName.ToLower() <> Resources.GetStringValue("Var_ThemeDefault").ToLower) And _
               (My.Component.ApplicationManager.Application.ActivePresentation.TemplateName.ToLower() <> Resources.GetStringValue("Var_ThemeDefault").ToLower) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when no earlier check returned; the message is the shared success text
            ' from Resources rather than a keyed string.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x1120_Test_Error
            Trace.TraceError("Error : " & oNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oNewEx
        Finally
            oPrs = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' Test returns its own Ok state and does not call the base Test.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' Cleanup runs in a fixed order: presentation settings are restored, then new files are closed
    ''' against the list from InitComplete, then other files are closed, then application settings
    ''' are restored, then files in the exercise folders are closed. Any non-Ok close result returns
    ''' at once and skips the steps after it.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' When the state is None, files in the exercise folders are closed before
            ' returning, and a failed close returns its own state instead. Any other non-Ok state
            ' returns at once, with nothing restored or closed.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not (oReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If (oReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim oCloseState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not (oCloseState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oCloseState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' restore les parametres
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'ferme les nouveaux fichiers ouvert durant l'UA
            My.Component.TestComplete.CloseNewFilesCreated(oList)

            ' Ferme les documents et brise les references avec les applications
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not (oReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            'restore les parametres utilisateurs
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Ferme les documents des répertoires jalralor
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If Not (oReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            'Quitte l'application
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x1120_TestComplete_Error
            Trace.TraceError("Error : " & oNewEx.ToString)
            Throw oNewEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Reached only when every close step returned Ok; QuitAppForHiddenPresentation gives back
        ' no state to check.
        Return MyBase.TestComplete

    End Function

#End Region

#Region " Fonction Privée "

    ''' <summary>
    ''' Walks the COM objects through reflection InvokeMember calls rather than typed interop
    ''' members: it reads BuiltInDocumentProperties, then Item with index 11, then Value, and
    ''' converts the result with CDate.
    ''' </summary>
    Private Function GetDocumentDate(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Date

        Dim oValue As Object

        Dim objDocBuiltIn As Object

        TraceHelp.DebutTrace(Me.GetType().ToString(), "GetDocumentDate")

        Try

            objDocBuiltIn = oPresentation.GetType.InvokeMember("BuiltInDocumentProperties", Reflection.BindingFlags.GetProperty, Nothing, oPresentation, New Object() {})
            oValue = objDocBuiltIn.GetType.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, objDocBuiltIn, New Object() {11})
            ' CDate throws InvalidCastException if the value cannot convert to a date; the catch
            ' below wraps that exception with the GetDocumentDate number.
            Dim dValue As Date = CDate(oValue.GetType.InvokeMember("Value", Reflection.BindingFlags.GetProperty, Nothing, oValue, New Object() {}))

            TraceHelp.FinTrace(Me.GetType().ToString(), "GetDocumentDate", "oValue")

            Return dValue

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetDocumentDate")
            Throw
        Catch Oex As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du GetDocumentDate de la classe : " & Me.GetType.ToString(), Oex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x1120_GetDocumentDate_Error
            Trace.TraceError("Error : " & oNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetDocumentDate")
            Throw oNewEx
        Finally
            objDocBuiltIn = Nothing
            oValue = Nothing
        End Try

    End Function

#End Region

#Region " Numéros d'exception "

    ''' <summary>
    ''' One number for each phase, plus one for GetDocumentDate. Each wrapping catch sets the member
    ''' for its own step, so the number on a WindowsApplicationException shows which step failed.
    ''' The values are distinct and consecutive.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x1120_PreInit_Error = 2031454
        AU2x1120_Init_Error = 2031455
        AU2x1120_InitComplete_Error = 2031456
        AU2x1120_PreTest_Error = 2031457
        AU2x1120_Test_Error = 2031458
        AU2x1120_TestComplete_Error = 2031459
        AU2x1120_GetDocumentDate_Error = 2031460
    End Enum

#End Region

End Class
