' Holds the pre-checks run before an assigned unit works on an open PowerPoint presentation, each
' reporting whether work may go ahead as an AssignedUnit.ReadyState. A check returns Ok, or
' returns a warning MessageBoxContent, built from resource strings, with either
' ShowDialogAndStartAgain or ShowDialogAndWaitForManualAction. Every function follows one pattern:
' trace the entry and indent, test, return, rethrow a WindowsApplicationException unchanged, wrap
' any other exception with its own enuExceptionNumber code, and unindent in Finally.
' GetPresentation fills a ByRef Presentation that the later checks take as input, so its result
' must be Ok before those checks run, since they dereference the presentation.
#Region "Imports"

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Components
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.ApplicationManager

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Windows.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

#End Region


Namespace My.Component

    ''' <summary>
    ''' Only a holder for checks: all its functions are Shared and the class is NotInheritable, so
    ''' callers use PreTest.CheckName(...) and no instance keeps state between checks.
    ''' </summary>
    Friend NotInheritable Class PreTest

#Region "Methodes (Methods)"

#Region "Private"


#Region "Taches communes"

        ''************************************************************************************
        ''*                                                           COMMON TASKS
        ''************************************************************************************

        ''' <summary>
        ''' Effectue des vérifications de l'état de l'application lors du démarrage d'une Assigned Unit
        ''' </summary>
        ''' <param name="resources">Métadonnées de l'AU (MF)</param>
        ''' <returns>Retourne les possibilités de prise en charge de l'AU (Ok, StartAgain, WaitForManualAction)</returns>
        ''' <remarks>Fonction standard</remarks>
        Friend Shared Function CommonTasks(ByVal resources As ResourceManager) As AssignedUnit.ReadyState

            ' Receives the single reading of the application state taken below; the Select Case
            ' branches on it.
            Dim eStateApplication As ApplicationManager.EnuApplicationSate
            ' Starts as Nothing and stays Nothing on the Ok path, because the Ok ReadyState is
            ' built without any message content.
            Dim oMessageResult As V1.Forms.MessageBoxContent = Nothing

            Trace.WriteLine("DEBUT function CommonTasks")
            ' Paired with Trace.Unindent in Finally, so the trace nesting stays balanced whether
            ' the function returns or throws.
            Trace.Indent()

            Try

                ' The host application is queried once; every branch below works from this one
                ' value.
                eStateApplication = ApplicationManager.IsApplicationAlive()

                ' Three outcomes: Ok leaves the Select and reaches the Ok return after End Select;
                ' IsBusy asks the user to act and wait; every other state asks for a restart.
                Select Case eStateApplication

                    ' Tout est OK, 
                    Case ApplicationManager.EnuApplicationSate.Ok

                        ' Rien à faire
                        ' On continue l'opération en cours

                    Case ApplicationManager.EnuApplicationSate.IsBusy

                        ' The application is busy, so the unit is not restarted: the user sees
                        ' message AL and the caller waits for a manual action before going on.
                        oMessageResult = New V1.Forms.MessageBoxContent()
                        With oMessageResult
                            .Message = resources.GetStringValue("General_Message_AL")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Warning
                        End With

                        Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageResult)

                    ' Catches every state other than Ok and IsBusy, so any other value of
                    ' EnuApplicationSate leads to message AM and a fresh start.
                    Case Else
                        oMessageResult = New V1.Forms.MessageBoxContent()
                        With oMessageResult
                            .Message = resources.GetStringValue("General_Message_AM")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Warning
                        End With

                        Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageResult)
                End Select

                ' Reached only from the Ok case, because both other branches return inside the
                ' Select.
                Trace.TraceInformation("Retour : Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                ' A bare Throw rethrows with the original stack, so an error already wrapped by
                ' deeper code keeps its own ErrorNumber and is not wrapped a second time.
                Throw

            Catch ex As Exception
                ' Any other failure is wrapped with the original as inner exception, so callers
                ' see a single exception type whatever went wrong.
                Dim wex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de pré-test d'une AU", ex)
                ' The code tells which check failed; each function in this class sets a different
                ' member of enuExceptionNumber.
                wex.ErrorNumber = enuExceptionNumber.PreTest_CommonTasks_Error
                Trace.TraceError("Error : " & wex.ToString)
                Throw wex

            Finally
                ' Runs on every exit, including the early Returns and the rethrows above.
                Trace.Unindent()
                Trace.WriteLine("FIN function CommonTasks")
            End Try

        End Function

        ''' <summary>
        ''' Recupère la présentation 
        ''' </summary>
        ''' <param name="resources">Métadonnées de l'AU (MF)</param>
        ''' <returns>Retourne les possibilités de prise en charge de l'AU (Ok,StartAgain)</returns>
        ''' <remarks>Fonction standard</remarks>
        Friend Shared Function GetPresentation(ByVal resources As ResourceManager, ByRef oPresentation As Presentation, ByVal sPresentationName As String) As AssignedUnit.ReadyState
            ''********************************************************************************************************
            ''*  GET THE PRESENTATION                             
            ''********************************************************************************************************

            Dim oMessageResult As New V1.Forms.MessageBoxContent
            ' oMessageResult is created up front here, unlike CommonTasks, because only one
            ' failure branch fills it.
            Trace.WriteLine("DEBUT function GetPresentation")
            Trace.Indent()
            Try
                ' Reads the open presentations from the shared ApplicationManager.Application
                ' object, the same one IsPresentationActive compares against.
                With ApplicationManager.Application
                    ' parcourir les présentations
                    ' si il y a la présentation prévue on sort de cette boucle avec l'objet oPresentation
                    For Each oPresentation In .Presentations
                        ' The match is case-insensitive, since both sides are lowered, and uses
                        ' FullName, so sPresentationName must be the full path:
                        ' "C:\Work\Deck.pptx" matches an open "c:\work\deck.PPTX", but "Deck.pptx"
                        ' alone never matches. Exit For keeps the matching presentation in the
                        ' ByRef argument; otherwise the reset just below leaves it Nothing after a
                        ' non-matching last item.
                        If oPresentation.FullName.ToLower = sPresentationName.ToLower Then Exit For
                        ' je met à nothing l'objet s'il existe et s'il ne correspond pas.
                        oPresentation = Nothing
                    Next

                    ' S'il est égal à nothing, c'est qu'il y a eu un problème
                    If oPresentation Is Nothing Then
                        ' The expected presentation is not open, so the user sees message C and
                        ' the unit is started again instead of waiting.
                        With oMessageResult
                            .Message = resources.GetStringValue("General_Message_C")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Warning
                        End With

                        Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageResult)

                    End If
                End With

                ' oPresentation now refers to the matching open presentation and reaches the
                ' caller through the ByRef argument.
                Trace.TraceInformation("Retour : Ok")
                ' all is fine
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                ' Errors already wrapped pass through untouched, keeping their own ErrorNumber.
                Throw

            Catch ex As Exception
                ' Other failures, such as a Nothing sPresentationName making ToLower fail, are
                ' wrapped here with this check's code.
                Dim wex As New WindowsApplicationException("Une erreur est survenue durant la récupération de la référence au Presentation de travail de l'AU en cours", ex)

                ' Marks the failure as coming from the lookup of the working presentation.
                wex.ErrorNumber = enuExceptionNumber.PreTest_GetPresentation_Error
                Trace.TraceError("Error : " & wex.ToString)
                Throw wex

            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function GetPresentation")
            End Try

        End Function

        ''' <summary>
        ''' Verifie si la presentation est active
        ''' </summary>
        ''' <param name="resources">Métadonnées de l'AU (MF)</param>
        ''' <returns>Retourne les possibilités de prise en charge de l'AU (Ok,WaitForManualAction)</returns>
        ''' <remarks>Fonction standard</remarks>
        Friend Shared Function IsPresentationActive(ByVal resources As ResourceManager, ByVal oPresentation As Presentation) As AssignedUnit.ReadyState

            ' Filled only when the presentation is not the active one.
            Dim oMessageResult As New V1.Forms.MessageBoxContent

            Trace.WriteLine("DEBUT function IsPresentationActive")
            Trace.Indent()

            ' oPresentation must not be Nothing: calling Equals on it would fail, and the failure
            ' would be wrapped with PreTest_IsPresentationActive_Error.
            Try

                ' S'assure que la présentation de travail est bien active
                If Not oPresentation.Equals(ApplicationManager.Application.ActivePresentation) Then
                    ' Another presentation has the focus, so the user sees message A and is asked
                    ' to switch by hand; the caller waits rather than restarting, because the
                    ' working presentation itself is still valid.
                    With oMessageResult
                        .Message = resources.GetStringValue("General_Message_A")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                    ' Unlike most checks here, this one maps to ShowDialogAndWaitForManualAction,
                    ' as the busy case of CommonTasks does.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageResult)
                End If

                Trace.TraceInformation("Retour : OK")
                ' The working presentation is the application's ActivePresentation.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                Throw

            Catch ex As Exception
                ' Here the trace is written before ErrorNumber is set, in the reverse order of the
                ' other functions; the exception is the same object either way.
                Dim wex As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'état actif du Presentation de travail", ex)
                Trace.TraceError("Error : " & wex.ToString)
                wex.ErrorNumber = enuExceptionNumber.PreTest_IsPresentationActive_Error
                Throw wex

            Finally
                ' Balances the Trace.Indent above on every exit path.
                Trace.Unindent()
                Trace.WriteLine("FIN function IsPresentationActive")
            End Try

        End Function

