' Stand-in for what an Office 2007 install leaves on a machine: the registry keys under
' HKCU\Software\Microsoft\Office\12.0 that the plug-ins look up, and a process named after the program
' for as long as a stand-in application runs. Run this program once, as one runs an installer.
Imports Microsoft.Win32

Namespace Global.OfficeStandIn

    Public NotInheritable Class Installation

        Public Const OfficeKey As String = "Software\Microsoft\Office\12.0"

        Private Sub New()
        End Sub

        Public Shared Sub Main()
            Ensure()
            Console.WriteLine("HKCU\" & OfficeKey & " is in place.")
        End Sub

        ''' <summary>Writes the keys a fresh install has, leaving alone what is already there.</summary>
        Public Shared Sub Ensure()
            Using oGeneral As RegistryKey = Registry.CurrentUser.CreateSubKey(OfficeKey & "\Common\General")
                If oGeneral.GetValue("Templates") Is Nothing Then oGeneral.SetValue("Templates", "Templates")
            End Using
            Using oToolbars As RegistryKey = Registry.CurrentUser.CreateSubKey(OfficeKey & "\Common\Toolbars")
                If oToolbars.GetValue("ScreenTipScheme") Is Nothing Then oToolbars.SetValue("ScreenTipScheme", 1, RegistryValueKind.DWord)
            End Using
            ' Word: its options key, and the settings it writes the first time it starts.
            Registry.CurrentUser.CreateSubKey(OfficeKey & "\Word\Options").Close()
            Using oWordData As RegistryKey = Registry.CurrentUser.CreateSubKey(OfficeKey & "\Word\Data")
                If oWordData.GetValue("Settings") Is Nothing Then oWordData.SetValue("Settings", New Byte() {0}, RegistryValueKind.Binary)
            End Using
        End Sub

        ''' <summary>Starts an idle process that the system names processName; the caller kills it on Quit.</summary>
        Public Shared Function StartProcess(ByVal processName As String) As Process
            Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "office-standin")
            Dim sProgram As String = IO.Path.Combine(sFolder, processName)
            IO.Directory.CreateDirectory(sFolder)
            If Not IO.File.Exists(sProgram) Then IO.File.Copy("/bin/sleep", sProgram)
            Return Process.Start(New ProcessStartInfo(sProgram, "infinity") With {.UseShellExecute = False})
        End Function

    End Class

End Namespace
