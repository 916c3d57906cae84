' Runs the pre-initialization steps for a PowerPoint-based AU. The checks confirm that the
' PowerPoint interop type can be loaded and that the current user's Office 12.0 registry key
' exists. They refuse to continue while an existing PowerPoint process is busy, make sure an
' application instance is alive, and capture the user's current PowerPoint folder and tooltip
' settings from the registry. The ReadyState-returning checks give back either Ok or an exit state
' carrying a warning message built from resource strings. All four methods share one error
' pattern: a WindowsApplicationException passes through untouched, any other exception is wrapped
' with a method-specific ErrorNumber, and trace indentation is undone in Finally.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports System.Resources
Imports System.Windows.Forms

Namespace My.Component

    ''' <summary>
    ''' Holds only Shared members and is never instantiated, so all state it touches lives in
    ''' DialogBox and ApplicationManager.
    ''' </summary>
    Friend NotInheritable Class PreInit

        ''' <summary>
        ''' Private constructor blocks creation of instances because every member is called through
        ''' the class name.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' -----------------------------------------------------------------------
        '''  Id Exception  / Description
        ''' -----------------------------------------------------------------------
        Friend Enum enuExceptionNumber
            ''' <summary>
            ''' Each value is assigned as ErrorNumber by exactly one method's generic Catch, so a
            ''' caller can tell which pre-initialization step failed.
            ''' </summary>
            PreInit_CommonTasks_Error = 2032069
            PreInit_SaveParamApplication_Error = 2032070
            PreInit_IsDialogBoxClosed_Error = 2032071
            PreInit_isApplicationInstalled_Error = 2032106
        End Enum

        ''' <remarks>Cette méthode permet de tester si l'application est lancée et, si ce n'est pas le cas,
        ''' d'en créer une nouvelle instance.</remarks>
        Friend Shared Sub CommonTasks(ByVal processName As String, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
            Dim myPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

            ' Indent here is paired with Unindent in Finally, so trace output of later calls stays
            ' aligned even when this method throws.
            Trace.WriteLine("DEBUT function CommonTasks")
            Trace.Indent()

            Try

                ''Initialisation du singleton destiné à contenir les ressources du composant
                DialogBox.getResources = resources

                '---------------------------------------------------------------
                ' Test si l'application est prête à l'emploi
                '---------------------------------------------------------------
                Dim isApplicationAlive As ApplicationManager.EnuApplicationSate

                ' Any state other than Ok, not just one particular failure, leads to a new
                ' instance being created below.
                isApplicationAlive = ApplicationManager.IsApplicationAlive()

                ''Si l'application n'est pas prête alors il faut en créer une nouvelle instance
                If isApplicationAlive <> ApplicationManager.EnuApplicationSate.Ok Then

                    ' The process name is passed straight through; this method does not check
                    ' whether creation succeeded, so failures surface only as exceptions.
                    ApplicationManager.CreateNewApplication(processName)

                End If


            Catch WinExc As WindowsApplicationException
                ' A bare Throw rethrows an already-numbered exception with its original stack
                ' trace and ErrorNumber, instead of wrapping it a second time.
                Throw

            Catch Exc As Exception
                ' Any other failure is wrapped so callers only ever receive
                ' WindowsApplicationException from this method, with the inner exception kept for
                ' diagnosis.
                Dim myWinExc As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de préinitialisation d'une AU", Exc)
                myWinExc.ErrorNumber = enuExceptionNumber.PreInit_CommonTasks_Error

                Trace.TraceError("Error : " & myWinExc.ToString)

                Throw myWinExc

            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CommonTasks")
            End Try

        End Sub


        ''' <summary>
        ''' Enregistre les éléments relatifs aux logiciels applicatifs PowerPoint
        ''' si ceux-ci ont été installés avant l'AU pour connaître les réperoirs par défauts
        ''' </summary>
        Friend Shared Function SaveParamApplication(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As UserParameters

            ' Path is fixed to the Office 12.0 hive under HKEY_CURRENT_USER, so only that
            ' PowerPoint version's recent-folder settings are captured.
            Dim regKey As String = "SOFTWARE\Microsoft\Office\12.0\Powerpoint\RecentFolderList"
            Dim rk As Microsoft.Win32.RegistryKey = Nothing

            Trace.WriteLine("DEBUT function SaveParamApplication")
            Trace.Indent()

            Try

                Dim CurrentUserParameters As New UserParameters

                '----------------------------------------------------------------------------------------------------------------------

                ' On ouvre
                rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(regKey)

                ' Si la clef n'existe pas alors on l'ajoute
                If rk Is Nothing Then
                    ' Creating the missing key lets the reads below run against an empty key
                    ' instead of failing on Nothing; on a new key every GetValue returns Nothing
                    ' and the Old*Path properties keep their defaults.
                    rk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(regKey)
                End If

                ' Each value is checked before ToString is called, because GetValue returns
                ' Nothing for a missing name and ToString on it would throw.
                If rk.GetValue("Default") IsNot Nothing Then
                    CurrentUserParameters.OldDefaultPath = rk.GetValue("Default").ToString
                End If

                If rk.GetValue("SoundDir") IsNot Nothing Then
                    CurrentUserParameters.OldSoundPath = rk.GetValue("SoundDir").ToString
                End If

                If rk.GetValue("MultimediaDir") IsNot Nothing Then
                    CurrentUserParameters.OldMultimediaPath = rk.GetValue("MultimediaDir").ToString
                End If

                If rk.GetValue("PictureDir") IsNot Nothing Then
                    CurrentUserParameters.OldPicturePath = rk.GetValue("PictureDir").ToString
                End If

                If rk.GetValue("TemplateDir") IsNot Nothing Then
                    CurrentUserParameters.OldTemplatePath = rk.GetValue("TemplateDir").ToString
                End If

                If rk IsNot Nothing Then
                    rk.Close()
                End If

                '----------------------------------------------------------------------------------------------------------------------

                rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Common\Toolbars")


                ' The Toolbars key is optional; when it is absent DisplayToolTips is left at its
                ' default.
                If rk IsNot Nothing Then
                    ' enregistre la valeur existante
                    CurrentUserParameters.DisplayToolTips = rk.GetValue("ScreenTipScheme", "0").ToString
                    rk.Close()
                End If

                Trace.TraceInformation("Retour : OK")
                ' Returning inside Try still runs Finally, so the trace indentation is restored on
                ' this path too.
                Return CurrentUserParameters

            Catch winExc As WindowsApplicationException
                Throw

            Catch Exc As Exception
                Dim myWinExc As New WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur liés à l'application", Exc)
                myWinExc.ErrorNumber = enuExceptionNumber.PreInit_SaveParamApplication_Error

                Trace.TraceError("Error : " & myWinExc.ToString)

                Throw myWinExc

            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function SaveParamApplication")
            End Try

        End Function

        ''' <summary>
        ''' Test si la boite de dialogue est déjà ouverte
        ''' </summary>
        ''' <returns>un enumérateur représentant l'état si la boite de dialogue est déjà ouverte ou bien aucune</returns>
        ''' <remarks>Le test consiste à tester si une application est encore utilisée</remarks>
        Friend Shared Function IsDialogBoxClosed(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As ReadyState

            ' Created up front but filled only in the busy branch; the Ok result carries no
            ' message.
            Dim Message As New MessageBoxContent

            Trace.WriteLine("DEBUT function IsDialogBoxClosed")
            Trace.Indent()

            Try
                ''Initialisation du singleton destiné à contenir les ressources du composant
                DialogBox.getResources = resources

                ' The lookup result is not returned but stored in ApplicationManager, and it is
                ' read back through getProcess on the next line.
                ApplicationManager.GetExistingProcess(resources.GetStringValue("ApplicationProcessName"))

                ' AndAlso ensures IsApplicationBusy runs only when a process was found; when no
                ' process exists the dialog is treated as closed and Ok is returned.
                If ApplicationManager.getProcess IsNot Nothing AndAlso ApplicationManager.IsApplicationBusy() Then

                    With Message
                        .Message = resources.GetStringValue("General_Message_I")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndExit")

                    ' ShowDialogAndExit tells the caller to show the exclamation warning built
                    ' from General_Message_I, then stop.
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndExit, Message)

                Else

                    Trace.TraceInformation("Retour : Ok")

                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                End If

            Catch WinExc As WindowsApplicationException
                Throw

            Catch Exc As Exception
                ' As in the other methods, only unexpected exceptions get this method's own error
                ' number.
                Dim myWinExc As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur l'existence d'une imprimante", Exc)
                myWinExc.ErrorNumber = enuExceptionNumber.PreInit_IsDialogBoxClosed_Error

                Trace.TraceError("Error : " & myWinExc.ToString)

                Throw myWinExc

            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function IsDialogBoxClosed")
            End Try

        End Function


        ''' <summary>
        ''' Test si PowerPoint est déjà installé puis test s'il a déjà été initialisé
        ''' </summary>
        ''' <returns>l'état de préparation de l'application</returns>
        Friend Shared Function isApplicationInstalled(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As ReadyState

            ' Stays Nothing unless one of the two failure branches builds a warning.
            Dim Message As MessageBoxContent = Nothing
            Dim rk As Microsoft.Win32.RegistryKey = Nothing

            Trace.WriteLine("DEBUT function PreInit.isApplicationInstalled")
            Trace.Indent()

            Try

                ' GetType returns Nothing when the PowerPoint 2007 program (its object model) is not
                ' installed, which gives the warning.
                If Type.GetType("Microsoft.Office.Interop.PowerPoint.Application, Microsoft.Office.Interop.PowerPoint") Is Nothing Then

                    ' When the interop type cannot be loaded, the registry is not checked and the
                    ' caller gets the General_Message_H warning.
                    Message = New MessageBoxContent
                    With Message
                        .Message = resources.GetStringValue("General_Message_H")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndImmediateExit")
                    ' ShowDialogAndImmediateExit is used for both install failures, unlike the
                    ' busy case in IsDialogBoxClosed, which returns ShowDialogAndExit.
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndImmediateExit, Message)

                End If

                '----------------------------------------------------------------------------------------------------------------------

                ' On ouvre
                rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0")

                ' Si la clef n'existe pas alors on affiche un message comme quoi l'appli n'est pas encore initialisé
                If rk Is Nothing Then

                    ' Only the existence of the Office 12.0 key is checked, no value inside it; a
                    ' missing key is reported with General_Message_J as an application not yet
                    ' initialized.
                    Message = New MessageBoxContent
                    With Message
                        .Message = resources.GetStringValue("General_Message_J")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndImmediateExit")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndImmediateExit, Message)

                End If

                ' The key is opened only to test its existence, so it is closed right away before
                ' returning.
                rk.Close()

                Trace.TraceInformation("Retour : Ok")
                ' Ok is reached only when the interop type loads and the Office 12.0 key exists;
                ' for example, a present type but missing key returns at the earlier branch
                ' instead.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch WinExc As WindowsApplicationException
                Throw

            Catch Exc As Exception
                Dim myWinExc As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode isApplicationInstalled de préinitialisation d'une AU", Exc)
                ' The wrapped exception is traced before its ErrorNumber is set, then rethrown
                ' with PreInit_isApplicationInstalled_Error.
                Trace.TraceError("Error : " & myWinExc.ToString)
                myWinExc.ErrorNumber = enuExceptionNumber.PreInit_isApplicationInstalled_Error
                Throw myWinExc

            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function PreInit.isApplicationInstalled")
            End Try

        End Function

    End Class
End Namespace
