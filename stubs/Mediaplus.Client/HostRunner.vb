' Stand-in for the e-learning client program that loads these plug-ins: the host runner. It does the
' client's part for one unit: loads the part's component Manager, creates the unit, hands both their
' strings and folders, runs the six phases in order and prints what each gives back.
Imports System.Reflection
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports ComponentManager = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component.Manager
Imports UnitManager = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

Namespace Global.Jalralor.Editions.Mediaplus.Client.Host

    ''' <summary>What the phases of one unit gave back.</summary>
    Public Class UnitRun
        Public ReadOnly Property States As New Dictionary(Of String, ReadyState)
        ''' <summary>Nothing when the run stopped before Test.</summary>
        Public Property Result As Result
    End Class

    Public NotInheritable Class HostRunner

        Private Sub New()
        End Sub

        ''' <summary>Usage: Jalralor.Editions.Mediaplus.Client.exe part-assembly.dll AUnnnnn</summary>
        Public Shared Function Main(ByVal args As String()) As Integer
            If args.Length <> 2 Then
                Console.Error.WriteLine("usage: Jalralor.Editions.Mediaplus.Client.exe <part assembly> <unit class name>")
                Return 2
            End If
            Dim oRun As UnitRun = Run(Assembly.LoadFrom(Path.GetFullPath(args(0))), args(1), Nothing, Console.Out)
            Return If(oRun.Result Is Nothing, 1, 0)
        End Function

        ''' <summary>Makes the part's component Manager: its strings are the part's shared ones, its install
        ''' folder the Data folder beside the assembly.</summary>
        Public Shared Function LoadManager(ByVal part As Assembly) As ComponentManager
            Dim sData As String = Path.Combine(Path.GetDirectoryName(part.Location), "Data")
            Dim tManager As Type = Array.Find(part.GetTypes(), Function(t) GetType(ComponentManager).IsAssignableFrom(t) AndAlso Not t.IsAbstract)
            Dim oManager As ComponentManager = CType(Activator.CreateInstance(tManager), ComponentManager)
            oManager.Resources = New Plugin.Base.V1.ResourceManager(Path.Combine(sData, "Resources.xml"))
            oManager.InstallFolder = sData
            oManager.SetPaths()
            Return oManager
        End Function

        ''' <summary>Makes a unit (units are Friend) with its own strings and the Manager's folders.</summary>
        Public Shared Function CreateUnit(ByVal manager As ComponentManager, ByVal unitName As String) As UnitManager
            Dim tUnit As Type = Array.Find(manager.GetType.Assembly.GetTypes(), Function(t) GetType(UnitManager).IsAssignableFrom(t) AndAlso String.Equals(t.Name, unitName, StringComparison.OrdinalIgnoreCase))
            If tUnit Is Nothing Then Throw New ArgumentException("No unit named " & unitName)
            Dim oUnit As UnitManager = CType(Activator.CreateInstance(tUnit, True), UnitManager)
            oUnit.Resources = New Plugin.Base.V1.AssignedUnit.ResourceManager(Path.Combine(manager.InstallFolder, "Resources.xml"), tUnit.Name)
            oUnit.pioPaths = manager.pioPaths
            manager.CurrentAU = oUnit
            Return oUnit
        End Function

        ''' <summary>Runs PreInit, Init, InitComplete, then what the learner does, then PreTest, Test and
        ''' TestComplete, stopping at the first phase whose state is not Ok (but for a failed Test). Given the Manager, it also does the
        ''' client's part around them: layout suspended from Init to InitComplete, the application shown and
        ''' focused for the learner, hidden after TestComplete.</summary>
        Public Shared Function RunPhases(ByVal unit As UnitManager, Optional ByVal learner As Action = Nothing, Optional ByVal output As TextWriter = Nothing, Optional ByVal manager As ComponentManager = Nothing) As UnitRun
            Dim oRun As New UnitRun
            Dim oResult As New Result
            Dim oPhases As New List(Of KeyValuePair(Of String, Func(Of ReadyState))) From {
                New KeyValuePair(Of String, Func(Of ReadyState))("PreInit", AddressOf unit.PreInit),
                New KeyValuePair(Of String, Func(Of ReadyState))("Init", AddressOf unit.Init),
                New KeyValuePair(Of String, Func(Of ReadyState))("InitComplete", AddressOf unit.InitComplete),
                New KeyValuePair(Of String, Func(Of ReadyState))("PreTest", Function()
                                                                              If learner IsNot Nothing Then learner()
                                                                              Return unit.PreTest()
                                                                          End Function),
                New KeyValuePair(Of String, Func(Of ReadyState))("Test", Function() unit.Test(oResult)),
                New KeyValuePair(Of String, Func(Of ReadyState))("TestComplete", AddressOf unit.TestComplete)}
            For Each oPhase In oPhases
                If manager IsNot Nothing AndAlso oPhase.Key = "Init" Then manager.SuspendApplicationLayout()
                Dim oState As ReadyState = oPhase.Value.Invoke()
                oRun.States(oPhase.Key) = oState
                If oPhase.Key = "Test" Then oRun.Result = oResult
                If output IsNot Nothing Then
                    output.WriteLine(oPhase.Key & ": " & oState.ReadyState.ToString())
                    If oState.MessageBoxContent IsNot Nothing Then output.WriteLine("  box: " & oState.MessageBoxContent.Message)
                    If oPhase.Key = "Test" Then output.WriteLine("  score: " & oResult.Score & "  message: " & oResult.Message)
                End If
                ' A unit's failed answer (None from Test) is graded like any other and goes on to TestComplete.
                If oState.ReadyState <> ReadyState.EnuReadyState.Ok AndAlso Not (oPhase.Key = "Test" AndAlso oState.ReadyState = ReadyState.EnuReadyState.None) Then Exit For
                If manager Is Nothing Then Continue For
                Select Case oPhase.Key
                    Case "InitComplete"
                        manager.ResumeApplicationLayout()
                        manager.ShowApplication()
                        manager.SetFocusApplication()
                    Case "TestComplete"
                        manager.HideApplication()
                End Select
            Next
            Return oRun
        End Function

        ''' <summary>The whole client's part for one unit; as when the learner quits, the Manager is asked
        ''' BeforeQuit, then disposed.</summary>
        Public Shared Function Run(ByVal part As Assembly, ByVal unitName As String, Optional ByVal learner As Action = Nothing, Optional ByVal output As TextWriter = Nothing) As UnitRun
            Using oManager As ComponentManager = LoadManager(part)
                Dim oRun As UnitRun = RunPhases(CreateUnit(oManager, unitName), learner, output, oManager)
                Dim oBox As Plugin.Base.V1.Forms.MessageBoxContent = Nothing
                Dim bQuit As Boolean = oManager.BeforeQuit(oBox)
                If output IsNot Nothing Then
                    output.WriteLine("BeforeQuit: " & bQuit.ToString())
                    If oBox IsNot Nothing Then output.WriteLine("  box: " & oBox.Message)
                End If
                Return oRun
            End Using
        End Function

    End Class

End Namespace
