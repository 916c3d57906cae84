' Runs a unit of the presentation part as the client does (component Manager, unit, six phases), with the
' learner's work done through the PowerPoint stand-in between InitComplete and PreTest.
Imports Jalralor.Editions.Mediaplus.Client.Host
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office.Interop.PowerPoint
Imports AppManager = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.ApplicationManager

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Host

    ''' <summary>A file the learner uses (a theme, a picture…), shipped with the tests.</summary>
    Public Function TestFile(ByVal name As String) As String
        Return Path.Combine(Path.GetDirectoryName(GetType(Host).Assembly.Location), "TestData", name)
    End Function

    ''' <summary>The presentation program the part drives.</summary>
    Public ReadOnly Property App As Application
        Get
            Return AppManager.Application
        End Get
    End Property

    ''' <summary>The presentation the learner works in (the active one).</summary>
    Public ReadOnly Property Deck As Presentation
        Get
            Return App.ActivePresentation
        End Get
    End Property

    ''' <summary>The folder the learner works in (Paths(Resources)).</summary>
    Public ReadOnly Property ExerciseFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Jalralor Exercises")
        End Get
    End Property

    ''' <summary>The part's template folder (Paths.FullTemplatePath) under the Office templates of a fresh install.</summary>
    Public ReadOnly Property TemplateFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates", "JalralorPowerPoint")
        End Get
    End Property

    ''' <summary>The document themes folder (Paths.FullThemesPath) of a fresh install.</summary>
    Public ReadOnly Property ThemesFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates", "Document Themes")
        End Get
    End Property

    ''' <summary>Runs the unit's six phases; learner is the work done before PreTest.</summary>
    Public Function RunUnit(ByVal unit As String, Optional ByVal learner As Action = Nothing) As UnitRun
        OfficeStandIn.Installation.Ensure()
        Dim oOutput As New StringWriter
        Dim oRun As UnitRun = HostRunner.Run(GetType(Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Manager).Assembly, unit, learner, oOutput)
        ' POWERPOINT_TESTS_LOG names a file that gets what the runner printed, to see why a grade differs.
        Dim sLog As String = Environment.GetEnvironmentVariable("POWERPOINT_TESTS_LOG")
        If Not String.IsNullOrEmpty(sLog) Then File.AppendAllText(sLog, "== " & unit & Environment.NewLine & oOutput.ToString())
        Return oRun
    End Function

    ''' <summary>The score of a run that went through Test with every phase Ok.</summary>
    Public Function Score(ByVal run As UnitRun) As Integer
        Assert.NotNull(run.Result)
        For Each kv In run.States
            If kv.Key <> "Test" Then Assert.True(kv.Value.ReadyState = ReadyState.EnuReadyState.Ok, kv.Key & ": " & kv.Value.ReadyState.ToString())
        Next
        Return run.Result.Score
    End Function

End Module
