' Prepares a Word automation session before an assigned unit starts. isApplicationInstalled checks
' that the Word interop type loads and that the user's Word registry data exists, and returns a
' ReadyState that either lets startup continue or asks the caller to show a warning and exit.
' CommonTasks hands the dialog resources to DialogBox, reuses or starts Word through
' ApplicationManager, closes every open document, then resizes the window through
' ReduceAndMaximize. SaveParamApplication reads ApplicationManager.Application, so it needs a live
' Word instance such as the one CommonTasks ensures, and it returns a snapshot of user settings
' taken before it changes a registry value. Every routine wraps unexpected exceptions in a
' WindowsApplicationException tagged with its own enuExceptionNumber value, rethrows ones already
' of that type unchanged, and restores the Trace indentation in Finally.
Option Explicit On


Imports MDIRS = Jalralor.Editions.Common
Imports MWinApp = Jalralor.Editions.Common.Exceptions

Imports Microsoft.Win32
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word
Imports PluginCommon = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports PluginTools = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports MsWord = Microsoft.Office.Interop.Word

Namespace My.Component
''' <summary>
''' Holds only shared members and no mutable state, so the routines can be called without creating
''' an instance.
''' </summary>
Friend NotInheritable Class PreInit

    ' *************************************************************************************
    ' Routine callées pendant la pré-initialisation 
    ' Préfixer de l'objet par PreInit.
    ' *************************************************************************************

#Region "Déclaration Api"

    ''' <summary>
    ''' Delegate that forwards a window handle and show style to Desktop.ShowWindow, so the code
    ''' below calls it like a plain function.
    ''' </summary>
    Private Shared ReadOnly ShowWindow As Func(Of IntPtr, enuWindowShowStyle, Boolean) = Function(hwnd, nCmdShow) OfficeStandIn.Desktop.ShowWindow(hwnd, nCmdShow)
    ''' <summary>
    ''' Values passed as the show style; only ShowMinimized and ShowMaximized are used in this
    ''' class.
    ''' </summary>
    Private Enum enuWindowShowStyle As Integer
        Hide = 0
        ShowNormal = 1
        ShowMinimized = 2
        ShowMaximized = 3
    End Enum

#End Region

