Option Strict Off
Option Explicit On

Friend Class AU3x4309
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager


#Region " Variable Declaration "

    ' Common parameters
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters

    ' Class variables parameters
    Private Class RegistryValue
        ''' <summary>
        ''' Holds one registry value's name, kind and data. Name can be set so that renumbering
        ''' can change it in place.
        ''' </summary>
        Private pieType As Microsoft.Win32.RegistryValueKind
        Private pisName As String
        Private pioValue As Object

        Public Sub New(ByVal name As String, ByVal type As Microsoft.Win32.RegistryValueKind, ByVal value As Object)
            Me.Name = name
            Me.Type = type
            Me.Value = value
        End Sub

        Public Property Type() As Microsoft.Win32.RegistryValueKind
            Get
                Return Me.pieType
            End Get
            Set(ByVal value As Microsoft.Win32.RegistryValueKind)
                Me.pieType = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return Me.pisName
            End Get
            Set(ByVal value As String)
                Me.pisName = value
            End Set
        End Property

        Public Property Value() As Object
            Get
                Return Me.pioValue
            End Get
            Set(ByVal value As Object)
                Me.pioValue = value
            End Set
        End Property
    End Class
    ' Liste des dictionnaires originaux ajoutés à Microsoft Word
    Private pioRegistryOldDictionnaries As List(Of RegistryValue)
    ' Liste des dictionnaires contenant le dictionnaire JALRALOR à ajouter à Microsoft Word
    Private pioRegistryNewDictionnaries As List(Of RegistryValue)

    'Ne rien définir
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property


#End Region