#End Region 'CommonTasks

#Region "Tache Specifique"

        ''************************************************************************************
        ''*                                                           Specific TASKS
        ''************************************************************************************

        ''' <summary>
        ''' Test si le thème est urbain 
        ''' </summary>
        ''' <param name="resources">Métadonnées de l'AU (MF)</param>
        ''' <param name="oTheme">Theme de la présentation</param>
        ''' <returns>Retourne les possibilités de prise en charge de l'AU (Ok,startAgain)</returns>
        ''' <remarks>Fonction standard</remarks>
        Friend Shared Function isUrbainTheme(ByVal resources As ResourceManager, ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As AssignedUnit.ReadyState

            ' A throwaway helper instance, used only to call its isUrbainTheme test on the theme
            ' passed in.
            Dim tmpOfficeTheme As New OfficeTheme()
            ' Created up front; the failure branch below replaces it with a new instance before
            ' filling it.
            Dim oMessageResult As New V1.Forms.MessageBoxContent
            Trace.WriteLine("DEBUT function isUrbainTheme")
            Trace.Indent()
            Try
                ' The decision belongs entirely to OfficeTheme.isUrbainTheme; this function only
                ' maps False to message F and a restart.
                If (Not tmpOfficeTheme.isUrbainTheme(oTheme)) Then
                    oMessageResult = New V1.Forms.MessageBoxContent
                    With oMessageResult
                        .Message = resources.GetStringValue("General_Message_F")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    ' A presentation with the wrong theme cannot be fixed by waiting, so the unit
                    ' starts again.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageResult)
                End If

                Trace.TraceInformation("Retour : Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch Wex As WindowsApplicationException
                ' The caught exception is named Wex here but only rethrown as is, like the other
                ' functions.
                Throw

            Catch ex As Exception
                ' Wrapped with the theme check's own code, so a caller can tell it apart from the
                ' slide and tag checks.
                Dim Ex2 As New WindowsApplicationException("Une erreur est survenue durant le test du thème Urbain de la présentation active", ex)
                Ex2.ErrorNumber = enuExceptionNumber.PreTest_isUrbainTheme_Error
                Trace.TraceError("Error : " & Ex2.ToString)
                Throw Ex2

            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function isUrbainTheme")
            End Try

        End Function

        ''' <summary>
        ''' Vérifie le nombre de diapositives de la présentation par rapport à celui
        ''' repéré au démarrage 
        ''' </summary>
        ''' <param name="resources">Métadonnées de l'AU (MF)</param>
        ''' <param name="oPresentation">Presentation de la Fastauthoring</param>
        ''' <param name="iStartSlidesCount">Nombre de diapositives repéré au démarrage</param>
        ''' <returns>Retourne les possibilités de prise en charge de l'AU (Ok,StartAgain,WaitForManualAction)</returns>
        ''' <remarks>Fonction standard</remarks>
        Friend Shared Function SlidesOk(ByVal resources As ResourceManager, ByVal oPresentation As Presentation, ByVal iStartSlidesCount As Integer) As AssignedUnit.ReadyState

            ' Receives the flags computed by Tag.CheckPresentationSlides; only TooSlide, LessSlide
            ' and UnorderedSlide are read below.
            Dim oSlideState As Tag.SlideState
            Dim tmpTag As New Tag()
            Dim oMessageResult As New V1.Forms.MessageBoxContent
            Trace.WriteLine("DEBUT function SlidesOk")
            Trace.Indent()
            ' Compares the presentation's current slides with iStartSlidesCount, the count
            ' recorded when the unit began, and returns the result as flags.
            oSlideState = tmpTag.CheckPresentationSlides(oPresentation, iStartSlidesCount)

            Try

                ' Count problems take priority: when TooSlide or LessSlide is set, message B is
                ' returned and UnorderedSlide is never looked at, so a presentation with both a
                ' count and an order problem gets message B only. Or does not short-circuit, but
                ' both operands are plain flag reads.
                If oSlideState.TooSlide Or oSlideState.LessSlide Then
                    With oMessageResult
                        .Message = resources.GetStringValue("General_Message_B")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    ' A changed slide count leads to a restart, not to a manual fix.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageResult)

                ElseIf oSlideState.UnorderedSlide Then
                    ' Reached only when the count flags are both clear but UnorderedSlide is set;
                    ' the message switches to E.
                    With oMessageResult
                        .Message = resources.GetStringValue("General_Message_E")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageResult)
                End If

                Trace.TraceInformation("Retour : Ok")
                ' Reached only when none of the three flags is set.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                Throw

            Catch ex As Exception
                ' Wrapped with PreTest_SlidesOk_Error so this check can be told apart from the
                ' others.
                Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction SlidesOk", ex)
                wEx.ErrorNumber = enuExceptionNumber.PreTest_SlidesOk_Error
                Trace.TraceError("Error : " & wEx.ToString)
                Throw wEx

            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function SlidesOk")
            End Try

        End Function

        ''' <summary>
        ''' Vérifie que des TAgs ont bien été définis dans la présentation
        ''' </summary>
        ''' <param name="resources">Métadonnées de l'AU (MF)</param>
        ''' <param name="oPresentation">Presentation de la Fastauthoring</param>
        ''' <returns>Retourne les possibilités de prise en charge de l'AU (Ok,StartAgain)</returns>
        Friend Shared Function TagOk(ByVal resources As ResourceManager, ByVal oPresentation As Presentation) As AssignedUnit.ReadyState

            ' Filled only when the presentation carries no tags.
            Dim oMessageResult As New V1.Forms.MessageBoxContent
            Trace.WriteLine("DEBUT function TagOk")
            Trace.Indent()

            Try

                ' Only the presence of tags is tested: a single tag of any name passes, and their
                ' contents are not inspected here.
                If oPresentation.Tags.Count = 0 Then
                    With oMessageResult
                        ' Message D is shared with NumberDesignsOk, TagShapesDesignsOk and
                        ' TagDesignsLayoutSMOk, so the user sees the same text for any of these
                        ' four failures.
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageResult)
                End If

                Trace.TraceInformation("Retour : Ok")
                ' At least one tag exists on the presentation.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                Throw

            Catch ex As Exception
                ' Wrapped with PreTest_TagOk_Error.
                Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction TagOk", ex)
                wEx.ErrorNumber = enuExceptionNumber.PreTest_TagOk_Error
                Trace.TraceError("Error : " & wEx.ToString)
                Throw wEx

            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function TagOk")
            End Try

        End Function

        ''' <summary>
        ''' Verifie si le nombre de design est ok 
        ''' </summary>
        ''' <param name="resources">Métadonnées de l'AU (MF)</param>
        ''' <param name="oPresentation">Presentation de la Fastauthoring</param>
        ''' <param name="nNumDesign">Nombre de designs sauvegardé du template précédant</param>
        ''' <returns>Retourne les possibilités de prise en charge de l'AU (Ok,StartAgain)</returns>
        Friend Shared Function NumberDesignsOk(ByVal resources As ResourceManager, ByVal oPresentation As Presentation, ByVal nNumDesign As Integer) As AssignedUnit.ReadyState

            ' Filled only when the design count differs.
            Dim oMessageResult As New V1.Forms.MessageBoxContent
            Trace.WriteLine("DEBUT function NumberDesignsOk")
            Trace.Indent()

            Try

                ' Requires an exact match with the count passed in: with nNumDesign = 2, both 1
                ' and 3 designs lead to a restart, and only 2 passes.
                If oPresentation.Designs.Count <> nNumDesign Then
                    With oMessageResult
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    ' Same outcome as the tag checks: a restart with message D.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageResult)
                End If

                Trace.TraceInformation("Retour : Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                Throw

            Catch ex As Exception
                Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction NumberDesignsOk", ex)
                ' Gives this check its own code even though its message text is shared with the
                ' tag checks.
                wEx.ErrorNumber = enuExceptionNumber.PreTest_NumberDesignsOk_Error
                Trace.TraceError("Error : " & wEx.ToString)
                Throw wEx

            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function NumberDesignsOk")
            End Try

        End Function

        ''' <summary>
        ''' Verifie si le nombre de forme par design est ok
        ''' </summary>
        ''' <param name="resources">Métadonnées de l'AU (MF)</param>
        ''' <param name="oPresentation">Presentation de la Fastauthoring</param>
        ''' <param name="iShapeCount">Nombre total de forme</param>
        ''' <returns>Retourne les possibilités de prise en charge de l'AU (Ok,StartAgain)</returns>
        Friend Shared Function TagShapesDesignsOk(ByVal resources As ResourceManager, ByVal oPresentation As Presentation, ByVal iShapeCount As Integer) As AssignedUnit.ReadyState

            Dim oMessageResult As New V1.Forms.MessageBoxContent
            ' A fresh Tag helper per call; no helper state survives between checks.
            Dim oTag As New Tag()

            Trace.WriteLine("DEBUT function TagShapesDesignsOk")
            Trace.Indent()

            Try

                ' The whole test is delegated to Tag.CheckDesignSM with the presentation,
                ' iShapeCount and a third argument of 0; only its SlideMasterOk flag is read, and
                ' False leads to a restart.
                If oTag.CheckDesignSM(oPresentation, iShapeCount, 0).SlideMasterOk = False Then
                    With oMessageResult
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    ' A shape-count mismatch cannot be fixed by waiting, so the unit starts again.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageResult)
                End If

                Trace.TraceInformation("Retour : Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                Throw

            Catch ex As Exception
                Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction TagShapesDesignsOk", ex)
                ' Wrapped with PreTest_TagShapesDesignsOk_Error.
                wEx.ErrorNumber = enuExceptionNumber.PreTest_TagShapesDesignsOk_Error
                Trace.TraceError("Error : " & wEx.ToString)
                Throw wEx

            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function TagShapesDesignsOk")
            End Try

        End Function

        ''' <summary>
        ''' vérifie si les layouts des slides masters des designs sont valides 
        ''' </summary>
        ''' <param name="resources">Métadonnées de l'AU (MF)</param>
        ''' <param name="oPresentation">Presentation de la Fastauthoring</param>
        ''' <returns>Retourne les possibilités de prise en charge de l'AU (Ok,StartAgain)</returns>
        Friend Shared Function TagDesignsLayoutSMOk(ByVal resources As ResourceManager, ByVal oPresentation As Presentation) As AssignedUnit.ReadyState

            Dim oMessageResult As New V1.Forms.MessageBoxContent
            ' Another fresh Tag helper, as in TagShapesDesignsOk.
            Dim oTag As New Tag()

            Trace.WriteLine("DEBUT function TagDesignsLayoutSMOk")
            Trace.Indent()

            Try

                ' Delegates to Tag.CheckDesignLayoutSM with a second argument of 0; as with
                ' CheckDesignSM, only SlideMasterOk decides the result.
                If oTag.CheckDesignLayoutSM(oPresentation, 0).SlideMasterOk = False Then
                    With oMessageResult
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    ' Invalid layouts lead to a restart with the shared message D.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageResult)
                End If

                Trace.TraceInformation("Retour : Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                Throw

            Catch ex As Exception
                Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction TagDesignsLayoutSMOk", ex)
                ' Wrapped with PreTest_TagDesignsLayoutSMOk_Error.
                wEx.ErrorNumber = enuExceptionNumber.PreTest_TagDesignsLayoutSMOk_Error
                Trace.TraceError("Error : " & wEx.ToString)
                Throw wEx

            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function TagDesignsLayoutSMOk")
            End Try

        End Function

#End Region

#End Region

#Region "Enumerations (Enumerations)"

        ''' <summary>
        ''' Codes assigned to WindowsApplicationException.ErrorNumber when a check wraps an
        ''' unexpected exception; each function sets its own member, so the code identifies the
        ''' failing check.
        ''' </summary>
        Friend Enum enuExceptionNumber
            PreTest_CommonTasks_Error = 2032072
            PreTest_GetPresentation_Error = 2032073
            PreTest_IsPresentationActive_Error = 2032076
            PreTest_IsNumberparagraphOK_Error = 2032082
            PreTest_isUrbainTheme_Error = 2032084
            PreTest_SlidesOk_Error = 2032085
            PreTest_TagOk_Error = 2032086
            PreTest_NumberDesignsOk_Error = 2032087
            PreTest_TagShapesDesignsOk_Error = 2032088
            PreTest_TagDesignsLayoutSMOk_Error = 2032089
        End Enum

#End Region

#End Region

    End Class

End Namespace
