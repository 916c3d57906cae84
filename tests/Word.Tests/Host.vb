Imports System.Reflection
Imports Jalralor.Editions.Mediaplus.Client.Host
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports MsWord = Microsoft.Office.Interop.Word
Imports AppManager = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.ApplicationManager

''' <summary>Runs units as the client does, after Office's install keys are in place.</summary>
Public Module Host

    Private ReadOnly pioLock As New Object
    Private pioReady As Boolean

    Public ReadOnly Property Part As Assembly
        Get
            Prepare()
            Return GetType(Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Manager).Assembly
        End Get
    End Property

    Public Sub Prepare()
        SyncLock pioLock
            If pioReady Then Return
            OfficeStandIn.Installation.Ensure()
            pioReady = True
        End SyncLock
    End Sub

    ''' <summary>The Word the units drive.</summary>
    Public ReadOnly Property Word As MsWord.Application
        Get
            Return AppManager.Application
        End Get
    End Property

    ''' <summary>Runs the unit's six phases with the learner's work between InitComplete and PreTest.</summary>
    Public Function Run(ByVal unit As String, Optional ByVal learner As Action(Of MsWord.Application) = Nothing) As UnitRun
        Dim oLearner As Action = If(learner Is Nothing, Nothing, Sub() learner(Word))
        Return HostRunner.Run(Part, unit, oLearner)
    End Function

    ''' <summary>Runs the unit up to InitComplete, quits Word as a learner would, and returns TestComplete's state.</summary>
    Public Function TestCompleteAfterWordQuits(ByVal unit As String) As ReadyState
        Using oManager = HostRunner.LoadManager(Part)
            Dim oUnit = HostRunner.CreateUnit(oManager, unit)
            oUnit.PreInit() : oUnit.Init() : oUnit.InitComplete()
            Word.Quit()
            Return oUnit.TestComplete()
        End Using
    End Function

    ''' <summary>Every phase ran and was Ok, and Test gave the score.</summary>
    Public Sub AssertScore(ByVal run As UnitRun, ByVal score As Integer)
        For Each oPhase In run.States
            Assert.True(oPhase.Value.ReadyState = ReadyState.EnuReadyState.Ok, oPhase.Key & ": " & oPhase.Value.ReadyState.ToString & If(oPhase.Value.MessageBoxContent Is Nothing, "", " " & oPhase.Value.MessageBoxContent.Message))
        Next
        Assert.Equal(6, run.States.Count)
        Assert.True(score = run.Result.Score, "score " & run.Result.Score & ": " & run.Result.Message)
    End Sub

End Module

''' <summary>Units share one Word and one home folder: their tests run one after the other.</summary>
<CollectionDefinition("Word", DisableParallelization:=True)>
Public Class WordCollection
End Class
