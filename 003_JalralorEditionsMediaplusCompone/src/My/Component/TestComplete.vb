Imports Microsoft.Win32
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports System.Collections.Generic
Imports System.Collections.Specialized

Namespace My.Component

    Friend NotInheritable Class TestComplete

        ' Liste des codes d'erreurs propres aux tests
        Friend Enum enuExceptionNumber
            ''' <summary>
            ''' Each value becomes the ErrorNumber of the wrapped exception thrown by the method of
            ''' the same name. A WindowsApplicationException is rethrown unchanged and keeps its own
            ''' number.
            ''' </summary>
            TestComplete_RestoreParamApplication_Error = 2032074
            TestComplete_RestoreParamPresentation_Error = 2032075
            TestComplete_CloseWorkingFile_Error = 2032077
            TestComplete_CloseOtherFiles_Error = 2032078
            TestComplete_CommonTasks_Error = 2032079
            TestComplete_CloseNewFiles_Error = 2032080
            TestComplete_CloseAllFilesInJalralorFolders_Error = 2032081
            TestComplete_CloseNewFilesCreated_Error = 2032083
        End Enum

#Region "Variables"

        ''' <summary>
        ''' Set when CommonTasks closes a hidden presentation, then read and cleared by
        ''' QuitAppForHiddenPresentation. Because it is Shared, it stays set across calls until
        ''' cleared.
        ''' </summary>
        Private Shared bQuit As Boolean = False

