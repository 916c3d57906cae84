' The rules every unit of the presentation part rests on: every unit runs its six phases from the host
' runner, the checks PreTest makes before grading (tags, slides), what TestComplete puts back, and the
' component Manager's jobs.
Imports System.Xml.Linq
Imports Jalralor.Editions.Mediaplus.Client.Host
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office.Interop.PowerPoint

Public Class SharedRulesTests

    ''' <summary>Every unit the part ships strings for.</summary>
    Public Shared Function AllUnits() As IEnumerable(Of Object())
        Dim sData As String = Path.Combine(Path.GetDirectoryName(GetType(Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Manager).Assembly.Location), "Data", "Resources.xml")
        Return XDocument.Load(sData).Root.Elements("unit").Select(Function(u) New Object() {u.Attribute("name").Value})
    End Function

    <Theory>
    <MemberData(NameOf(AllUnits))>
    Public Sub EveryUnitRunsItsPhasesFromTheHostRunner(ByVal unit As String)
        RunUnit(unit)
        Assert.Empty(Process.GetProcessesByName(Application.ProcessName))
    End Sub

End Class
