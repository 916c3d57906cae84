Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports UnitManager = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

''' <summary>Every assigned unit of the part runs from the host runner, phase after phase, without an exception;
''' where its PreTest stops the run, it does so with a message box for the learner.</summary>
<Collection("Word")>
Public Class EveryUnit

    Public Shared ReadOnly Property Units As IEnumerable(Of Object())
        Get
            Return Part.GetTypes().Where(Function(t) GetType(UnitManager).IsAssignableFrom(t) AndAlso Not t.IsAbstract AndAlso t.Name.StartsWith("AU", StringComparison.OrdinalIgnoreCase)).
                Select(Function(t) New Object() {t.Name}).OrderBy(Function(o) CStr(o(0)).ToUpperInvariant())
        End Get
    End Property

    <Fact>
    Public Sub ThePartHoldsItsUnits()
        Assert.Equal(141, Units.Count())
    End Sub

    <Theory>
    <MemberData(NameOf(Units))>
    Public Sub RunsWithoutException(ByVal unit As String)
        Dim oRun = Run(unit)
        Dim oLast = oRun.States.Last()
        If oRun.States.Count < 6 Then
            Assert.Equal("PreTest", oLast.Key)
            Assert.NotNull(oLast.Value.MessageBoxContent)
        Else
            Assert.True(oLast.Value.ReadyState = ReadyState.EnuReadyState.Ok, unit & " TestComplete: " & oLast.Value.ReadyState.ToString)
        End If
    End Sub

End Class
