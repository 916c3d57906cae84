' Runs a unit of the spreadsheet part as the client does (component Manager, unit, six phases), with the
' learner's work done through the spreadsheet stand-in between InitComplete and PreTest.
Imports Jalralor.Editions.Mediaplus.Client.Host
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office.Interop.Excel
Imports AppManager = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Host

    ''' <summary>The spreadsheet application the part drives.</summary>
    Public ReadOnly Property App As Application
        Get
            Return AppManager.Application
        End Get
    End Property

    ''' <summary>The workbook the learner works in (the active one).</summary>
    Public ReadOnly Property Book As Workbook
        Get
            Return App.ActiveWorkbook
        End Get
    End Property

    ''' <summary>A file the learner uses (a theme, a text file…), shipped with the tests.</summary>
    Public Function TestFile(ByVal name As String) As String
        Return Path.Combine(Path.GetDirectoryName(GetType(Host).Assembly.Location), "TestData", name)
    End Function

    Public Function Sheet(Optional ByVal index As Object = 1) As Worksheet
        Return CType(Book.Sheets(index), Worksheet)
    End Function

    ''' <summary>The folder the learner works in (Paths(Resources)).</summary>
    Public ReadOnly Property ExerciseFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "JalralorExercises")
        End Get
    End Property

    ''' <summary>The part's folder in the user's Office templates (TemplateFolder: the Templates key of the Office
    ''' settings under the application data folder, then Templates_Folder), made as Office makes it.</summary>
    Public Function TemplateFolder() As String
        Dim sFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates", "Jalralor")
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ''' <summary>Runs the unit's six phases; learner is the work done before PreTest.</summary>
    Public Function RunUnit(ByVal unit As String, Optional ByVal learner As Action = Nothing) As UnitRun
        OfficeStandIn.Installation.Ensure()
        Dim oOutput As New StringWriter
        Dim oRun As UnitRun = HostRunner.Run(GetType(Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Manager).Assembly, unit, learner, oOutput)
        ' EXCEL_TESTS_LOG names a file that gets what the runner printed, to see why a grade differs.
        Dim sLog As String = Environment.GetEnvironmentVariable("EXCEL_TESTS_LOG")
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
