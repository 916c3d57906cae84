Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

''' <summary>Units with no Test of their own: their PreTest accepts the exercise as Init prepared it (the
''' document, its bookmarks, tables, theme, shapes, sections, protection...), all six phases are Ok, and the
''' client's default applies: nothing is graded.</summary>
<Collection("Word")>
Public Class UnitsWithoutTest

    ''' <summary>
    ''' Each id runs as its own case. None of these units has a Test, so the same checks fit all of
    ''' them.
    ''' </summary>
    <Theory>
    <InlineData("AU3x4101"), InlineData("AU3x4104"), InlineData("AU3x4107"), InlineData("AU3x4108"), InlineData("AU3x4111"),
     InlineData("AU3x4113"), InlineData("AU3x4114"), InlineData("AU3x4115"), InlineData("AU3x4116"), InlineData("AU3x4201"),
     InlineData("AU3x4202"), InlineData("AU3x4203"), InlineData("AU3x4204"), InlineData("AU3x4205"), InlineData("AU3x4206"),
     InlineData("AU3x4207"), InlineData("AU3x4208"), InlineData("AU3x4209"), InlineData("AU3x4210"), InlineData("AU3x4211"),
     InlineData("AU3x4212"), InlineData("AU3x4213"), InlineData("AU3x4214"), InlineData("AU3x4215"), InlineData("AU3x4216"),
     InlineData("AU3x4217"), InlineData("AU3x4218"), InlineData("AU3x4219"), InlineData("AU3x4301"), InlineData("AU3x4302"),
     InlineData("AU3x4303"), InlineData("AU3x4304"), InlineData("AU3x4305"), InlineData("AU3x4306"), InlineData("AU3x4307"),
     InlineData("AU3x4308"), InlineData("AU3x4309"), InlineData("AU3x4311"), InlineData("AU3x4312"), InlineData("AU3x4402"),
     InlineData("AU3x4404"), InlineData("AU3x4405"), InlineData("AU3x4406"), InlineData("AU3x4407"), InlineData("AU3x4409"),
     InlineData("AU3x4411"), InlineData("AU3x4412"), InlineData("AU3x4413"), InlineData("AU3x4501"), InlineData("AU3x4601"),
     InlineData("AU3x4602"), InlineData("AU3x4603"), InlineData("AU3x4604"), InlineData("AU3x4605"), InlineData("AU3x4606"),
     InlineData("AU3x4607"), InlineData("AU3x4608"), InlineData("AU3x4609"), InlineData("AU3x4610"), InlineData("AU3x4611"),
     InlineData("AU3x4612"), InlineData("AU3x4613"), InlineData("AU3x4703"), InlineData("AU3x4705"), InlineData("AU3x4708"), InlineData("AU3x4710"),
     InlineData("AU3x4711"), InlineData("AU3x4712"), InlineData("AU3x4713"), InlineData("AU3x4714"), InlineData("AU3x4803"),
     InlineData("AU3x4807"), InlineData("AU3x4808"), InlineData("AU3x4812"), InlineData("AU3x4813"), InlineData("AU3x4814"),
     InlineData("AU3x4816"), InlineData("AU3x4818"), InlineData("AU3x4915"), InlineData("AU3x4916"), InlineData("AU3x4917")>
    Public Sub PreTestAcceptsTheExerciseAndNothingIsGraded(ByVal unit As String)
        ' No action is given, so the exercise stays exactly as Init left it.
        Dim oRun = Run(unit)
        ' The expected score is 0, not 100, because with no Test no points are given.
        AssertScore(oRun, 0)
        ' The run must also carry no message for the learner.
        Assert.Null(oRun.Result.Message)
    End Sub

    ''' <summary>
    ''' All three ids also appear in the list above, where PreTest accepts them while their drawings
    ''' are kept.
    ''' </summary>
    <Theory>
    <InlineData("AU3x4602"), InlineData("AU3x4604"), InlineData("AU3x4610")>
    Public Sub PreTestAsksAgainWhenTheDrawingsAreGone(ByVal unit As String)
        Dim oRun = Run(unit, Sub(w)
                                   ' Every floating shape in the document is deleted. Inline
                                   ' pictures belong to InlineShapes, not to this collection.
                                   For Each oShape As Microsoft.Office.Interop.Word.Shape In w.ActiveDocument.Shapes
                                       oShape.Delete()
                                   Next
                               End Sub)
        ' Only the PreTest phase is checked, read from the run's states by phase name. It must ask
        ' to show a dialog and start again.
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oRun.States("PreTest").ReadyState)
    End Sub

End Class
