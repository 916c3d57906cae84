' Grades a PowerPoint exercise in which six shapes identified as JALRALOR1 to JALRALOR6 on the
' first slide must end up as one group. InitComplete prepares the open presentation and saves it,
' and PreTest and TestComplete defer to the shared component tasks. Test does the grading: it
' calls CubesOK, then CountGroup, which hands the group it finds back by reference, then
' CubesinGroup on that group, and it stops at the first failed check. TestComplete restores the
' user parameters saved in the other part of the class and closes the working files.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

Partial Class AU2x4318
    Inherits V1.AssignedUnit.Manager

#Region "Enumerations"
    ''' <summary>
    ''' Error numbers for each phase and check. They run on consecutively from the first value, so
    ''' Init_Error is 2031649 and CubesOK_Error, the ninth member, is 2031656. Each catch block
    ''' below stamps its own number on the exception it wraps.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x1318_PreInit_Error = 2031648
        AU2x1318_Init_Error
        AU2x1318_InitComplete_Error
        AU2x1318_PreTest_Error
        AU2x1318_Test_Error
        AU2x1318_TestComplete_Error
        AU2x1318_CountGroup_Error
        AU2x1318_CubesinGroup_Error
        AU2x1318_CubesOK_Error
    End Enum
#End Region

#Region "Overrides"
#Region "Methods"
#Region "Public"
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' When no presentation is open, nothing is prepared and the base state is still
            ' returned.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                    My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
                    ' Slide 1 is shown in normal view, and its shapes are tagged before the save
                    ' below.
                    My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)
                    My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)
                With My.Component.ApplicationManager.Application
                    ' The save goes through the FileSave ribbon command after tagging, so the tags
                    ' are stored in the file on disk.
                    .CommandBars.ExecuteMso("FileSave")
                End With
            End If
        Catch wex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim objException As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU2x1318_InitComplete_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Returns whatever state the shared pre-test tasks report, so a non-Ok state stops the test
    ''' here.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim myPresentationTest As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
                Dim objReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
                ' On a non-Ok state the trace is closed here, and the state is returned on the
                ' next line in either case.
                If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                End If
                Return objReadyState
        Catch wex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim objException As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU2x1318_PreTest_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objException
        Finally
            myPresentationTest = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The checks run in a fixed order and the first failure decides the message. Missing cubes
    ''' give A, no group gives B, several groups give C, a wrong item count gives D, and untagged
    ''' members give B. Every outcome, including a failure, returns Ok with a score of 0 or 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim iCount As Integer = 0
        Dim shGroup As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        Dim shpRngGroup As Microsoft.Office.Interop.PowerPoint.ShapeRange = Nothing
        Dim myPresentationTest As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The caller's result is always replaced by a new object, so every return path fills in
        ' Score and Message on this one.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' This is read before the Try, so a failure here reaches the caller without the wrapping
        ' below.
        myPresentationTest = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            'Verifier la presence des cubes
            If Not (CubesOK(myPresentationTest)) Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' shGroup receives the last matching group. When iCount is 0 it stays Nothing, which
            ' is why the zero case must return before shGroup is used.
            iCount = CountGroup(myPresentationTest, shGroup)

            If iCount = 0 Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf iCount > 1 Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This counts the items inside the single group, so a group of 5 or 7 items gives
            ' message D even if every cube is present.
            If shGroup.GroupItems.Count <> 6 Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This runs only once the group has exactly six items, so the tag comparison always
            ' works on six members.
            If Not (CubesinGroup(shGroup)) Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Ungroup returns the shapes the group splits into, which gives a second count of six
            ' taken on its direct members. Regroup then rebuilds the group, so a passing
            ' presentation keeps it.
            shpRngGroup = shGroup.Ungroup()
            If shpRngGroup.Count <> 6 Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            shpRngGroup.Regroup()

            'L'exercice a été correctement réalisé
            result.Score = 100
            ' This is reached only when every check above has passed. The score goes straight from
            ' 0 to 100, with no partial credit.
            result.Message = Resources.HtmlWellDone

        Catch wex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim objException As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU2x1318_Test_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objException
        Finally
            ' The references are cleared on every exit, including the early returns above.
            myPresentationTest = Nothing
            shGroup = Nothing
            shpRngGroup = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
                ' The shared tasks run first, and only an Ok state lets the unit-specific cleanup
                ' below run.
                Dim objReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
                If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    ' On None, files in the working folders are still closed. A failure there
                    ' is reported in place of the original state.
                    If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                        Dim objCloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                        If objCloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                            Return objCloseState
                        End If
                    End If
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return objReadyState
                End If
                ' Presentation parameters are restored while working file 1 is still open, and
                ' only then is that file closed.
                My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
                My.Component.TestComplete.CloseWorkingFile(Resources, 1)
                ' Each later step returns at its first non-Ok state. For example, a failure while
                ' closing the other files leaves the application parameters unrestored and the
                ' folders' files open.
                objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
                If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return objReadyState
                End If
                ' Application parameters saved in PreInit are restored only after the other files
                ' have closed successfully.
                My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
                objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return objReadyState
                End If
                ' This runs only when every close above has reported Ok.
                My.Component.TestComplete.QuitAppForHiddenPresentation()
        Catch wex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim objException As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU2x1318_TestComplete_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region
#End Region
#End Region

#Region "Methods"
#Region "Private"
    ''' <summary>
    ''' Verifie la presence des cube sur la premdiere slide
    ''' </summary>
    ''' <param name="oPresentation">Votre présentation</param>
    ''' <returns>Retourne True si présent sinon false</returns>
    ''' <remarks></remarks>
    Private Function CubesOK(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
        Dim oTag As New Tag
        Dim enuShapeState As Tag.ShapeState

        TraceHelp.DebutTrace(Me.GetType.ToString, "CubesOK")

        Try
            ' Slide 1 is checked for each of the six names in turn.
            For i As Integer = 1 To 6
                ' Builds the names "JALRALOR1" to "JALRALOR6".
                enuShapeState = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, "JALRALOR" & i, True)

                ' The check stops at the first missing name. If JALRALOR3 is missing, JALRALOR4 to
                ' JALRALOR6 are not checked and the result is False.
                If (enuShapeState.LessShape = True) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "CubesOK", "False")
                    Return False
                End If
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "CubesOK", "True")
            Return True
        Catch wex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CubesOK")
            Throw
        Catch ex As Exception
            Dim objException As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CubesOK du point : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU2x1318_CubesOK_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CubesOK")
            Throw objException
        End Try
    End Function

    ''' <summary>
    ''' Compte le nomnre de Groupe sur la premiere slide
    ''' </summary>
    ''' <param name="oPresentation">Votre présentation</param>
    ''' <param name="oGroup">L'objet groupe (optionnel)</param>
    ''' <returns>Nombre trouvé</returns>
    ''' <remarks></remarks>
    Private Function CountGroup(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByRef oGroup As Microsoft.Office.Interop.PowerPoint.Shape = Nothing) As Integer
        Dim oTag As New Tag
        Dim iCount As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "CountGroup")

        Try
            ' Every shape on slide 1 is scanned, and only those that pass CheckTag and are also
            ' groups are counted.
            For j As Integer = 1 To oPresentation.Slides(1).Shapes.Count
                If (oTag.CheckTag(oPresentation.Slides(1).Shapes(j), "") And oPresentation.Slides(1).Shapes(j).Type = Microsoft.Office.Core.MsoShapeType.msoGroup) Then
                    iCount += 1
                    ' oGroup is overwritten on each match, so with two matching groups it holds
                    ' the second one. Test rejects that case through the count.
                    oGroup = oPresentation.Slides(1).Shapes(j)

                End If
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "CountGroup", "iCount")
            Return iCount
        Catch wex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CountGroup")
            Throw
        Catch ex As Exception
            Dim objException As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountGroup du point : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU2x1318_CountGroup_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CountGroup")
            Throw objException
        Finally
            ' The Tag helper is released on every exit, including when an exception is thrown.
            oTag = Nothing

        End Try


    End Function

    ''' <summary>
    ''' vérifie la presence des cubes dans le groupe
    ''' </summary>
    ''' <param name="oGroup">Objet groupe</param>
    ''' <returns>True si present sinon False</returns>
    ''' <remarks></remarks>
    Private Function CubesinGroup(ByVal oGroup As Microsoft.Office.Interop.PowerPoint.Shape) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "CubesinGroup")
        Dim oListOfString As New MyListOfString
        Dim oListOfStringTest As New MyListOfString
        Try
            ' These are the expected identities, in order 1 to 6, and the collected tags are
            ' compared to this list.
            oListOfString.AddRange(New String() {"JALRALOR1", "JALRALOR2", "JALRALOR3", "JALRALOR4", "JALRALOR5", "JALRALOR6"})
            For j As Integer = 1 To oGroup.GroupItems.Count
                ' Substring throws ArgumentOutOfRangeException for a tag shorter than eight
                ' characters. Catching it here skips that member instead of failing the whole
                ' check.
                Try
                    ' Only members whose Identite tag begins with JALRALOR are collected. Other
                    ' members are ignored rather than failing the check.
                    If oGroup.GroupItems(j).Tags("Identite").Substring(0, 8) = "JALRALOR" Then
                        oListOfStringTest.Add(oGroup.GroupItems(j).Tags("Identite"))
                    End If
                Catch argofex As ArgumentOutOfRangeException

                End Try
            Next
            ' An empty collection returns False before any comparison is made.
            If oListOfStringTest.Count = 0 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CubesinGroup", "False")
                Return False
            End If

            ' The outcome rests on MyListOfString's Equals between the collected tags and the six
            ' expected names.
            If oListOfStringTest.Equals(oListOfString) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CubesinGroup", "True")
                Return True
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "CubesinGroup", "False")
                Return False
            End If
        Catch wex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CubesinGroup")
            Throw
        Catch ex As Exception
            Dim objException As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CubesinGroup du point : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU2x1318_CubesinGroup_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CubesinGroup")
            Throw objException
        End Try
    End Function


#End Region
#End Region
End Class
