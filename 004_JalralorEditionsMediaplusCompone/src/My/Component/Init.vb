Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component

Namespace My.Component

    ''' <summary>
    ''' Steps run around an exercise: they restore Word's open folder and ScreenTip setting, save
    ''' the user's document display settings and back up the gallery file.
    ''' </summary>
    Friend NotInheritable Class Init

#Region " Méthodes "

        Friend Enum enuExceptionNumber
            Init_FinalTasks_Error = 2021526
            Init_SaveParamDocument_Error = 2021535
            Init_CreateBackupGalleries_Error = 2021556
        End Enum

        ''' <summary>
        ''' Gestion des TACHES DE FIN
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Sub FinalTasks(ByVal resources As V1.AssignedUnit.ResourceManager, ByVal oPath As Paths)
            ' Set to Nothing in Finally. It is closed only when the key was opened.
            Dim wioReg As Microsoft.Win32.RegistryKey = Nothing

            Trace.WriteLine("DEBUT function FinalTasks")
            Trace.Indent()

            Try
                ' Remise du dossier par défaut (obtenu via le template.info)
                ApplicationManager.Application.ChangeFileOpenDirectory(oPath(resources))
                ' Gestion du blocage des ScreenTips
                wioReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Common\Toolbars", True)
                ' Word 2007 settings live under Office 12.0. The key is opened writable, and a
                ' missing key is skipped without error.
                If Not wioReg Is Nothing Then
                    ' Only an existing ScreenTipScheme value is overwritten. The value is never
                    ' created.
                    If Not wioReg.GetValue("ScreenTipScheme") Is Nothing Then
                        wioReg.SetValue("ScreenTipScheme", 0, Microsoft.Win32.RegistryValueKind.DWord)
                    End If
                    wioReg.Close()
                End If
            Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim wioEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de finalisation de l'init de la question", ex)
                Trace.TraceError("Error : " & wioEx.ToString)
                wioEx.ErrorNumber = enuExceptionNumber.Init_FinalTasks_Error
                Throw wioEx
            Finally
                wioReg = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function FinalTasks")
            End Try
        End Sub

        ''' <summary>
        ''' Gestion des paramètres utilisateurs liés au document
        ''' Sauvegarde des propriétés du document
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Sub SaveParamDocument(ByVal userparameters As UserParameters)
            Trace.WriteLine("DEBUT function SaveParamDocument")
            Trace.Indent()
            Try
                ' Ici on vérifie si pas de fenêtre active...
                If ApplicationManager.Application.Windows.Count > 0 Then
                    'Scrollbar verticale
                    userparameters.DisplayVerticalScrollBar = ApplicationManager.Application.ActiveWindow.DisplayVerticalScrollBar
                    'Info-bulles (screenTips)
                    userparameters.DisplayScreenTips = ApplicationManager.Application.ActiveWindow.DisplayScreenTips
                End If

                ' ActiveWindow and ActiveDocument throw when nothing is open. These guards leave
                ' the matching userparameters fields untouched in that case.
                If ApplicationManager.Application.Documents.Count > 0 Then
                    userparameters.ShowSpelling = ApplicationManager.Application.ActiveDocument.ShowSpellingErrors                       'correcteur orthographique
                    userparameters.ShowGrammatical = ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors                 'correcteur grammatical
                    userparameters.DefaultEnvelopeSize = ApplicationManager.Application.ActiveDocument.Envelope.DefaultSize              'type d'enveloppe
                    userparameters.NumberParagraph = ApplicationManager.Application.ActiveDocument.Paragraphs.Count                      'nombre de paragraphes
                End If
            Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim wioEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur liés au document", ex)
                Trace.TraceError("Error : " & wioEx.ToString)
                wioEx.ErrorNumber = enuExceptionNumber.Init_SaveParamDocument_Error
                Throw wioEx
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function SaveParamDocument")
            End Try
        End Sub

        ''' <summary>
        ''' Création de backup de la galerie utilisateur
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Sub CreateBackupGalleries(ByVal resources As V1.AssignedUnit.ResourceManager, ByVal oPath As Paths)
            ' The source file sits in the Word folder of the user's application data, and the
            ' backup goes into a subfolder of it. Both use the same file name from Galleries_File.
            Dim sFileGallerie As String = ""
            Dim sFileBackupGallerie As String = ""
            Dim sWordFolder As String = ""

            Trace.WriteLine("DEBUT function CreateBackupGalleries")
            Trace.Indent()
            Try
                ' - Gestion copy fichier créer par le plugin 
                'The UserGalleryFile filename
                ' Generation du path vers le dossier de la galerie en utilisant le modèle 'Galleries_File'
                'MANTIS - 0004275: [WORD 2007] - Erreur lors de la sauvegarde de la question (avec une galerie utilisateur)
                sFileGallerie = oPath.FullGalleriesFolder(resources) & "\" & CType(resources, V1.ResourceManager).GetStringValue("Galleries_File")

                ' Generation du path vers le backup gallerie du dossier Word personnel utilisant le modèle 'Galleries_File'
                sFileBackupGallerie = oPath.FullGalleriesFolder(resources, True) & "\" & CType(resources, V1.ResourceManager).GetStringValue("Galleries_File")

                ' Generation du chemin du dossier contenant le backup de la galerie utile pour créer un nouveau dossier si nécessaire
                sWordFolder = oPath.FullGalleriesFolder(resources, True)
                ' Si le dossier n'existe pas, il faut le créer
                If Not Directory.Exists(sWordFolder) Then
                    ' File.Copy does not create folders, so the backup folder must exist before
                    ' the copy.
                    Directory.CreateDirectory(sWordFolder)
                End If
                'Si le fichier de la galerie existe
                If IO.File.Exists(sFileGallerie) Then
                    ' On effectue le backup de la gallerie
                    ' Notice:: Copy du fichier et REMPLACEMENT effectuée ici permet de copier l'alguille dans le dossier Microsoft\Word
                    IO.File.Copy(sFileGallerie, sFileBackupGallerie, True)
                End If

            Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                ' A missing gallery file means no backup is made and no error is raised. An
                ' existing backup is overwritten.
                Throw
            Catch ex As Exception
                Dim wioEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction de création de backups pour les galleries", ex)
                Trace.TraceError("Error : " & wioEx.ToString)
                wioEx.ErrorNumber = enuExceptionNumber.Init_CreateBackupGalleries_Error
                Throw wioEx
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CreateBackupGalleries")
            End Try
        End Sub

#End Region

    End Class
End Namespace