#Region " GUI fields "
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            ' DirectCast throws InvalidCastException if pioPaths holds an object of another
            ' type. Because the property is Shadows, this typed version is used only when the
            ' call goes through this class.
            Return DirectCast(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ' Exception Numbers Constants.
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Exception renvoyée lorsqu'une erreur est survenue au cours de la phase de preinit de la classe.
        ''' </summary>
        AU3x4309_PreInit_Error = 2021421
        ''' <summary>
        ''' Exception renvoyée lorsqu'une erreur est survenue au cours de la phase de init de la classe.
        ''' </summary>
        AU3x4309_Init_Error = 2021422
        ''' <summary>
        ''' Exception renvoyée lorsqu'une erreur est survenue au cours de la phase de initcomplete de la classe.
        ''' </summary>
        AU3x4309_InitComplete_Error = 2021423
        ''' <summary>
        ''' Exception renvoyée lorsqu'une erreur est survenue au cours de la phase de pretest de la classe.
        ''' </summary>
        AU3x4309_PreTest_Error = 2021424
        ''' <summary>
        ''' Exception renvoyée lorsqu'une erreur est survenue au cours de la phase de test de la classe.
        ''' </summary>
        AU3x4309_Test_Error = 2021426
        ''' <summary>
        ''' Exception renvoyée lorsqu'une erreur est survenue au cours de la phase de testcomplete de la classe.
        ''' </summary>
        AU3x4309_TestComplete_Error = 2021427
        ''' <summary>
        ''' Exception renvoyée lorsqu'une erreur est survenue avec la fonction GetDicRegistryValues.
        ''' </summary>
        AU3x4309_GetDicRegistryValues_Error = 2021428
        ''' <summary>
        ''' Exception renvoyée lorsqu'une erreur est survenue avec la fonction ClearDicRegistryValues.
        ''' </summary>
        AU3x4309_ClearDicRegistryValues_Error = 2021429
        ''' <summary>
        ''' Exception renvoyée lorsqu'une erreur est survenue avec la fonction SetNewDicRegistryValues.
        ''' </summary>
        AU3x4309_SetNewDicRegistryValues_Error = 2021430
        ''' <summary>
        ''' Exception renvoyée lorsqu'une erreur est survenue avec la fonction RestoreDicRegistryValues.
        ''' </summary>
        AU3x4309_RestoreDicRegistryValues_Error = 2021431
    End Enum

#End Region

#Region " Common classes methods "

#Region " ELTScanManager "

#Region " PreInit "
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        '--> Beginning trace and notification
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '--> Check if declared application is installed
            Dim ioMyPreInit As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' ErrorWendNext is the only state that lets the phase go on. Any other state from
            ' the check is returned unchanged, and the rest of PreInit is skipped.
            If ioMyPreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioMyPreInit
            End If

            '--> Empty The Folder
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            '--> Allways do the following
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            '--> Save Common Parameter
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            ' Exceptions of other types are wrapped here with this phase's error number. A
            ' WindowsApplicationException is rethrown unchanged by the catch above.
            Dim jalralorEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x4309_PreInit_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorEx
        End Try

        '--> End Trace and notification
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base class result is returned only after this class's own steps have finished
        ' without error.
        Return MyBase.PreInit()

    End Function
#End Region

#Region " Init "
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioApplication As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        '--> Capture de toutes les erreurs et exceptions de type Try...Catch...
        Dim ioFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim ioFolderInfos2 As Client.Plugin.Base.Component.FolderInfos
        Dim ioFileinfos As Client.Plugin.Base.Component.FileInfos
        Try
            '--> Copie du document source dans le répertoire de travail
            ioFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ioFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' The name read from "File_DestinationName_1" is used again for the Open call
            ' below and by PreTest to find the working document. All three must point to the
            ' same file in Me.Paths(Me.Resources).
            ioFileinfos = New Client.Plugin.Base.Component.FileInfos(CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            ioFolderInfos.FileInfosList.Add(ioFileinfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos)

            '--> Copie du dossier source dans le répertoire des modèles
            ioFolderInfos2 = New Client.Plugin.Base.Component.FolderInfos
            ' Unlike the first copy, no FileInfos entry is added here. The copy goes into the
            ' template folder that PreInit emptied.
            ioFolderInfos2.SourceFolder = Me.Paths.SourceFilePath
            ioFolderInfos2.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos2)

            '--> Open working file
            With My.Component.ApplicationManager.Application.Documents
                ioApplication = .Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(ioFolderInfos.DestinationFolder, CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
                ioApplication.Activate()
            End With

            '--> Display application windows
            If Not ioApplication Is Nothing Then
                ' This runs only when Open returned a document. ActiveWindow is then the
                ' window of the document activated just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            '--> Save Common parameters document
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)

            '--> Allways do the following
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim jalralorEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x4309_Init_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorEx
        Finally
            '-->S'assurer que tous les appels aux tru ... catch ... soient libérés
            ioFolderInfos = Nothing
            ' These assignments only drop local references. The document opened above stays
            ' open in Word.
            ioFileinfos = Nothing
            ioFolderInfos2 = Nothing
            '--> Final Tasks
            ioApplication = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function
#End Region

#Region " InitComplete "
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' The active document is saved only when at least one document is open, because
            ' ActiveDocument fails when none is.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                ' Saving eventually remaining open documents
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

            ' Specific Code
            Dim ioRegKeyCustomDicus As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries", True)
            ' The key is opened writable. OpenSubKey returns Nothing when the key does not
            ' exist. In that case the lists are never created, and only the spelling and
            ' grammar settings below are applied.
            If Not (ioRegKeyCustomDicus Is Nothing) Then
                ' Init lists
                pioRegistryOldDictionnaries = New List(Of RegistryValue)
                ' The lists are created again on each run, so values kept from an earlier run
                ' are discarded.
                pioRegistryNewDictionnaries = New List(Of RegistryValue)
                Try
                    ' Récupère la liste des dictionnaires et les stocke dans deux listes
                    GetDicRegistryValues(ioRegKeyCustomDicus)
                    ' Efface les valeurs des dictionnaires enregistrées dans le registre
                    ClearDicRegistryValues(ioRegKeyCustomDicus)
                    ' Insère le dictionnaire JALRALOR en tête de liste puis renumérote les dictionnaires originaux
                    Try
                        SetNewDicRegistryValues(ioRegKeyCustomDicus)
                    Catch
                        ClearDicRegistryValues(ioRegKeyCustomDicus)
                        RestoreDicRegistryValues(ioRegKeyCustomDicus)
                        Throw
                    End Try
                Finally
                    ioRegKeyCustomDicus.Close()
                End Try
            End If

            ' Active la vérification de grammaire et d'orthographe
            My.Component.ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = True
            ' These settings are applied even when the dictionary key was missing. The first
            ' two apply to the active document; the Options settings apply to Word as a whole.
            My.Component.ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = True
            My.Component.ApplicationManager.Application.Options.CheckSpellingAsYouType = True
            My.Component.ApplicationManager.Application.Options.CheckGrammarAsYouType = True
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim jalralorEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x4309_InitComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest "
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        '--> Beginning trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim ioApplicationDoc As Microsoft.Office.Interop.Word.Document = Nothing

        '--> Capture de toutes les erreurs et exceptions de type Try...Catch...
        Try

            '--> Common tasks
            Dim ioMyPreTest As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each check below follows the same rule: only ErrorWendNext lets PreTest
            ' continue. Any other state ends the phase and is returned to the caller.
            If ioMyPreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioMyPreTest
            End If

            '--> Activate application
            My.Component.ApplicationManager.Activate()

            ' Get working document
            ioMyPreTest = My.Component.PreTest.GetDocument(Me.Resources, ioApplicationDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If ioMyPreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioMyPreTest
            End If

            ' Check if working file is active
            ioMyPreTest = My.Component.PreTest.IsDocumentActive(Me.Resources, ioApplicationDoc)
            If ioMyPreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioMyPreTest
            End If

            ' Check if numberingtype is correctly defined
            ioMyPreTest = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, ioApplicationDoc, Me.pioUserParameters)
            If ioMyPreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioMyPreTest
            End If

            ' Constantes pour ce test
            Dim istbookmark() As String = New String() {"e01", "s01", "s02"}

            ' Check if bookmarks are correctly defined
            ioMyPreTest = My.Component.PreTest.IsBookmarkOK(Me.Resources, ioApplicationDoc, istbookmark)
            ' The bookmark names "e01", "s01" and "s02" are passed as given to IsBookmarkOK.
            If ioMyPreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioMyPreTest
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim jalralorEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x4309_PreTest_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorEx
        Finally
            '-->S'assurer que tous les appels aux tru ... catch ... soient libérés
            '--> Final Tasks
            ioApplicationDoc = Nothing
        End Try

        '--> Ending trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region " TestComplete "
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim ioTemp As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioTempClose As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioRegKeyCustomDicus As Microsoft.Win32.RegistryKey = Nothing

        Try
            '--> Common tasks
            ioTemp = My.Component.TestComplete.CommonTasks(Me.Resources)
            If ioTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ioTemp.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' On ErrorFatal, the files in both working folders are closed before
                    ' leaving. If closing fails too, its state is returned instead of the
                    ' fatal one.
                    ioTempClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If ioTempClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioTempClose
                    End If
                    ' The steps below are skipped on a fatal state, so the original dictionaries
                    ' saved in InitComplete are written back here.
                    ioRegKeyCustomDicus = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries", True)
                    If Not (ioRegKeyCustomDicus Is Nothing) AndAlso Not (pioRegistryOldDictionnaries Is Nothing) Then
                        ClearDicRegistryValues(ioRegKeyCustomDicus)
                        RestoreDicRegistryValues(ioRegKeyCustomDicus)
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioTemp
            End If

            '--> Restaure all application values if available
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            '--> Close working file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            '--> Close all other files
            ioTemp = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If ioTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '--> Ending trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioTemp
            End If

            '--> Allways do the following
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            '--> Close all files in working folders
            ioTemp = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If ioTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '--> Ending trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioTemp
            End If

            '----- Specific Code ------ 
            ' Suppression du fichier JALRALOR.DIC
            DeleteDictionnary("JALRALOR.DIC")

            ' Ouvre la clé des dictionnaires personnalisés de Word
            ioRegKeyCustomDicus = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries", True)
            ' When the key is missing, the lists are kept. Otherwise they are released once
            ' the original values are written back.
            If Not (ioRegKeyCustomDicus Is Nothing) Then
                ' Efface les valeurs enregistrées dans le registre
                ClearDicRegistryValues(ioRegKeyCustomDicus)
                ' Restaure les valeurs originelles des dictionnaires
                RestoreDicRegistryValues(ioRegKeyCustomDicus)
                ioRegKeyCustomDicus.Close()
                ' Libère les listes qui viennent d'être définies
                pioRegistryNewDictionnaries = Nothing
                pioRegistryOldDictionnaries = Nothing
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim jalralorEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x4309_TestComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorEx
        Finally
            ' The key is closed here as well, in case an error left it open, and the
            ' reference is dropped.
            If Not (ioRegKeyCustomDicus Is Nothing) Then ioRegKeyCustomDicus.Close()
            ioRegKeyCustomDicus = Nothing
        End Try

        '--> Ending trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "TestComplete")

        Return MyBase.TestComplete()

    End Function
#End Region

#End Region

#End Region


#Region " Specific methods "

    '--> Delete a dictionary
    Private Sub DeleteDictionnary(ByVal DicoName As String)
        Dim ioDictionnary As Object = Nothing
        Dim isDicoName As String = ""
        Dim isDictionnaryPath As String = ""
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "DeleteDictionnary")

        For ieCnter As Integer = 1 To My.Component.ApplicationManager.Application.CustomDictionaries.Count
            ' A failure while reading one entry is ignored, and the loop moves on to the next
            ' dictionary.
            Try
                ' Word collections start at 1, so the counter runs from 1 to Count. Item, Name
                ' and Path are reached by late binding through InvokeMember.
                ioDictionnary = My.Component.ApplicationManager.Application.CustomDictionaries.GetType.InvokeMember("Item", Reflection.BindingFlags.InvokeMethod, Nothing, My.Component.ApplicationManager.Application.CustomDictionaries, New Object() {ieCnter})
                isDicoName = ioDictionnary.GetType.InvokeMember("Name", Reflection.BindingFlags.GetProperty, Nothing, ioDictionnary, New Object() {}).ToString
                If isDicoName = DicoName Then
                    isDictionnaryPath = ioDictionnary.GetType.InvokeMember("Path", Reflection.BindingFlags.GetProperty, Nothing, ioDictionnary, New Object() {}).ToString
                    ' The file path is the dictionary's Path and Name joined by a backslash.
                    ' Nothing is deleted if that file does not exist.
                    If My.Computer.FileSystem.FileExists(isDictionnaryPath & "\" & isDicoName) Then
                        My.Computer.FileSystem.DeleteFile(isDictionnaryPath & "\" & isDicoName)
                    End If
                    ' Only the first dictionary with a matching name is handled.
                    Exit For
                End If
            Catch ex As Exception
            End Try
        Next

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "DeleteDictionnary")
    End Sub

    '--> Récupère les valeurs de la clé de registre CustomDictionaries dans les deux listes
    Private Sub GetDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        ' Name where a string value is stored
        Dim isRegName As String

        'Beginning trace and notification
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "GetDicRegistryValues")

        Try
            ' This adds to both lists, so they must already exist, as InitComplete makes sure
            ' just before the call. A key with no values leaves both lists empty.
            For Each isRegName In regKey.GetValueNames()
                ' Two separate RegistryValue objects are built for each value because
                ' SetNewDicRegistryValues changes Name on the new list. If both lists shared
                ' one object, the original names needed for restoring would be lost.
                Me.pioRegistryOldDictionnaries.Add(New RegistryValue(isRegName, regKey.GetValueKind(isRegName), regKey.GetValue(isRegName)))
                Me.pioRegistryNewDictionnaries.Add(New RegistryValue(isRegName, regKey.GetValueKind(isRegName), regKey.GetValue(isRegName)))
            Next
        Catch jalralorExceptionEnCours As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
            Throw
        Catch ex As System.Exception
            Dim jalralorEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction GetDicRegistryValues du point : " + Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x4309_GetDicRegistryValues_Error
            Trace.TraceError("Error : " + jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
            Throw jalralorEx
        End Try
    End Sub

    '--> Efface les valeurs de la clé de registre des dictionnaires
    Private Sub ClearDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        ' Name where a string value is stored
        Dim isRegName As String

        'Beginning trace and notification
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ClearDicRegistryValues")

        Try
            ' GetValueNames returns an array taken before the loop starts, so deleting values
            ' during the loop does not change what is iterated.
            For Each isRegName In regKey.GetValueNames()
                regKey.DeleteValue(isRegName)
            Next
        Catch ex As System.Exception
            Dim jalralorEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction ClearDicRegistryValues du point : " + Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x4309_ClearDicRegistryValues_Error
            Trace.TraceError("Error : " + jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ClearDicRegistryValues")
            Throw jalralorEx
        End Try
    End Sub

    '--> Insert le dictionnaire JALRALOR dans la liste originale et actualise son numéro 
    Private Sub SetNewDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        Dim iscurValueArray() As String

        'Beginning trace and notification
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "SetNewDicRegistryValues")

        Try
            ' Ajoute le dictionnaire JALRALOR à la première ligne de la liste réordonnée
            regKey.SetValue("1", "JALRALOR.DIC", Microsoft.Win32.RegistryValueKind.String)
            ' This renames the entries of pioRegistryNewDictionnaries in place.
            ' pioRegistryOldDictionnaries holds separate objects, so the original names stay
            ' available to RestoreDicRegistryValues.
            For Each ioCurReg As RegistryValue In pioRegistryNewDictionnaries
                Select Case ioCurReg.Type
                    Case Microsoft.Win32.RegistryValueKind.String
                        ' A String value's name is read as a whole number and raised by one,
                        ' so "1" becomes "2" and "2" becomes "3". This frees name "1" for the
                        ' JALRALOR entry written above. A name that is not an integer makes
                        ' CType throw, and the error is reported as
                        ' SetNewDicRegistryValues_Error.
                        ioCurReg.Name = (CType(ioCurReg.Name, Integer) + 1).ToString
                    Case Microsoft.Win32.RegistryValueKind.Binary
                        ' For Binary values the name is split on "_" and only a numeric first
                        ' part is raised. For example, "2_x" becomes "3_x". The first two
                        ' parts are then joined again. A name whose first part is not numeric
                        ' is written back unchanged.
                        iscurValueArray = Split(ioCurReg.Name, "_")
                        If IsNumeric(iscurValueArray(0)) Then
                            iscurValueArray(0) = (CInt(iscurValueArray(0)) + 1).ToString
                            ioCurReg.Name = iscurValueArray(0) & "_" & iscurValueArray(1)
                        End If
                End Select
                ' Every entry of the new list is written here. Kinds other than String and
                ' Binary keep their original names.
                regKey.SetValue(ioCurReg.Name, ioCurReg.Value, ioCurReg.Type)

            Next
        Catch ex As System.Exception
            Dim jalralorEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction SetNewDicRegistryValues du point : " + Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x4309_SetNewDicRegistryValues_Error
            Trace.TraceError("Error : " + jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "SetNewDicRegistryValues")
            Throw jalralorEx
        End Try
    End Sub

    '--> Restaure les valeurs originales des dictionnaires dans le registre
    Private Sub RestoreDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)

        'Beginning trace and notification
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "RestoreDicRegistryValues")

        Try
            ' Values are written back with their saved names, kinds and data. The caller has
            ' already emptied the key, so the result matches the key as it was read in
            ' InitComplete.
            For Each ioCurReg As RegistryValue In pioRegistryOldDictionnaries
                regKey.SetValue(ioCurReg.Name, ioCurReg.Value, ioCurReg.Type)
            Next
        Catch ex As System.Exception
            Dim jalralorEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction RestoreDicRegistryValues du point : " + Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x4309_RestoreDicRegistryValues_Error
            Trace.TraceError("Error : " + jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "RestoreDicRegistryValues")
            Throw jalralorEx
        End Try
    End Sub

#End Region

End Class
