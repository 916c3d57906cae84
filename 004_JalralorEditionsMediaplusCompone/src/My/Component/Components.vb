' Shared helpers that run around the checking of a unit in Word. They restore the user's
' application settings, registry values and document view settings, and close working, unsaved or
' any other open documents. They also empty the working and template folders and put back the
' gallery file from its temporary copy. Functions that return a ReadyState give OK, None, or
' ShowDialogAndWaitForManualAction with a MessageBoxContent for the caller to display. Every Word
' call goes through My.Component.ApplicationManager.Application. Each method traces its entry and
' exit with indentation and rethrows a WindowsApplicationException as is. Any other exception is
' wrapped with that method's own error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports AssignedUnit = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports MSWord = Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component

Namespace My.Component

    ''' <summary>
    ''' Has no members apart from a private constructor, so nothing outside the class can create an
    ''' instance.
    ''' </summary>
    Friend NotInheritable Class Test

        Private Sub New()
        End Sub

    End Class

#Region "TestComplete"
    ''' <summary>
    ''' Not inheritable and only shared members, so it is used purely as a namespace for the
    ''' helpers.
    ''' </summary>
    Friend NotInheritable Class TestComplete

#Region "Enums"

        ''' <summary>
        ''' Each value is put into the ErrorNumber of the exception wrapped by the matching method,
        ''' so a caller can tell which step failed.
        ''' </summary>
        Friend Enum enuExceptionNumber
            TestComplete_RestoreParamApplication_Error = 2021538
            TestComplete_RestoreParamDocument_Error = 2021539
            TestComplete_CloseWorkingFile_Error = 2021540
            TestComplete_CloseOtherFiles_Error = 2021541
            TestComplete_CommonTasks_Error = 2021542
            TestComplete_CloseNewFiles_Error = 2021547
            TestComplete_CloseAllFilesInJalralorFolders_Error = 2021548
            TestComplete_RestoreGallery_Error = 2021557
        End Enum

        ''' <summary>Number of working files CloseWorkingFile closes: Save is the one working file.</summary>
        Friend Enum enuSave
            Save = 1
        End Enum

#End Region

#Region "Methods"

        ''' <summary>
        ''' Restores the file-open folder and user address in Word, then two registry values under
        ''' the current user's Office keys. A registry value is only overwritten when it already
        ''' exists, so missing values are never created.
        ''' </summary>
        Friend Shared Sub RestoreParamApplication(ByVal userParameters As Word.AssignedUnits.Tools.UserParameters)
            Dim oKey As Microsoft.Win32.RegistryKey = Nothing

            Trace.WriteLine("DEBUT function RestoreParamApplication")
            Trace.Indent()

            Try
                ' An empty OldFolderPath means no folder was recorded, and Word's current
                ' file-open folder is left unchanged.
                If userParameters.OldFolderPath <> "" Then
                    My.Component.ApplicationManager.Application.ChangeFileOpenDirectory(userParameters.OldFolderPath)
                End If

                ' Restaure l'adresse utilisateur
                My.Component.ApplicationManager.Application.UserAddress = userParameters.UserAddress

                ' Afficher les info bulle
                If Not userParameters.DisplayToolTips Is Nothing Then
                    ' Opened writable (True) so SetValue can succeed; OpenSubKey returns Nothing
                    ' when the key is absent, and the step is then skipped.
                    oKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Common\Toolbars", True)
                    If Not oKey Is Nothing Then
                        'Si la clé existe, remplace sa valeur
                        If Not oKey.GetValue("ScreenTipScheme") Is Nothing Then
                            ' The saved setting is written back as a DWord.
                            oKey.SetValue("ScreenTipScheme", userParameters.DisplayToolTips, Microsoft.Win32.RegistryValueKind.DWord)
                        End If
                        oKey.Close()
                    End If
                End If

                ' Restaure l'avertissement de sécurité de Microsoft Query
                oKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Word\Options", True)
                If Not oKey Is Nothing Then
                    ' Si la clé existe, remplace sa valeur
                    If Not oKey.GetValue("SQLSecurityCheck") Is Nothing Then
                        ' A SqlSecurity of "-1" means the value is deleted instead of written; any
                        ' other string is written as a DWord.
                        If userParameters.SqlSecurity = "-1" Then
                            oKey.DeleteValue("SQLSecurityCheck")
                        Else
                            oKey.SetValue("SQLSecurityCheck", userParameters.SqlSecurity, Microsoft.Win32.RegistryValueKind.DWord)
                        End If
                    End If
                    oKey.Close()
                End If

            Catch WindowsException As WindowsApplicationException
                Throw
            Catch Exception As Exception
                Dim NewWindowsException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur la restauration des paramètres utilisateurs liés à l'application", Exception)
                Trace.TraceError("Error : " & NewWindowsException.ToString)
                NewWindowsException.ErrorNumber = enuExceptionNumber.TestComplete_RestoreParamApplication_Error
                Throw NewWindowsException
            Finally
                ' Closes a key still held if an exception occurred after a key was opened.
                If Not oKey Is Nothing Then oKey.Close()
                Trace.Unindent()
                Trace.WriteLine("FIN function RestoreParamApplication")
            End Try

        End Sub

        ''' <summary>
        ''' Retablit un ensemble de paramètres utilisateur sur le document actif en la présence d'un document contenant 
        ''' les paramètres utilisateur.
        ''' </summary>
        Friend Shared Sub RestoreParamDocument(ByVal userParameters As Word.AssignedUnits.Tools.UserParameters)

            Dim oDocument As MSWord.Document = Nothing

            Trace.WriteLine("DEBUT function RestoreParamDocument")
            Trace.Indent()

            Try

                ' Window settings are applied only when a window exists, so ActiveWindow is never
                ' read on an empty Windows collection.
                If My.Component.ApplicationManager.Application.Windows.Count > 0 Then
                    My.Component.ApplicationManager.Application.ActiveWindow.DisplayVerticalScrollBar = userParameters.DisplayVerticalScrollBar
                    ' DisplayScreenTips is applied only when print preview is off.
                    If My.Component.ApplicationManager.Application.PrintPreview = False Then
                        My.Component.ApplicationManager.Application.ActiveWindow.DisplayScreenTips = userParameters.DisplayScreenTips
                    End If
                End If

                ' Document settings need an active document; with no documents open, this block
                ' and the envelope restore are skipped entirely.
                If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                    ' Restaure les préférences d'affichage 
                    My.Component.ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = userParameters.ShowSpelling
                    My.Component.ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = userParameters.ShowGrammatical

                    ' Créer un document vierge
                    oDocument = My.Component.ApplicationManager.Application.Documents.Add(, , , False)

                    'Restaure le format par défaut d'enveloppe
                    If userParameters.DefaultEnvelopeSize <> "" Then oDocument.Envelope.DefaultSize = userParameters.DefaultEnvelopeSize

                    'Fermer sans enregistrer
                    oDocument.Close(False)
                    oDocument = Nothing

                End If

            Catch WindowsException As WindowsApplicationException
                Throw
            Catch Exception As Exception
                Dim NewWindowsException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur la restauration des paramètres utilisateurs liés au document", Exception)
                Trace.TraceError("Error : " & NewWindowsException.ToString)
                NewWindowsException.ErrorNumber = enuExceptionNumber.TestComplete_RestoreParamDocument_Error
                Throw NewWindowsException
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function RestoreParamDocument")
            End Try

        End Sub

        ''' <summary>
        ''' Fermeture des fichiers de travail
        ''' </summary> 
        Friend Shared Sub CloseWorkingFile(ByVal resources As Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal iNbFile As Integer)

            ' Pointer to the outer counter: it selects the resource key File_DestinationName_1
            ' through File_DestinationName_iNbFile; with iNbFile of zero or less, no document is
            ' closed.
            Dim i As Integer
            Dim j As Integer
            Dim oDocument As MSWord.Document = Nothing

            Trace.WriteLine("DEBUT function CloseWorkingFile")
            Trace.Indent()

            Try

                ' For example, iNbFile = enuSave.Save gives one pass, which looks up
                ' File_DestinationName_1 and closes every open document with that name.
                For i = 1 To iNbFile

                    'Fermer le fichier avec le bon nom
                    For j = My.Component.ApplicationManager.Application.Documents.Count To 1 Step -1
                        oDocument = My.Component.ApplicationManager.Application.Documents.Item(j)

                        ' Names are compared case-insensitively, and each match is closed without
                        ' saving.
                        If oDocument.Name.ToLower = resources.GetStringValue(Convert.ToString("File_DestinationName_" & i)).ToLower Then
                            oDocument.Close(False)
                        End If

                    Next

                Next

            Catch Exception As WindowsApplicationException
                Throw
            Catch Exception As Exception
                Dim NewWindowsException As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers de travail", Exception)
                Trace.TraceError("Error : " & NewWindowsException.ToString)
                NewWindowsException.ErrorNumber = enuExceptionNumber.TestComplete_CloseWorkingFile_Error
                Throw NewWindowsException
            Finally
                oDocument = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function CloseWorkingFile")
            End Try

        End Sub

        ''' <summary>
        ''' Fermeture des documents autres que ceux à vérifier
        ''' </summary>
        Friend Shared Function CloseOtherFiles(ByVal resources As Mediaplus.Client.Plugin.Base.V1.ResourceManager) As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Closes nothing. It reports a manual action as soon as any document is open and
            ' returns OK only when Documents is empty.
            Dim oMsg As New MessageBoxContent
            Dim oDocument As MSWord.Document = Nothing

            Trace.WriteLine("DEBUT function CloseOtherFiles")
            Trace.Indent()

            Try

                ' The loop returns on its first pass, so the body runs at most once and the
                ' message is the same whichever document is found.
                For Each oDocument In My.Component.ApplicationManager.Application.Documents

                    With oMsg
                        .Message = resources.GetStringValue("General_Message_AO")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                    Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.ShowDialogAndWaitForManualAction, oMsg)

                Next

                Trace.TraceInformation("Retour : OK")
                Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)

            Catch Exception As WindowsApplicationException
                Throw
            Catch Exception As Exception
                Dim NewWindowsException As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers perso utilisateurs", Exception)
                Trace.TraceError("Error : " & NewWindowsException.ToString)
                NewWindowsException.ErrorNumber = enuExceptionNumber.TestComplete_CloseOtherFiles_Error
                Throw NewWindowsException
            Finally
                oDocument = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function CloseOtherFiles")
            End Try

        End Function

        ''' <summary>
        ''' Pré test d'une AU : cette méthode contient les tests communs à effectuer avant la vérification d'une AU
        ''' </summary>
        Friend Shared Function CommonTasks(ByVal resources As Mediaplus.Client.Plugin.Base.V1.ResourceManager) As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Maps Word's state to a ReadyState: Ok gives OK, IsBusy gives a manual action with a
            ' warning message, and any other state gives None.
            Dim eEtat As My.Component.ApplicationManager.EnuApplicationSate
            Dim oMsg As MessageBoxContent = Nothing
            Dim oTestComplete As New AssignedUnits.Tools.DialogBox

            Trace.WriteLine("DEBUT function CommonTasks du TestComplete")
            Trace.Indent()

            Try

                eEtat = My.Component.ApplicationManager.IsApplicationAlive

                Select Case eEtat

                    ' Empty branch: execution leaves the Select and reaches the OK return below.
                    Case My.Component.ApplicationManager.EnuApplicationSate.Ok

                    Case My.Component.ApplicationManager.EnuApplicationSate.IsBusy

                        oMsg = New MessageBoxContent
                        With oMsg
                            .Message = resources.GetStringValue("General_Message_AL")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With

                        Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                        Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.ShowDialogAndWaitForManualAction, oMsg)

                    Case Else

                        Trace.TraceInformation("Retour : None")
                        Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.None)

                End Select

                Trace.TraceInformation("Retour : OK")
                Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)

            Catch Exception As WindowsApplicationException
                Throw
            Catch Exception As Exception
                Dim NewWindowsException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de pré-test d'une AU", Exception)
                Trace.TraceError("Error : " & NewWindowsException.ToString)
                NewWindowsException.ErrorNumber = enuExceptionNumber.TestComplete_CommonTasks_Error
                Throw NewWindowsException
            Finally
                oTestComplete = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function CommonTasks du TestComplete")
            End Try

        End Function


        ''' <summary>
        ''' Fermeture de tous les nouveaux fichiers
        ''' </summary>
        Friend Shared Sub CloseNewFiles()

            Dim oDocument As MSWord.Document = Nothing
            Dim j As Integer

            Trace.WriteLine("DEBUT function CloseNewFiles")
            Trace.Indent()

            Try

                ' Backward iteration for the same reason as in CloseWorkingFile: closing shifts
                ' the remaining indices down.
                For j = My.Component.ApplicationManager.Application.Documents.Count To 1 Step -1
                    oDocument = My.Component.ApplicationManager.Application.Documents.Item(j)
                    ' An empty Path marks a document created in this session that has never been
                    ' written to disk.
                    If oDocument.Path = "" Then
                        oDocument.Close(False)
                    End If
                Next

            Catch Exception As WindowsApplicationException
                Throw
            Catch Exception As Exception
                Dim oWindowsException As New WindowsApplicationException("Une erreur est survenue durant la fermeture des nouveaux fichiers de travail", Exception)
                Trace.TraceError("Error : " & oWindowsException.ToString)
                oWindowsException.ErrorNumber = enuExceptionNumber.TestComplete_CloseNewFiles_Error
                Throw oWindowsException
            Finally
                oDocument = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function CloseNewFiles")
            End Try

        End Sub


        ''' <summary>
        ''' Fermeture de tous les fichiers utilisateurs
        ''' </summary>
        Friend Shared Function CloseAllFilesInJalralorFolders(ByVal sPathWorkingfile As String, _
                                                         ByVal sPathTemplateFile As String, _
                                                         ByVal resources As Mediaplus.Client.Plugin.Base.V1.ResourceManager) As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            Dim oMsg As New MessageBoxContent

            Trace.WriteLine("DEBUT function CloseAllFilesInJalralorFolders")
            Trace.Indent()

            Try

                ' Or, not OrElse, makes both DeleteComplete calls run, so the template folder is
                ' still emptied when the working folder fails.
                If Not DeleteComplete(sPathWorkingfile) Or Not DeleteComplete(sPathTemplateFile) Then

                    With oMsg
                        .Message = resources.GetStringValue("General_Message_AO")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                    Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.ShowDialogAndWaitForManualAction, oMsg)
                End If

                Trace.TraceInformation("Retour : OK")
                Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)

            Catch Exception As WindowsApplicationException
                Throw
            Catch Exception As Exception
                Dim oWindowsException As New WindowsApplicationException("Une erreur est survenue durant la fermeture de tous les fichiers utilisateurs des dossiers JALRALOR", Exception)
                Trace.TraceError("Error : " & oWindowsException.ToString)
                oWindowsException.ErrorNumber = enuExceptionNumber.TestComplete_CloseAllFilesInJalralorFolders_Error
                Throw oWindowsException
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CloseAllFilesInJalralorFolders")
            End Try

        End Function

        ''' <summary>
        ''' Vide définitivement un dossier
        ''' </summary>
        Private Shared Function DeleteComplete(ByVal sPathFile As String) As Boolean

            Trace.WriteLine("DEBUT function DeleteComplete")

            Try
                Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(sPathFile)
            Catch Exception As Exception
                Trace.TraceWarning("Error EmptyTheFolder")
                Return False
            Finally
                Trace.WriteLine("FIN function DeleteComplete")
            End Try

            Return True

        End Function

        ''' <summary>
        ''' Builds the gallery path and the temporary gallery path from FullGalleriesFolder with
        ''' False and with True, each joined with the Galleries_File resource name. It then copies
        ''' the temporary file over the gallery file.
        ''' </summary>
        Friend Shared Sub RestoreGallery(ByVal resources As AssignedUnit.ResourceManager, ByVal oPath As Word.Component.Paths)

            Dim sTempGallery As String = ""
            Dim sGallery As String = ""

            Trace.WriteLine("DEBUT function RestoreGallery")
            Trace.Indent()

            Try

                sGallery = oPath.FullGalleriesFolder(resources, False) & "\" & resources.GetStringValue("Galleries_File")
                sTempGallery = oPath.FullGalleriesFolder(resources, True) & "\" & resources.GetStringValue("Galleries_File")

                ' Both files must exist; if either is missing, nothing is copied or deleted. And
                ' evaluates both Exists calls.
                If System.IO.File.Exists(sGallery) And System.IO.File.Exists(sTempGallery) Then
                    ' Copy with overwrite True replaces the gallery file; the temporary copy is
                    ' deleted only after the copy succeeds, so a failed copy leaves it in place.
                    System.IO.File.Copy(sTempGallery, sGallery, True)
                    System.IO.File.Delete(sTempGallery)
                End If

            Catch WindowsException As WindowsApplicationException
                Throw
            Catch Exception As Exception
                Dim NewWindowsException As New WindowsApplicationException("Une erreur est survenue durant le replacement du fichier de gallerie", Exception)
                Trace.TraceError("Error : " & NewWindowsException.ToString)
                NewWindowsException.ErrorNumber = enuExceptionNumber.TestComplete_RestoreGallery_Error
                Throw NewWindowsException
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function RestoreGallery")
            End Try

        End Sub

#End Region

    End Class
#End Region

End Namespace