#End Region

        ''' <summary>
        ''' All members are Shared, and the private constructor prevents instances.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Functions"

        ''' <summary>
        ''' Writes the user's saved folder paths back to PowerPoint's RecentFolderList key and the
        ''' ScreenTip setting back to the Toolbars key. A missing key is skipped without error.
        ''' </summary>
        Friend Shared Sub RestoreParamApplication(ByVal userParameters As UserParameters)
            Dim regKey As RegistryKey = Nothing
            Trace.WriteLine("DEBUT function RestoreParamApplication")
            Trace.Indent()
            Try
                'Chemin par défaut
                regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\12.0\Powerpoint\RecentFolderList", True)
                If regKey IsNot Nothing Then
                    ' An empty saved path removes the value instead of setting it. Nothing counts
                    ' as empty too, since VB compares Nothing equal to "".
                    If userParameters.OldDefaultPath <> "" Then
                        regKey.SetValue("Default", userParameters.OldDefaultPath)
                    Else
                        regKey.DeleteValue("Default", False)
                    End If
                    If userParameters.OldSoundPath <> "" Then
                        ' SoundDir is written as ExpandString so that environment variables in the
                        ' saved path expand when the value is read.
                        regKey.SetValue("SoundDir", userParameters.OldSoundPath, RegistryValueKind.ExpandString)
                    Else
                        regKey.DeleteValue("SoundDir", False)
                    End If
                    If userParameters.OldMultimediaPath <> "" Then
                        regKey.SetValue("MultimediaDir", userParameters.OldMultimediaPath)
                    Else
                        regKey.DeleteValue("MultimediaDir", False)
                    End If
                    If userParameters.OldPicturePath <> "" Then
                        regKey.SetValue("PictureDir", userParameters.OldPicturePath)
                    Else
                        regKey.DeleteValue("PictureDir", False)
                    End If
                    If userParameters.OldTemplatePath <> "" Then
                        regKey.SetValue("TemplateDir", userParameters.OldTemplatePath)
                    Else
                        regKey.DeleteValue("TemplateDir", False)
                    End If
                    regKey.Close()
                End If

                'Toolbar
                regKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Common\Toolbars", True)
                If regKey IsNot Nothing Then
                    ' ScreenTipScheme is overwritten only when it already exists, so this step
                    ' never creates it. It is written as a DWord.
                    If regKey.GetValue("ScreenTipScheme") IsNot Nothing Then
                        regKey.SetValue("ScreenTipScheme", userParameters.DisplayToolTips, RegistryValueKind.DWord)
                    End If
                    regKey.Close()
                End If

            Catch ex As WindowsApplicationException

                'Si l'exception est de type WindowsApplicationException, on la relance telle quelle
                '*********************************************************************************
                Throw

            Catch ex As Exception

                'Si l'exception est "inconnue", on crée un nouvel objet exception dédié
                '**********************************************************************
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur la restauration des paramètres utilisateurs liés à l'application", ex)
                newEx.ErrorNumber = enuExceptionNumber.TestComplete_RestoreParamApplication_Error

                Trace.TraceError("Error : " & newEx.ToString())
                Throw newEx

            Finally
                ' Unindent runs in Finally so the trace indentation stays balanced on every return
                ' and throw, as in each method of this class.
                Trace.Unindent()
                Trace.WriteLine("FIN function RestoreParamApplication")
            End Try
        End Sub

        Friend Shared Sub RestoreParamPresentation(ByVal userParameters As UserParameters)
            Trace.WriteLine("DEBUT function RestoreParamPresentation")
            Trace.Indent()
            Try
                Exit Sub
            Catch ex As WindowsApplicationException
                'Si l'exception est de type WindowsApplicationException, on la relance telle quelle
                '*********************************************************************************
                Throw
            Catch ex As Exception
                'Si l'exception est "inconnue", on crée un nouvel objet exception dédié
                '**********************************************************************
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur la restauration des paramètres utilisateurs liés au Presentation", ex)

                Trace.TraceError("Error : " & newEx.ToString())
                newEx.ErrorNumber = enuExceptionNumber.TestComplete_RestoreParamPresentation_Error
                Throw newEx
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function RestoreParamPresentation")
            End Try
        End Sub

        Friend Shared Sub CloseWorkingFile(ByVal resources As ResourceManager, _
                                            ByVal iNbFile As Integer)
            Dim oPresentation As Presentation = Nothing

            Trace.WriteLine("DEBUT function CloseWorkingFile")
            Trace.Indent()
            Try
                ' For each i from 1 to iNbFile, the resource File_DestinationName_i names a
                ' working file, and names are compared case-insensitively. With iNbFile = 2,
                ' presentations matching File_DestinationName_1 and File_DestinationName_2 are
                ' closed. Zero or less closes nothing.
                For iFile As Integer = 1 To iNbFile

                    For Each oPresentation In ApplicationManager.Application.Presentations()

                        If oPresentation.Name.ToLower _
                            = resources.GetStringValue(Convert.ToString("File_DestinationName_" & iFile)).ToLower Then

                            'On se remet en vue normale
                            ApplicationManager.Application.CommandBars.ExecuteMso("ViewNormalViewPowerPoint")

                            'Fermeture du PPT en cours
                            oPresentation.Close()
                        End If
                    Next oPresentation

                Next iFile

            Catch ex As WindowsApplicationException
                'Si l'exception est de type WindowsApplicationException, on la relance telle quelle
                '*********************************************************************************
                Throw
            Catch ex As Exception
                'Si l'exception est "inconnue", on crée un nouvel objet exception dédié
                '**********************************************************************
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers de travail", ex)
                newEx.ErrorNumber = enuExceptionNumber.TestComplete_CloseWorkingFile_Error
                Trace.TraceError("Error : " & newEx.ToString())
                Throw newEx
            Finally
                oPresentation = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function CloseWorkingFile")
            End Try

        End Sub

        ''' <summary>
        ''' Returns Ok when no presentation is open, or when every open one is new and unchanged.
        ''' </summary>
        Friend Shared Function CloseOtherFiles(ByVal resources As ResourceManager) As ReadyState
            Dim mbcContent As New MessageBoxContent
            Dim oPresentation As Presentation = Nothing

            Trace.WriteLine("DEBUT function CloseOtherFiles")
            Trace.Indent()
            Try
                For Each oPresentation In ApplicationManager.Application.Presentations()
                    ' Only presentations that were never saved to disk and have no pending changes
                    ' are tolerated. The first other presentation returns the warning state at
                    ' once. Nothing is closed here; the user must act manually.
                    If oPresentation.Path = "" And oPresentation.Saved = MsoTriState.msoTrue Then
                        'Do not ask to save
                    Else
                        With mbcContent
                            .Message = resources.GetStringValue("General_Message_AO").Replace("%crlf%", vbCrLf)
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With
                        'Dialog action
                        Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, mbcContent)
                    End If
                Next oPresentation
                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                'Si l'exception est de type WindowsApplicationException, on la relance telle quelle
                '*********************************************************************************
                Throw

            Catch ex As Exception
                'Si l'exception est "inconnue", on crée un nouvel objet exception dédié
                '**********************************************************************
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers perso utilisateurs", ex)
                newEx.ErrorNumber = enuExceptionNumber.TestComplete_CloseOtherFiles_Error
                Trace.TraceError("Error : " & newEx.ToString())
                Throw newEx
            Finally
                oPresentation = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function CloseOtherFiles")
            End Try

        End Function

        ''' <summary>
        ''' Pre-test step: checks that PowerPoint is usable, then closes hidden presentations still
        ''' listed in the slide-library MRU and removes their entries.
        ''' </summary>
        Friend Shared Function CommonTasks(ByVal resources As ResourceManager) As ReadyState
            Dim enuAppSate As ApplicationManager.EnuApplicationSate
            Dim mbcContent As MessageBoxContent = Nothing
            Dim dicMruFShared As StringDictionary
            Dim oDialogBox As New DialogBox
            Dim regKey As RegistryKey
            Dim keyMruFolder As String
            Dim strAccessMRU1 As String
            Dim strAccessMRU As String
            Dim strMruFile As String
            Dim iLoop As Integer
            'Initialisations
            keyMruFolder = ""
            regKey = Nothing
            dicMruFShared = New StringDictionary

            Trace.WriteLine("DEBUT function CommonTasks du TestComplete")
            Trace.Indent()
            Try

                enuAppSate = ApplicationManager.IsApplicationAlive()
                ' Only the Ok state goes on to the MRU cleanup. IsBusy returns a warning dialog
                ' for the user. Any other state returns None without touching the registry or the
                ' presentations.
                Select Case enuAppSate
                    Case ApplicationManager.EnuApplicationSate.Ok
                        'Le traitement pour l'AU s'effectue
                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        'Ici on affiche un message à l'utilisateur l'informant que 
                        'l'application a déjà été lancée par l'application
                        mbcContent = New MessageBoxContent
                        With mbcContent
                            .Message = resources.GetStringValue("General_Message_AL")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With

                        'On affiche le Dialog
                        Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, mbcContent)
                    Case Else
                        'On quitte sans traitement
                        Trace.TraceInformation("Retour : None")
                        Return New ReadyState(ReadyState.EnuReadyState.None)
                End Select

                'On récupère la liste MRU des bibliothèques de diapositives
                keyMruFolder = ("Software\Microsoft\Office\12.0\PowerPoint\Slide Libraries\Taskpane MRU")
                regKey = Registry.CurrentUser.OpenSubKey(keyMruFolder, True)
                If regKey IsNot Nothing Then
                    ' All MRU values are read into the dictionary before any deletion, so no value
                    ' is removed from the key while its names are being enumerated.
                    For Each strAccessMRU In regKey.GetValueNames()
                        strMruFile = CStr(regKey.GetValue(strAccessMRU))
                        ' The dictionary maps each lowercased MRU file to its registry value name
                        ' so the entry can be deleted by name later. If two value names hold the
                        ' same file, Add throws, and CommonTasks then fails with its own error
                        ' number.
                        dicMruFShared.Add(strMruFile.ToLower(), strAccessMRU)
                    Next

                    For Each strAccessMRU1 In dicMruFShared.Keys
                        ' on parcourt les presentations a l'envers car la fermeture reduit leur nombre
                        For iLoop = ApplicationManager.Application.Presentations.Count To 1 Step -1
                            ' A presentation is closed only when its lowercased full name appears
                            ' inside an MRU entry and it has no window, meaning it is open but
                            ' hidden. Closing it sets bQuit so that QuitAppForHiddenPresentation
                            ' later quits PowerPoint. Its MRU value is then deleted under the
                            ' value name stored in the dictionary.
                            If strAccessMRU1.IndexOf(ApplicationManager.Application.Presentations.Item(iLoop).FullName.ToLower()) <> -1 _
                            And ApplicationManager.Application.Presentations.Item(iLoop).Windows.Count = 0 Then
                                'Le fichier en MRU est en cours d'utilisation par PowerPoint
                                'Il faut que l'on ferme le fichier et que l'on code l'oublier de supprimer le MRU du fichier.
                                ApplicationManager.Application.Presentations.Item(iLoop).Close()
                                bQuit = True
                                regKey.DeleteValue(dicMruFShared(strAccessMRU1))
                            End If
                        Next
                    Next

                    regKey.Close()
                End If

                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                'Si l'exception est de type WindowsApplicationException, on la relance telle quelle
                '*********************************************************************************
                Throw

            Catch ex As Exception
                'Si l'exception est "inconnue", on crée un nouvel objet exception dédié
                '**********************************************************************
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.TestComplete_CommonTasks_Error
                Trace.TraceError("Error : " & newEx.ToString())
                Throw newEx
            Finally
                'Vider l'objet de la mémoire
                oDialogBox = Nothing
                If regKey IsNot Nothing Then
                    regKey.Close()
                End If
                Trace.Unindent()
                Trace.WriteLine("FIN function CommonTasks du TestComplete")
            End Try

        End Function

        ''' <summary>
        ''' Closes only presentations that have never been saved to disk. Saved files stay open.
        ''' </summary>
        Friend Shared Sub CloseNewFiles()
            Dim iPptsCount As Integer
            Dim oPresentation As Presentation = Nothing

            Trace.WriteLine("DEBUT function CloseNewFiles")
            Trace.Indent()
            Try

                ' on doit parcourir les presentations a l'envers (de la fin vers le debut) 
                ' car au fur et a mesure de la fermeture, on reduit le nombre de presentation
                '****************************************************************************
                iPptsCount = ApplicationManager.Application.Presentations.Count
                For iPpt As Integer = iPptsCount To 1 Step -1

                    ' Every presentation never saved to disk is closed, whatever its Saved state.
                    If ApplicationManager.Application.Presentations.Item(iPpt).Path = "" Then
                        ApplicationManager.Application.Presentations.Item(iPpt).Close()
                    End If

                Next

            Catch ex As WindowsApplicationException
                'Si l'exception est de type WindowsApplicationException, on la relance telle quelle
                '*********************************************************************************
                Throw

            Catch ex As Exception
                'Si l'exception est "inconnue", on crée un nouvel objet exception dédié
                '**********************************************************************
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la fermeture des nouveaux fichiers de travail", ex)

                Trace.TraceError("Error : " & newEx.ToString())
                newEx.ErrorNumber = enuExceptionNumber.TestComplete_CloseNewFiles_Error
                Throw newEx
            Finally
                'Vider l'objet de la mémoire
                oPresentation = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function CloseNewFiles")
            End Try

        End Sub

        ''' <summary>
        ''' Empties the working folder and the template folder. Returns Ok only when both
        ''' succeed.
        ''' </summary>
        Friend Shared Function CloseAllFilesInJalralorFolders(ByVal sPathWorkingfile As String, ByVal sPathTemplateFile As String, ByVal resources As ResourceManager) As ReadyState
            Dim mbcContent As New MessageBoxContent

            Trace.WriteLine("DEBUT function CloseAllFilesInJalralorFolders")
            Trace.Indent()
            Try
                'Il faut vider les répertoires Jalralor : travail et modèles
                If Not DeleteComplete(sPathWorkingfile) _
                Or Not DeleteComplete(sPathTemplateFile) Then
                    With mbcContent
                        .Message = resources.GetStringValue("General_Message_AO").Replace("%crlf%", vbCrLf)
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    'Dialog action
                    Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, mbcContent)
                End If
                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                'Si l'exception est de type WindowsApplicationException, on la relance telle quelle
                '*********************************************************************************
                Throw

            Catch ex As Exception
                'Si l'exception est "inconnue", on crée un nouvel objet exception dédié
                '**********************************************************************
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la fermeture de tous les fichiers utilisateurs des dossiers JALRALOR", ex)
                newEx.ErrorNumber = enuExceptionNumber.TestComplete_CloseAllFilesInJalralorFolders_Error
                Trace.TraceError("Error : " & newEx.ToString())
                Throw newEx
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CloseAllFilesInJalralorFolders")
            End Try

        End Function

        Private Shared Function DeleteComplete(ByVal sPathFile As String) As Boolean

            Trace.WriteLine("DEBUT function DeleteComplete")
            ' Any failure while emptying the folder is swallowed and reported only as False. The
            ' caller turns that into a warning dialog rather than an exception.
            Try
                'Cette méthode supprime récursivement les sous repertoires et fichiers
                Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(sPathFile)
            Catch ex As Exception
                Return False
            Finally
                Trace.WriteLine("FIN function DeleteComplete")
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Fermer les fichiers qui viennent d'être créés pour le point "courant"
        ''' </summary>
        ''' <param name="oList">Liste des fichiers ajoutés au set courant</param>
        ''' <remarks>Les fichiers ajoutés au set courant ne doivent pas être fermés afin de continuer le test sur les compositions suivantes.</remarks>
        Friend Shared Sub CloseNewFilesCreated(ByVal oList As List(Of String))

            Trace.WriteLine("DEBUT function CloseNewFilesCreated")
            Trace.Indent()

            Try

                ' on doit parcourir les presentations a l'envers (de la fin vers le debut) 
                ' car au fur et a mesure de la fermeture, on reduit le nombre de presentation
                '****************************************************************************
                For iPpt As Integer = ApplicationManager.Application.Presentations.Count To 1 Step -1

                    'On cherche les nouveaux fichiers (les documents non sauvegardés mais non ajoutés au set)
                    If ApplicationManager.Application.Presentations.Item(iPpt).Path = "" _
                    AndAlso Not oList.Contains(ApplicationManager.Application.Presentations.Item(iPpt).FullName) Then
                        ApplicationManager.Application.Presentations.Item(iPpt).Close()
                    End If

                Next

            Catch ex As WindowsApplicationException
                'Si l'exception est de type WindowsApplicationException, on la relance telle quelle
                '*********************************************************************************
                Throw

            Catch ex As Exception
                'Si l'exception est "inconnue", on crée un nouvel objet exception dédié
                '**********************************************************************
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la fermeture des nouveaux fichiers de travail créés dans le point", ex)

                Trace.TraceError("Error : " & newEx.ToString())
                newEx.ErrorNumber = enuExceptionNumber.TestComplete_CloseNewFilesCreated_Error
                Throw newEx

            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CloseNewFilesCreated")
            End Try
        End Sub

        ''' <summary>
        ''' Quits PowerPoint only when CommonTasks has closed a hidden presentation since the last
        ''' quit.
        ''' </summary>
        Friend Shared Sub QuitAppForHiddenPresentation()

            ' The flag is reset after quitting, so one round of hidden closes triggers at most one
            ' quit.
            If bQuit Then
                ApplicationManager.QuitApplication()
                bQuit = False
            End If
        End Sub

#End Region

    End Class

End Namespace
