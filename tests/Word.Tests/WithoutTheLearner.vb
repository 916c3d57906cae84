''' <summary>Without the learner's work, a unit's Test gives less than the full score (or its PreTest asks
''' for the work first).</summary>
<Collection("Word")>
Public Class WithoutTheLearner

    ''' <summary>
    ''' Each id is one case, and the unit runs with no learner action at all.
    ''' </summary>
    <Theory>
    <InlineData("AU3x4102"), InlineData("AU3x4103"), InlineData("AU3x4105"), InlineData("AU3x4106"), InlineData("AU3x4109"),
     InlineData("AU3x4110"), InlineData("AU3x4112"), InlineData("AU3x4117"), InlineData("AU3x4118"), InlineData("AU3x4119"),
     InlineData("AU3x4120"), InlineData("AU3x4310"), InlineData("AU3x4313"), InlineData("AU3x4314"), InlineData("AU3x4403"),
     InlineData("AU3x4408"), InlineData("AU3x4502"), InlineData("AU3x4503"), InlineData("AU3x4504"), InlineData("AU3x4505"),
     InlineData("AU3x4506"), InlineData("AU3x4507"), InlineData("AU3x4508"), InlineData("AU3x4509"), InlineData("AU3x4511"),
     InlineData("AU3x4706"), InlineData("AU3x4707"), InlineData("AU3x4716"),
     InlineData("AU3x4801"), InlineData("AU3x4802"), InlineData("AU3x4805"), InlineData("AU3x4809"), InlineData("AU3x4810"),
     InlineData("AU3x4817"), InlineData("AU3x4903"), InlineData("AU3x4904"), InlineData("AU3x4907"), InlineData("AU3x4908"),
     InlineData("AU3x4909"), InlineData("AU3x4902"), InlineData("AU3x4911"), InlineData("AU3x4912"), InlineData("AU3x4914"),
     InlineData("AU3x4410"), InlineData("AU3x4806"), InlineData("AU3x4811"),
     InlineData("AU3x4819"), InlineData("AU3x4905"), InlineData("AU3x4709"), InlineData("AU3x4512"), InlineData("AU3x4804"), InlineData("AU3x4913"),
     InlineData("AU3x4701"), InlineData("AU3x4702"), InlineData("AU3x4704"), InlineData("AU3x4910"), InlineData("AU3x4401"), InlineData("AU3x4715")>
    Public Sub ScoresLess(ByVal unit As String)
        Dim oRun = Run(unit)
        ' A run with no result also passes, which covers a PreTest that asks for the work first.
        ' Otherwise the score must be below 100, and the failure message names the unit that gave
        ' the full score.
        Assert.True(oRun.Result Is Nothing OrElse oRun.Result.Score < 100, unit & " gave the full score for nothing")
    End Sub

End Class
