Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports OExcel = Microsoft.Office.Interop.Excel

Namespace My.Component


    ''' <summary>
    ''' Classe de tâches à effectuer avant d'attaquer l'AU. 
    ''' </summary>
    Friend NotInheritable Class PreInit

#Region "Constantes privées"

#Region "Windows APIs"
        ''' <summary>
        ''' The return value reports whether the window was visible before the call, not whether the
        ''' call succeeded, so callers here ignore it.
        ''' </summary>
        Private Declare Auto Function ShowWindow Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal nCmdShow As enuWindowShowStyle) As Boolean

#End Region

#End Region

#Region "Méthodes internes"

        ''' <summary>
        ''' Effectue des tâches communes à tous les modes avant d'attaquer l'AU. 
        ''' </summary>
        ''' <param name="processName">Nom du processus</param>
        Friend Shared Sub CommonTasks(ByVal processName As String)

            Dim state As ApplicationManager.EnuApplicationSate

            Dim currentWorkbook As OExcel.Workbook = Nothing
            Dim i As Integer

            TraceHelp.DebutTrace("PreInit", "CommonTasks")

            Try

                ' Vérification de l'état de l'application
                state = ApplicationManager.IsApplicationAlive

                ' Création d'une nouvelle application si elle n'est pas disponible
                If state <> ApplicationManager.EnuApplicationSate.Ok Then
                    ' Any state other than Ok, not only a dead process, leads to a new instance
                    ' started under processName.
                    ApplicationManager.CreateNewApplication(processName)
                End If

                ' On ferme tous les classeurs excels s'ils étaient déja ouverts
                For i = CType(ApplicationManager.Application, OExcel._Application).Workbooks.Count To 1 Step -1
                    currentWorkbook = CType(ApplicationManager.Application, OExcel._Application).Workbooks.Item(i)
                    ' Every workbook open in the attached instance is closed, so the exercise
                    ' starts with none left from earlier work.
                    currentWorkbook.Close()
                    currentWorkbook = Nothing
                Next

                ' Si on est sous Windows NT, hors version majeure 5
                If Environment.OSVersion.Platform = PlatformID.Win32NT And Environment.OSVersion.Version.Major <> 5 Then
                    ' Skipped on Windows NT major version 5. On every other NT version the Excel
                    ' window is brought to the front once the workbooks are closed.
                    ReduceAndMaximize()
                End If

            Catch ex As WindowsApplicationException

                TraceHelp.FinTrace("PreInit", "CommonTasks")

                ' A WindowsApplicationException is rethrown as is, so one raised by
                ' ReduceAndMaximize keeps its own error number instead of
                ' PreInit_CommonTasks_Error.
                Throw

            Catch ex As Exception

                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de préinitialisation d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreInit_CommonTasks_Error

                Trace.TraceError("Error : " & newEx.ToString())

                TraceHelp.FinTrace("PreInit", "CommonTasks")

                Throw newEx

            End Try

            TraceHelp.FinTrace("PreInit", "CommonTasks")

        End Sub

        ''' <summary>
        ''' Possibilité pour l'AU de sauvegarder certains paramètres utilisateurs (service ImportExportFiles). </summary>
        ''' <param name="resources">Ensemble de ressources de l'AU</param>
        ''' <param name="sPathFileMacro">Chemin du fichier qui contient les macros</param>
        Friend Shared Function SaveParamUser(ByVal resources As Client.Plugin.Base.V1.ResourceManager, _
                                                ByVal sPathFileMacro As String) _
                                As UserParameters

            Dim workBook As OExcel.Workbook = Nothing
            Dim userPath As Microsoft.Win32.RegistryKey = Nothing

            TraceHelp.DebutTrace("PreInit", "SaveParamUser")

            Try

                ' Création d'un objet userParameters
                Dim userParameters As New UserParameters

                ' Ouverture du classeur contenant les macros et lecture du chemin d'accès par défaut à l'environnement de travail
                workBook = CType(ApplicationManager.Application, OExcel._Application).Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(sPathFileMacro, resources.GetStringValue("File_Macro"))))
                CType(ApplicationManager.Application, OExcel._Application).Visible = True
                ' The macro name is built as file!module.GetRep, e.g. File_Macro "M.xlsm" and
                ' ModuleName_Macro "Mod1" give "M.xlsm!Mod1.GetRep". The workbook must be open for
                ' Run to find it. A macro that returns Nothing makes ToString throw, which
                ' surfaces as PreInit_SaveParamUser_Error.
                userParameters.OldFilePath = CType(ApplicationManager.Application, OExcel._Application).Run(resources.GetStringValue("File_Macro") & "!" & resources.GetStringValue("ModuleName_Macro") & ".GetRep").ToString()

                ' Closed only after the macro result has been read into OldFilePath.
                workBook.Close()
                workBook = Nothing

                ' Lecture dans la BDR de la valeur de la clé toolstipsScheme
                userPath = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Common\Toolbars")

                ' The key may be absent for this user; the ScreenTip setting is then simply not
                ' saved.
                If userPath IsNot Nothing Then

                    ' When the value is missing, ShowToolTips keeps its UserParameters default.
                    ' The "0" fallback below therefore never applies, because the value was just
                    ' checked.
                    If userPath.GetValue("ScreenTipScheme") IsNot Nothing Then
                        userParameters.ShowToolTips = userPath.GetValue("ScreenTipScheme", "0").ToString
                    End If

                    userPath.Close()
                End If

                ' Sauvegarder les commentaires sous forme d'indicateurs
                userParameters.CommentStatus = CType(ApplicationManager.Application, OExcel._Application).DisplayCommentIndicator

                Trace.TraceInformation("Retour : OK")
                TraceHelp.FinTrace("PreInit", "SaveParamUser", "userParameters")

                Return userParameters

            Catch ex As WindowsApplicationException

                TraceHelp.FinTrace("PreInit", "SaveParamUser")

                Throw

            Catch ex As Exception

                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreInit_SaveParamUser_Error

                Trace.TraceError("Error : " & newEx.ToString())

                TraceHelp.FinTrace("PreInit", "SaveParamUser")

                Throw newEx

            Finally

                ' Libération des objets
                If workBook IsNot Nothing Then
                    workBook.Close(False)
                End If
                workBook = Nothing
                userPath = Nothing

            End Try

        End Function

        ''' <summary>
        ''' Permet de savoir si l'application utilisée dans l'AU est valide, c'est-à-dire si:
        ''' - elle ne requiert pas une interprétation en 64bits alors que l'application est x32bits
        ''' - elle ne requiert pas une interprétation en 32bits alors que l'application est x64bits
        ''' - elle fait appel à une application qui n'est pas sur le poste.
        ''' </summary>
        ''' <param name="resources">Resources des messages traduits</param>
        ''' <returns>Le statut du readiState</returns>
        Friend Shared Function IsValidApplication(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Reused for the first failure; the registry failure builds a fresh instance.
            Dim content As Client.Plugin.Base.V1.Forms.MessageBoxContent = _
                                 New Client.Plugin.Base.V1.Forms.MessageBoxContent()
            Dim currentKey As Microsoft.Win32.RegistryKey = Nothing

            TraceHelp.DebutTrace("PreInit", "IsValidApplication")

            Try

                ' Vérification que l'app Excel est installée sur le poste
                If Type.GetType("Microsoft.Office.Interop.Excel.ApplicationClass, Microsoft.Office.Interop.Excel") Is Nothing Then

                    With content

                        .Message = resources.GetStringValue("General_Message_E")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation

                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndImmediateExit")
                    TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")

                    Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                                Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, content)

                End If

                ' Vérification de l'existence de la clé Office dans la BDR
                currentKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0")

                ' Both checks must pass. Message E reports the missing ProgID and message H the
                ' missing Office 12.0 key under HKCU.
                If currentKey Is Nothing Then

                    content = New Client.Plugin.Base.V1.Forms.MessageBoxContent()

                    With content

                        .Message = resources.GetStringValue("General_Message_H")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation

                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndImmediateExit")
                    TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")

                    Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                                Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, content)

                Else
                    ' Closed only here, since a Nothing key has nothing to close.
                    currentKey.Close()

                End If

                Trace.TraceInformation("Retour : Ok")
                TraceHelp.FinTrace("PreInit", "IsValidApplication", "Ok")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException

                TraceHelp.FinTrace("PreInit", "IsValidApplication")

                Throw

            Catch ex As Exception

                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreInit_IsValidApplication_Error

                Trace.TraceError("Error : " & newEx.ToString())
                TraceHelp.FinTrace("PreInit", "IsValidApplication")

                Throw newEx

            End Try

        End Function


#End Region

#Region "Méthodes privées"

        ''' <summary>
        ''' Méthode permettant à l'application de se réduire puis se maximiser
        ''' afin de se placer au premier plan.
        ''' </summary>
        Private Shared Sub ReduceAndMaximize()

            TraceHelp.DebutTrace("PreInit", "ReduceAndMaximize")

            Try
                ' Si l'application est masquée, on la rend visible
                If CType(ApplicationManager.Application, OExcel._Application).Visible = False Then
                    CType(ApplicationManager.Application, OExcel._Application).Visible = True
                End If

                ' Refresh drops the cached process data, so MainWindowHandle is read again after
                ' Visible was set instead of returning a value captured before the window was
                ' shown.
                ApplicationManager.getProcess.Refresh()

                Threading.Thread.Sleep(100)

                ' Récupération du handle de la fenêtre
                Dim wordHandle As IntPtr = ApplicationManager.getProcess.MainWindowHandle

                ' On réduit la fenêtre pour la ré-afficher agrandie
                ShowWindow(wordHandle, enuWindowShowStyle.ShowMinimized)
                ' The minimize then maximize pair is what brings the window to the front;
                ' maximizing alone on an already maximized window would not change the Z-order.
                ShowWindow(wordHandle, enuWindowShowStyle.ShowMaximized)

            Catch ex As WindowsApplicationException

                TraceHelp.FinTrace("PreInit", "ReduceAndMaximize")

                Throw

            Catch ex As Exception

                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la réduction puis agrandissement de l'application", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreInit_ReduceAndMaximize_Error

                Trace.TraceError("Error : " & newEx.ToString())

                TraceHelp.FinTrace("PreInit", "ReduceAndMaximize")

                Throw newEx

            End Try

            ' Reached only on success; each Catch closes the trace itself before rethrowing.
            TraceHelp.FinTrace("PreInit", "ReduceAndMaximize")
        End Sub

#End Region

#Region "Structures et énumérations privées"

#Region "Windows APIs"
        ''' <summary>
        ''' Enumération du style de fenetres
        ''' </summary>
        Private Enum enuWindowShowStyle As Integer
            ''' <summary>
            ''' These values are passed straight to ShowWindow as nCmdShow, so they must keep the
            ''' Win32 codes (2 minimizes, 3 maximizes).
            ''' </summary>
            Hide = 0
            ShowNormal = 1
            ShowMinimized = 2
            ShowMaximized = 3
        End Enum

#End Region

#End Region

#Region "Enumerations internes"

        ''' <summary>
        ''' Enumération des exceptions de la classe PreInit.
        ''' </summary>
        Friend Enum enuExceptionNumber As Integer
            'CommonTasks
            PreInit_CommonTasks_Error = 2005786

            'SaveParamUser
            PreInit_SaveParamUser_Error = 2005787

            'IsValidApplication
            PreInit_IsValidApplication_Error = 2005843

            'ReduceAndMaximize
            PreInit_ReduceAndMaximize_Error = 2005844

        End Enum

#End Region


    End Class

End Namespace
