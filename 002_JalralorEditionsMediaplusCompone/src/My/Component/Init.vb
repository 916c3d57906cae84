' Finishes preparing the shared Excel instance from ApplicationManager, which must already be
' created when FinalTasks runs. FinalTasks opens the macro workbook, runs its ChangeRep macro with
' the personal folder as argument, and closes the workbook. It then resets the Office
' ScreenTipScheme registry value when present and turns off Excel's comment indicators.
Imports Office = Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.IO
Imports Microsoft.Win32
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus

Namespace My.Component
    Friend NotInheritable Class Init

#Region "Enumerations"
        Friend Enum enuExceptionNumber As Integer
            Init_FinalTasks_Error = 2005785
        End Enum

#End Region

#Region "Méthodes Private"
        Friend Shared Sub FinalTasks(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal sPathFileMacro As String, ByVal sPathPersonalFolder As String)

            Dim ioBookMacroODC As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Dim oReg As Microsoft.Win32.RegistryKey = Nothing

            Tools.TraceHelp.DebutTrace("Init", "FinalTasks")
            Try

                ioBookMacroODC = ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(sPathFileMacro, resources.GetStringValue("File_Macro"))))
                ' The macro name is built as workbook!module.ChangeRep, so File_Macro "M.xls" and
                ' ModuleName_Macro "Mod" give "M.xls!Mod.ChangeRep". File_Macro must therefore
                ' name the file opened just above.
                ApplicationManager.Application.Run(resources.GetStringValue("File_Macro") & "!" & resources.GetStringValue("ModuleName_Macro") & ".ChangeRep", sPathPersonalFolder)

                ioBookMacroODC.Close()
                ioBookMacroODC = Nothing

                oReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Common\Toolbars", True)
                If oReg Is Nothing = False Then
                    ' Only an existing value is overwritten, set to 0 as a DWORD; the key is
                    ' opened writable for this reason.
                    If Not (oReg.GetValue("ScreenTipScheme")) Is Nothing Then
                        oReg.SetValue("ScreenTipScheme", 0, Microsoft.Win32.RegistryValueKind.DWord)
                    End If
                    oReg.Close()
                End If

                ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            Catch exeadEx As WindowsApplicationException
                Tools.TraceHelp.FinTrace("Init", "FinalTasks")
                Throw

            Catch ex As Exception
                Dim ouncatchedException As New WindowsApplicationException("Une erreur est survenue durant l'appel de finalisation de l'init de la question", ex)
                ouncatchedException.ErrorNumber = enuExceptionNumber.Init_FinalTasks_Error
                System.Diagnostics.Trace.TraceError("Error : " & ouncatchedException.ToString())
                Tools.TraceHelp.FinTrace("Init", "FinalTasks")
                Throw ouncatchedException

            Finally
                ' A workbook is still held here only when an error came between Open and Close. It
                ' is closed without saving, and close errors are ignored so the original exception
                ' still propagates.
                If ioBookMacroODC IsNot Nothing Then
                    Try
                        ioBookMacroODC.Close(False)
                    Catch
                    End Try
                End If
                ioBookMacroODC = Nothing
                oReg = Nothing
            End Try

            Tools.TraceHelp.FinTrace("Init", "FinalTasks")
        End Sub
#End Region

    End Class
End Namespace
