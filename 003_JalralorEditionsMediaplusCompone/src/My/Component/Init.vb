' Runs the tasks for closing an assigned unit. FinalTasks points PowerPoint 2007's recent-folder
' registry values at the learner's exercise folder, resets the screen-tip setting, and then
' minimizes and maximizes PowerPoint's window. The window step goes through ApplicationManager's
' shared Application and process, so PowerPoint must have been created first. Unexpected errors
' are wrapped as WindowsApplicationException with numbers from enuExceptionNumber.
Option Explicit On
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Microsoft.Win32
Imports Jalralor.Editions.Common.Exceptions

Namespace My.Component
    ''' <summary>
    ''' Classe contenant toutes les taches d'initialisations à l'ouverture et fermeture de l'application
    ''' </summary>
    Friend NotInheritable Class Init

        ''' <summary>
        ''' This is the Win32 ShowWindow; Auto picks the character set, and the enum values passed
        ''' match the Windows show-command numbers 0 to 3.
        ''' </summary>
        Private Declare Auto Function ShowWindow Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal nCmdShow As enuWindowShowStyle) As Boolean

#Region "Exception"
        ''' <summary>
        ''' Numéros d'erreur de la classe
        ''' </summary>
        Friend Enum enuExceptionNumber As Integer
            ''' <summary>
            ''' The numbering continues ApplicationManager's, starting at 2032066.
            ''' </summary>
            Init_FinalTasks_Error = 2032066
            Init_SaveParamPresentation_Error = 2032067
            Init_ReduceAndMaximize_Error = 2032068
        End Enum
#End Region

        ''' <summary>
        ''' Modes d'affichage d'une fenêtre
        ''' </summary>
        Private Enum enuWindowShowStyle As Integer
            Hide = 0
            ShowNormal = 1
            ShowMinimized = 2
            ShowMaximized = 3
        End Enum

        ''' <summary>
        ''' The constructor is private, so the class is never instantiated and is used only through
        ''' its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Methodes"
        ''' <summary>
        ''' Tâche à effectuer à la fermeture de l'AU
        ''' </summary>
        Friend Shared Sub FinalTasks(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager, _
                                         ByVal oPath As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths, _
                                         ByVal userParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.UserParameters)
            ' One variable serves two registry keys in turn; Finally closes whichever key is still
            ' open when an error interrupts.
            Dim RegKey As Microsoft.Win32.RegistryKey = Nothing

            Trace.WriteLine("DEBUT function FinalTasks")
            Trace.Indent()

            Try
                'Réinitialisation des chemins du dossier récent aux valeur d'origine
                RegKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\12.0\Powerpoint\RecentFolderList", True)

                If Not RegKey Is Nothing Then

                    ' Default always gets the exercise folder through Paths' default property;
                    ' each other value is written only when UserParameters held a previous one,
                    ' and every value written gets that same folder.
                    RegKey.SetValue("Default", oPath.FullPersonalPath(resources))

                    If userParameters.OldMultimediaPath <> "" Then
                        RegKey.SetValue("MultimediaDir", oPath.FullPersonalPath(resources))
                    End If

                    If userParameters.OldSoundPath <> "" Then
                        ' SoundDir is written as an expandable string; the other values take the
                        ' plain string kind that SetValue picks for a String.
                        RegKey.SetValue("SoundDir", oPath.FullPersonalPath(resources), Microsoft.Win32.RegistryValueKind.ExpandString)
                    End If

                    If userParameters.OldPicturePath <> "" Then
                        RegKey.SetValue("PictureDir", oPath.FullPersonalPath(resources))
                    End If

                    If userParameters.OldTemplatePath <> "" Then
                        RegKey.SetValue("TemplateDir", oPath.FullPersonalPath(resources))
                    End If

                    RegKey.Close()

                End If

                'Rétablir les infos bulles à "Afficher les infos bulles".
                RegKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Common\Toolbars", True)

                If Not RegKey Is Nothing Then
                    ' ScreenTipScheme is set to DWORD 0 only when the value already exists;
                    ' otherwise the key is left untouched.
                    If RegKey.GetValue("ScreenTipScheme") IsNot Nothing Then
                        RegKey.SetValue("ScreenTipScheme", 0, Microsoft.Win32.RegistryValueKind.DWord)
                        RegKey.Close()
                    End If
                End If

                'Réduction puis agrandissement de l'application
                ReduceAndMaximize()

            Catch ex As WindowsApplicationException
                Throw

            Catch ex As Exception
                Dim myEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de finalisation de l'init de la question", ex)
                myEx.ErrorNumber = enuExceptionNumber.Init_FinalTasks_Error
                Trace.TraceError("Error : " & myEx.ToString)
                Throw myEx
            Finally
                ' Closing again after an explicit Close has no effect, and this also closes the
                ' key on the paths that skip Close, such as when ScreenTipScheme is absent.
                If RegKey IsNot Nothing Then RegKey.Close()
                RegKey = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function FinalTasks")
            End Try
        End Sub

        ''' <summary>
        ''' sauvegarde les paramètres utilisateur liés à Presentation.
        ''' </summary>
        Friend Shared Sub SaveParamPresentation(ByVal userparameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.UserParameters)
            Try

            Catch ex As WindowsApplicationException
                Throw

            Catch ex As Exception
                Dim myEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur liés au Presentation", ex)
                myEx.ErrorNumber = enuExceptionNumber.Init_SaveParamPresentation_Error
                Throw myEx
            End Try

        End Sub

        ''' <summary>
        ''' Réduction puis agrandissement de l'application dans Windows
        ''' </summary>
        Private Shared Sub ReduceAndMaximize()
            Dim hWnd As IntPtr

            Trace.WriteLine("DEBUT function ReduceAndMaximize")
            Trace.Indent()

            Try
                ' A hidden PowerPoint is activated first, so that it has a main window to resize.
                If DirectCast(ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint._Application).Visible <> True Then
                    ApplicationManager.Activate()
                End If

                ' Refresh discards the Process object's cached data so that MainWindowHandle is
                ' read anew, and the 100 ms pause gives the window time to appear.
                ApplicationManager.getProcess.Refresh()
                System.Threading.Thread.Sleep(100)

                hWnd = ApplicationManager.getProcess.MainWindowHandle

                ' The window is minimized and then maximized on the same handle; a zero handle
                ' skips both steps without error.
                If hWnd <> IntPtr.Zero Then ShowWindow(hWnd, enuWindowShowStyle.ShowMinimized)
                If hWnd <> IntPtr.Zero Then ShowWindow(hWnd, enuWindowShowStyle.ShowMaximized)

            Catch ex As WindowsApplicationException
                Throw

            Catch ex As Exception
                ' Other failures, such as an Application or process that is still Nothing, get
                ' number 2032068.
                Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la réduction puis agrandissement de l'application", ex)
                myEx.ErrorNumber = enuExceptionNumber.Init_ReduceAndMaximize_Error
                Trace.TraceError("Error : " & myEx.ToString)
                Throw myEx
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function ReduceAndMaximize")
            End Try
        End Sub
#End Region

    End Class
End Namespace