#Region "Numéro des erreurs"

    ''' <summary>
    ''' Each routine sets exactly one of these numbers on the exception it builds, so a caller can
    ''' tell which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        PreInit_CommonTasks_Error = 2021536
        PreInit_SaveParamApplication_Error = 2021537
        PreInit_ReduceAndMaximize_Error = 2022118
        PreInit_isApplicationInstalled_Error = 2022119
    End Enum

#End Region

#Region "Routines de pré-initialisation"

    ''' <summary>
    ''' processName is used only when ApplicationManager reports the current Word instance is not
    ''' usable and a new one must be created.
    ''' </summary>
    Friend Shared Sub CommonTasks(ByVal processName As String, ByVal resources As PluginTools.ResourceManager)

        Trace.WriteLine("DEBUT function PreInit.CommonTasks")
        Trace.Indent()

        Dim newException As MDIRS.Exceptions.WindowsApplicationException
        Dim oldDocument As MsWord.Document
        Dim j As Integer
        Dim appState As ApplicationManager.EnuApplicationSate

        Try
            ' Set before any other step so that dialogs raised during the rest of startup use
            ' these resources.
            AssignedUnits.Tools.DialogBox.getResources = resources
            appState = ApplicationManager.IsApplicationAlive
            If appState <> ApplicationManager.EnuApplicationSate.Ok Then
                ApplicationManager.CreateNewApplication(processName)
            End If

            ' Walks the collection from the end because each Close removes an item and shifts the
            ' later indexes; with 3 documents it closes items 3, 2 and then 1, while a forward
            ' loop would skip documents.
            For j = ApplicationManager.Application.Documents.Count To 1 Step -1
                oldDocument = ApplicationManager.Application.Documents.Item(j)
                oldDocument.Close()
                oldDocument = Nothing
            Next

            ' Runs only after every document is closed, so the window is resized with an empty
            ' Word session.
            ReduceAndMaximize()

        Catch ex As MDIRS.Exceptions.WindowsApplicationException
            ' An exception that is already wrapped passes through unchanged, so the error number
            ' set at its source is kept.
            Throw

        Catch ex As Exception
            newException = New MDIRS.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de préinitialisation d'une AU", ex)
            Trace.TraceError("Error : " & newException.ToString)
            newException.ErrorNumber = enuExceptionNumber.PreInit_CommonTasks_Error
            Throw newException

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function PreInit.CommonTasks")
        End Try

    End Sub

    ''' <summary>
    ''' The resources argument is not read here; the result holds the values needed to put the
    ''' user's settings back later.
    ''' </summary>
    Friend Shared Function SaveParamApplication(ByVal resources As PluginTools.ResourceManager) As AssignedUnits.Tools.UserParameters

        Trace.WriteLine("DEBUT function " & System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Trace.Indent()
        Dim regKey As RegistryKey = Nothing

        Try
            Dim userParameters As New AssignedUnits.Tools.UserParameters

            ' Sauvegarde des paramètres actuels
            userParameters.OldDocumentPath = ApplicationManager.Application.Options.DefaultFilePath(MsWord.WdDefaultFilePath.wdDocumentsPath)
            ' The two default paths and the user address are read before anything else changes the
            ' session.
            userParameters.OldFolderPath = ApplicationManager.Application.Options.DefaultFilePath(MsWord.WdDefaultFilePath.wdCurrentFolderPath)
            userParameters.UserAddress = ApplicationManager.Application.UserAddress

            ' Sauvegarde du tooltippInfoScheme
            regKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Common\Toolbars")
            ' When the Toolbars key or the ScreenTipScheme value is missing, DisplayToolTips keeps
            ' whatever UserParameters gives it by default.
            If regKey IsNot Nothing Then
                If regKey.GetValue("ScreenTipScheme") IsNot Nothing Then
                    userParameters.DisplayToolTips = regKey.GetValue("ScreenTipScheme", "0").ToString()
                End If
                regKey.Close()
            End If

            ' Modification de la base de registre pour ne pas avoir d'alerte
            ' lors du chargement de la macro Normal.dot.
            regKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Word\Options", True)
            ' The Options key is opened writable; if it does not exist, SqlSecurity is left unset
            ' and nothing is written.
            If regKey IsNot Nothing Then
                If regKey.GetValue("SQLSecurityCheck") IsNot Nothing Then
                    userParameters.SqlSecurity = regKey.GetValue("SQLSecurityCheck", "0").ToString()
                Else
                    ' Records "-1" when the value is absent instead of leaving the field unset.
                    userParameters.SqlSecurity = "-1"
                End If
                ' The previous value is captured first; writing before reading would leave the
                ' snapshot holding the new 0.
                regKey.SetValue("SQLSecurityCheck", "0", RegistryValueKind.DWord)
                regKey.Close()
            End If


            Trace.TraceInformation("Retour : OK")
            Return userParameters

        Catch ex As MDIRS.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim newException As New MDIRS.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur liés à l'application", ex)
            Trace.TraceError("Error : " & newException.ToString)
            newException.ErrorNumber = enuExceptionNumber.PreInit_SaveParamApplication_Error
            Throw newException

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try

    End Function

#End Region


#Region "Routines de pré-initialisation Word"

    ''' <summary>
    ''' Makes Word visible, then sends a minimize followed by a maximize to its main window.
    ''' </summary>
    Private Shared Sub ReduceAndMaximize()
        Trace.WriteLine("DEBUT function ReduceAndMaximize")
        Trace.Indent()

        Try
            ' La réduction de l'application masque la fenêtre de tache
            If Not ApplicationManager.Application.Visible Then
                ApplicationManager.Application.Visible = True
            End If

            ' Refresh discards the cached process data so MainWindowHandle reflects the window as
            ' it is now, after Visible has been set.
            ApplicationManager.getProcess.Refresh() 'Mise à jour de l'état du process
            System.Threading.Thread.Sleep(100) ' nécessaire pour mettre à jour l'état du process

            ' Il faut set l'état de la fenêtre à minimisé et ensuite à maximisé
            Dim hWnd As IntPtr = ApplicationManager.getProcess.MainWindowHandle
            ' The same handle is used for both calls, read once after the refresh and pause.
            ShowWindow(hWnd, enuWindowShowStyle.ShowMinimized)
            ShowWindow(hWnd, enuWindowShowStyle.ShowMaximized)


        Catch ex As MDIRS.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim newException As New MDIRS.Exceptions.WindowsApplicationException("Une erreur est survenue durant la réduction puis agrandissement de l'application", ex)
            newException.ErrorNumber = enuExceptionNumber.PreInit_ReduceAndMaximize_Error
            Trace.TraceError("Error : " & newException.ToString)
            Throw newException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function ReduceAndMaximize")
        End Try
    End Sub

    ''' <summary>
    ''' Returns ShowDialogAndImmediateExit with a warning message when Word cannot be used,
    ''' otherwise an Ok state with no message; resources supplies the message and title texts.
    ''' </summary>
    Friend Shared Function isApplicationInstalled(ByVal resources As PluginTools.ResourceManager) As PluginCommon.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function PreInit.isApplicationInstalled")
        Trace.Indent()

        Dim msgboxConstent As PluginTools.Forms.MessageBoxContent = Nothing
        Dim regKey_Classes As RegistryKey = Nothing
        Dim regKey_Data As RegistryKey = Nothing

        Try

            'Vérifie qu'une version de Word est installée sur le poste client
            If System.Type.GetType("Microsoft.Office.Interop.Word.Application, Microsoft.Office.Interop.Word") Is Nothing Then
                ' Type.GetType with an assembly-qualified name returns Nothing when the interop
                ' assembly cannot be loaded, which is taken to mean Word is not installed.
                msgboxConstent = New PluginTools.Forms.MessageBoxContent
                With msgboxConstent
                    .Message = resources.GetStringValue("General_Message_G")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With

                Trace.TraceInformation("Retour : ShowDialogAndImmediateExit")
                Return New PluginCommon.AssignedUnit.ReadyState(PluginCommon.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, msgboxConstent)
            End If

            ' Vérifie qu'une session Word a déjà été inialisée
            regKey_Classes = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0")
            regKey_Data = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Word\Data")
            ' Or and OrElse have equal precedence and are evaluated left to right, so this reads
            ' as (Classes missing Or Data missing) OrElse Settings missing; GetValue is reached
            ' only when both keys were opened.
            If regKey_Classes Is Nothing Or regKey_Data Is Nothing OrElse regKey_Data.GetValue("Settings") Is Nothing Then
                msgboxConstent = New PluginTools.Forms.MessageBoxContent
                With msgboxConstent
                    .Message = resources.GetStringValue("General_Message_H")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With

                ' Ferme les clés de registre afin de ne pas être bloqué 
                ' sérialisés par les Threads.
                If regKey_Classes IsNot Nothing Then regKey_Classes.Close()
                If regKey_Data IsNot Nothing Then regKey_Data.Close()

                Trace.TraceInformation("Retour : ShowDialogAndImmediateExit")
                Return New PluginCommon.AssignedUnit.ReadyState(PluginCommon.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, msgboxConstent)

            End If

            ' Ferme les clés de registre afin de ne pas être bloqué 
            ' sérialisés par les Threads.
            If regKey_Classes IsNot Nothing Then regKey_Classes.Close()
            If regKey_Data IsNot Nothing Then regKey_Data.Close()

            Trace.TraceInformation("Retour : Ok")
            ' The Ok state carries no message box, so the caller continues startup without showing
            ' a dialog.
            Return New PluginCommon.AssignedUnit.ReadyState(PluginCommon.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As MDIRS.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim newException As New MDIRS.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode isApplicationInstalled de préinitialisation d'une AU", ex)
            Trace.TraceError("Error : " & newException.ToString)
            newException.ErrorNumber = enuExceptionNumber.PreInit_isApplicationInstalled_Error
            Throw newException

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function PreInit.isApplicationInstalled")
        End Try

    End Function

#End Region


End Class
End Namespace
