' Writes an "Identite" tag on a PowerPoint presentation, its slides, slide shapes and nested group
' items, slide-master shapes, custom layouts and handout-master shapes, and later reads those tags
' back to tell whether the document still has the structure it had when tagged. Each writer puts a
' position into the value: "JALRALOR" plus a 1-based index, plus a design index on master shapes
' and a depth and ancestor path inside groups. The checkers rebuild the same expected strings from
' the current positions and compare them through the two CheckTag overloads, so a writer and its
' checker must keep the same pattern. Results come back as counts or as the SlideState,
' SlideMasterState and ShapeState flag structures. Each method turns an unexpected exception into
' a WindowsApplicationException carrying its own enuExceptionNumber, while one already of that
' type passes up unchanged.
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Common.Exceptions

Namespace Tools
    ''' <summary>
    ''' Holds no fields, so each method works only on the PowerPoint objects passed to it, and one
    ''' instance can serve any number of calls.
    ''' </summary>
    Public Class Tag

#Region "Structures"
        ''' <summary>
        ''' Filled by CheckPresentationSlides, which returns at the first problem found, so at most
        ''' one of TooSlide, LessSlide and UnorderedSlide is True on a given result, and
        ''' ConfigurationOk is False exactly when one of them is.
        ''' </summary>
        Public Structure SlideState
            Dim TooSlide As Boolean 'Vrai si trop de diapositives existantes
            Dim LessSlide As Boolean 'Vrai si pas assez de diapositives
            Dim UnorderedSlide As Boolean 'Vrai si les diapositives sont désordonnées
            Dim ConfigurationOk As Boolean 'Vrai si la configuration est correcte
        End Structure

        ''' <summary>
        ''' Filled by CheckDesignSM and CheckDesignLayoutSM; unlike SlideState, SlideMasterOk can be
        ''' False while UnorderedShape stays False, when fewer tagged elements are found than
        ''' expected.
        ''' </summary>
        Public Structure SlideMasterState
            Dim UnorderedShape As Boolean 'Vrai si les Shapes du masque de Sld sont désordonnés
            ''' <summary>
            ''' In CheckDesignLayoutSM this counts layouts whose first shape holds the exact
            ''' expected value, not master shapes.
            ''' </summary>
            Dim ValidSlide As Integer 'Nombre de Shapes du masque de Sld correctement taggées
            Dim SlideMasterOk As Boolean 'Vrai si le masque Sld est correct et donc la config correcte
        End Structure

        ''' <summary>
        ''' Returned by CheckPresentationShape and by the recursive FindShape; a local structure
        ''' starts with every field False or 0, which both methods rely on for the not-found case.
        ''' </summary>
        Public Structure ShapeState
            Dim LessShape As Boolean 'Vrai si pas assez de Shapes
            Dim ShapeFound As Boolean 'Vrai si la forme a été trouvée
            ''' <summary>
            ''' Reported as 1 when the match is an item directly inside a top-level group and 2 when
            ''' it sits one group deeper; it stays 0 for a top-level match and is set to 0 when
            ''' nothing matches.
            ''' </summary>
            Dim ShapeLevel As Integer 'Si dans un groupe, son niveau
            ''' <summary>
            ''' For a match found inside a group this is the index of the top-level group on the
            ''' slide, not of the item itself.
            ''' </summary>
            Dim ShapeIndex As Integer 'Indice de la forme
            ''' <summary>
            ''' Set by FindShape when the searched name is the literal "msoFreeform" and the shape
            ''' examined in that call is a freeform.
            ''' </summary>
            Dim ShapeFreeFormCount As Integer 'Nombre de freeforme trouvée dans les objets testés
            ''' <summary>
            ''' Set by FindShape when the searched name is the literal "msoShapeHorizontalScroll"
            ''' and the shape examined in that call is a horizontal-scroll autoshape.
            ''' </summary>
            Dim ShapeHorizontalScrollCount As Integer 'Nombre de Horiz Scroll trouvée dans les objets testés
        End Structure
#End Region


        ''' <summary>
        ''' tag la présentation et diapositive
        ''' </summary>
        ''' <returns>Nombre de diapositives dans la présentation</returns>
        ''' <remarks>Ajoute un tag JALRALOR à la présentation et aux diapositives</remarks>
        Public Function TagPresentationSlides(ByRef oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Integer
            Trace.WriteLine("DEBUT function TagPresentationSlides")
            ' Paired with the Unindent in the Finally, so the trace depth is restored even when an
            ' exception leaves the method.
            Trace.Indent()
            Try
                Dim nCpt As Integer

                Try
                    ' The presentation itself gets the bare value with no index; CountTag and
                    ' CheckPresentationSlides read slide tags only, so this value plays no part in
                    ' their counts.
                    oPresentation.Tags.Add("Identite", "JALRALOR")

                    ' Slides are 1-based in PowerPoint, so slide n gets "JALRALORn", the exact
                    ' value CheckPresentationSlides later expects at position n.
                    For nCpt = 1 To oPresentation.Slides.Count
                        oPresentation.Slides(nCpt).Tags.Add("Identite", "JALRALOR" & nCpt)
                    Next
                    ' The count matches the highest number written: 3 slides get JALRALOR1 to
                    ' JALRALOR3.
                    Return oPresentation.Slides.Count
                Catch ex As WindowsApplicationException
                    ' An exception already wrapped by this class keeps its own error number
                    ' instead of being wrapped a second time.
                    Throw
                Catch ex As Exception
                    Dim oEx As WindowsApplicationException
                    ' Any other failure is wrapped with the original as inner exception and the
                    ' number naming this method.
                    oEx = New WindowsApplicationException("Une erreur est survenue durant la fonction TagPresentationSlides de la classe Tag", ex)
                    oEx.ErrorNumber = enuExceptionNumber.Tag_TagPresentationSlides_Error
                    ' Logged at the point of wrapping, so an exception passed up through the
                    ' rethrow branch of outer methods of this class is not logged again.
                    Trace.TraceError("Error : " & oEx.ToString)

                    Throw oEx
                End Try
            Finally
                ' Runs on success and on failure, so the indentation opened at the start is closed
                ' in both cases.
                Trace.Unindent()
                Trace.WriteLine("FIN function TagPresentationSlides")
            End Try
        End Function

        ''' <summary>
        ''' tag les formes de la diapositive, nom de la forme ENInumeroshape, si bdetail=true, tag aussi les groupes
        ''' </summary>
        ''' <param name="bDetail">true = tag aussi les groupes</param>
        Public Sub TagShape(ByRef oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                            ByVal nNumSlide As Integer, _
                            ByVal bDetail As Boolean)

            ' Holds the current group only to pass it to TagTree; cleared in the Finally.
            Dim oShapeIE As Shape = Nothing
            Trace.WriteLine("DEBUT function TagShape")
            Trace.Indent()
            Try
                Dim nCpt As Integer

                Try
                    ' nNumSlide is a 1-based slide index; an index outside the slides makes the
                    ' collection access fail, and that failure is wrapped as Tag_TagShape_Error.
                    For nCpt = 1 To oPresentation.Slides(nNumSlide).Shapes.Count
                        ' Top-level shapes get the same "JALRALORn" form as slides, the value
                        ' CheckPresentationShape and CountTagShape compare against when given that
                        ' string.
                        oPresentation.Slides(nNumSlide).Shapes(nCpt).Tags.Add("Identite", "JALRALOR" & nCpt)

                        If bDetail Then
                            ' With bDetail off, items inside groups are not touched; only the
                            ' top-level shapes, groups included, get a value.
                            If oPresentation.Slides(nNumSlide).Shapes(nCpt).Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                                oShapeIE = oPresentation.Slides(nNumSlide).Shapes(nCpt)
                                ' The group's own position becomes the root of the ancestor path,
                                ' and its direct items are at depth 1.
                                TagTree(oShapeIE, nCpt.ToString, 1)
                            End If
                        End If
                    Next
                Catch ex As WindowsApplicationException
                    ' Errors from TagTree arrive already wrapped with Tag_TagTree_Error and keep
                    ' that number here.
                    Throw
                Catch ex As Exception
                    Dim oEx As WindowsApplicationException
                    oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                    oEx.ErrorNumber = enuExceptionNumber.Tag_TagShape_Error
                    Trace.TraceError("Error : " & oEx.ToString)

                    Throw oEx
                End Try
            Finally
                oShapeIE = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function TagShape")
            End Try
        End Sub

        ''' <summary>
        ''' tag les formes de manière récursive dans les groupes explodés
        ''' </summary>
        ''' <param name="sAscendant">nom de la forme objet parent</param>
        Private Sub TagTree(ByVal oShape As Shape, ByVal sAscendant As String, ByVal Level As Integer)
            ' Rebuilt for each nested group from the unchanged sAscendant, so sibling groups do
            ' not share path segments: items 2 and 4 of group 3 lead to paths "3,2" and "3,4".
            Dim sNewAscendant As String = ""
            Trace.WriteLine("DEBUT function TagTree")
            Trace.Indent()
            Try
                Dim nCpt As Integer

                Try
                    ' GroupItems is 1-based; when its Count is 0 the loop does not run and nothing
                    ' is tagged.
                    For nCpt = 1 To oShape.GroupItems.Count
                        ' The tag holds the depth, the position in the group and the ancestor
                        ' path. For example, inside top-level group 3, item 2 gets "1JALRALOR2:3",
                        ' and item 1 of that nested group gets "2JALRALOR1:3,2".
                        oShape.GroupItems(nCpt).Tags.Add("Identite", Level & "JALRALOR" & nCpt & ":" & sAscendant)

                        ' Recursion goes only into items that are groups, one level deeper each
                        ' time, so the depth written equals the number of enclosing groups.
                        If oShape.GroupItems(nCpt).Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                            sNewAscendant = sAscendant & "," & nCpt
                            TagTree(oShape.GroupItems(nCpt), sNewAscendant, Level + 1)
                        End If
                    Next
                Catch ex As WindowsApplicationException
                    ' A failure in a deeper call is wrapped once, by the innermost TagTree, and
                    ' passes unchanged through every outer level.
                    Throw
                Catch ex As Exception
                    Dim oEx As WindowsApplicationException
                    oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                    oEx.ErrorNumber = enuExceptionNumber.Tag_TagTree_Error
                    Trace.TraceError("Error : " & oEx.ToString)

                    Throw oEx
                End Try
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function TagTree")
            End Try
        End Sub

        ''' <summary>
        ''' Tag les formes dans tous les masques de la présentation
        ''' </summary>
        Public Function TagDesignSM(ByRef oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                    Optional ByVal nNumMaster As Integer = 0) As Integer

            Dim oShape As Shape = Nothing
            Dim iTagReturn As Integer
            ' Running total across all designs handled, returned as the number of shapes tagged.
            Dim nNoShape As Integer = 0
            Trace.WriteLine("DEBUT function TagDesignSM")
            Trace.Indent()
            Try
                Dim nCptDesign As Integer
                Dim nCptShape As Integer

                Try

                    ' Zero means every design; any other value is a 1-based design index, and only
                    ' that design's slide master is tagged.
                    If nNumMaster = 0 Then
                        For nCptDesign = 1 To oPresentation.Designs.Count
                            For nCptShape = 1 To oPresentation.Designs(nCptDesign).SlideMaster.Shapes.Count
                                nNoShape = nNoShape + 1

                                ' The design index is part of the value, so the same shape
                                ' position on two masters gets different tags. For example, design
                                ' 2, shape 5 gets "JALRALOR2-5".
                                oPresentation.Designs(nCptDesign).SlideMaster.Shapes(nCptShape).Tags.Add("Identite", "JALRALOR" & nCptDesign & "-" & nCptShape)
                            Next
                        Next
                    Else
                        ' Same value format as the loop over all designs, so tagging one master
                        ' alone yields the values a full run would give it.
                        For nCptShape = 1 To oPresentation.Designs(nNumMaster).SlideMaster.Shapes.Count
                            nNoShape = nNoShape + 1
                            oPresentation.Designs(nNumMaster).SlideMaster.Shapes(nCptShape).Tags.Add("Identite", "JALRALOR" & nNumMaster & "-" & nCptShape)
                        Next
                    End If

                    ' For example, two designs with 4 and 3 master shapes give 7 when nNumMaster
                    ' is 0, and 3 when it is 2; a total of this kind is what CheckDesignSM
                    ' compares its own count against through iShapeCount.
                    Return nNoShape
                Catch ex As WindowsApplicationException
                    Throw
                Catch ex As Exception
                    Dim oEx As WindowsApplicationException
                    oEx = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TagDesignSM de la classe : " & Me.GetType.ToString, ex)
                    ' Its own number separates a failure here from one in TagDesignLayoutSM, whose
                    ' message text is worded the same way.
                    oEx.ErrorNumber = enuExceptionNumber.Tag_TagDesignSM_Error
                    Trace.TraceError("Error : " & oEx.ToString)

                    Throw oEx
                End Try
            Finally
                oShape = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function TagDesignSM")
            End Try
        End Function

        ''' <summary>
        ''' Tag les formes dans tous les layouts de la présentation
        ''' </summary>
        Public Sub TagDesignLayoutSM(ByRef oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                            Optional ByVal nNumMaster As Integer = 0)

            Dim oShape As Shape = Nothing
            Trace.WriteLine("DEBUT function TagDesignLayoutSM")
            Trace.Indent()
            Try
                Dim nCptDesign As Integer
                Dim nCptLayout As Integer
                Dim nCpt As Integer

                Try

                    ' As in TagDesignSM, zero selects every design and any other value one 1-based
                    ' design.
                    If nNumMaster = 0 Then
                        For nCptDesign = 1 To oPresentation.Designs.Count
                            For nCptLayout = 1 To oPresentation.Designs(nCptDesign).SlideMaster.CustomLayouts.Count
                                ' Only the first shape of each layout is tagged, with the layout
                                ' position and no design index. So layout 2 of every design gets
                                ' "JALRALOR2". A layout with no shapes makes Shapes(1) fail, which
                                ' stops the call, and the later layouts stay untagged.
                                oPresentation.Designs(nCptDesign).SlideMaster.CustomLayouts(nCptLayout).Shapes(1).Tags.Add("Identite", "JALRALOR" & nCptLayout)
                            Next
                        Next
                    Else
                        For nCpt = 1 To oPresentation.Designs(nNumMaster).SlideMaster.CustomLayouts.Count
                            ' Same value format as the loop above, with nCpt in the role of
                            ' nCptLayout.
                            oPresentation.Designs(nNumMaster).SlideMaster.CustomLayouts(nCpt).Shapes(1).Tags.Add("Identite", "JALRALOR" & nCpt)
                        Next
                    End If
                Catch ex As WindowsApplicationException
                    Throw
                Catch ex As Exception
                    Dim oEx As WindowsApplicationException
                    oEx = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TagDesignLayoutSM de la classe : " & Me.GetType.ToString, ex)
                    oEx.ErrorNumber = enuExceptionNumber.Tag_TagDesignLayoutSM_Error
                    Trace.TraceError("Error : " & oEx.ToString)

                    ' The method returns nothing, so a caller learns of a partial run only through
                    ' this exception.
                    Throw oEx
                End Try
            Finally
                oShape = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function TagDesignLayoutSM")
            End Try
        End Sub

        ''' <summary>
        '''Tag les formes des masque de diapositives
        ''' </summary>
        Public Function TagSlideMasterLayout(ByVal oCustomLayout As CustomLayout) As Integer
            ' Incremented once per tagged shape, so on success it equals
            ' oCustomLayout.Shapes.Count.
            Dim nNbForme As Integer = 0
            Trace.WriteLine("DEBUT function TagSlideMasterLayout")
            Trace.Indent()
            Try
                Dim nCpt As Integer
                Try

                    For nCpt = 1 To oCustomLayout.Shapes.Count
                        ' Shape n of the layout gets "JALRALORn", the value
                        ' CheckPresentationSlideMasterLayout expects at the same position; unlike
                        ' TagDesignLayoutSM, every shape is tagged, not only the first.
                        oCustomLayout.Shapes(nCpt).Tags.Add("Identite", "JALRALOR" & nCpt)
                        nNbForme = nNbForme + 1
                    Next
                    Return nNbForme
                Catch ex As WindowsApplicationException
                    Throw
                Catch ex As Exception
                    Dim oEx As WindowsApplicationException
                    oEx = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TagSlideMasterLayout de la classe : " & Me.GetType.ToString, ex)
                    oEx.ErrorNumber = enuExceptionNumber.Tag_TagSlideMasterLayout_Error
                    Trace.TraceError("Error : " & oEx.ToString)

                    ' Layout shapes tagged before the failure keep their new values; nothing is
                    ' undone.
                    Throw oEx
                End Try
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function TagSlideMasterLayout")
            End Try
        End Function

        ''' <summary>
        '''Tag les formes des masque de documents
        ''' </summary>
        Public Sub TagHandoutMaster(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation)

            Trace.WriteLine("DEBUT function TagHandoutMaster")
            Trace.Indent()
            Try
                Dim nCpt As Integer

                Try
                    ' Handout-master shapes use the same plain "JALRALORn" numbering as slides and
                    ' layout shapes, so the value alone does not tell which collection a shape
                    ' belongs to.
                    For nCpt = 1 To oPresentation.HandoutMaster.Shapes.Count
                        oPresentation.HandoutMaster.Shapes(nCpt).Tags.Add("Identite", "JALRALOR" & nCpt)
                    Next

                Catch ex As WindowsApplicationException
                    Throw
                Catch ex As Exception
                    Dim oEx As WindowsApplicationException
                    oEx = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TagHandoutMaster de la classe : " & Me.GetType.ToString, ex)
                    oEx.ErrorNumber = enuExceptionNumber.Tag_TagHandoutMaster_Error
                    Trace.TraceError("Error : " & oEx.ToString)

                    Throw oEx
                End Try
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function TagHandoutMaster")
            End Try
        End Sub

        ''' <summary>
        ''' retourne le nombre de tag dans la présentation
        ''' </summary>
        Public Function CountTag(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Integer
            ' Starts at 0 and counts slides only; the presentation-level tag is not read.
            Dim nTagCount As Integer
            Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".CountTag")
            Trace.Indent()
            Try
                Dim nCpt As Integer

                Try

                    For nCpt = 1 To oPresentation.Slides.Count
                        Try
                            ' Only the first eight characters are compared, so "JALRALOR12" counts
                            ' whatever slide it sits on and the order of the numbers is not
                            ' checked; a value shorter than eight characters makes Substring throw
                            ' ArgumentOutOfRangeException, and the inner catch skips just that
                            ' slide.
                            If oPresentation.Slides(nCpt).Tags("Identite").Substring(0, 8) = "JALRALOR" Then nTagCount += 1
                        Catch Exc As ArgumentOutOfRangeException
                            'rien
                        End Try
                    Next

                    Trace.TraceInformation("Retour" & nTagCount)
                    ' For example, 5 slides of which two carry no JALRALOR-prefixed value return
                    ' 3.
                    Return nTagCount
                Catch ex As WindowsApplicationException
                    Throw
                Catch ex As Exception
                    Dim oEx As WindowsApplicationException
                    oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction CountTag du point : " & Me.GetType.ToString, ex)
                    oEx.ErrorNumber = enuExceptionNumber.Tag_CountTag_Error
                    Trace.TraceError("Error : " & oEx.ToString)

                    Throw oEx
                End Try
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function " & Me.GetType.ToString & ".CountTag")
            End Try
        End Function

        ''' <summary>
        '''Vérifie que la présentation est configurée pour fonctionner avec le plugin
        ''' </summary>
        Public Function CheckPresentationSlides(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iStartSlidesCount As Integer) As SlideState
            ' Starts with every flag False; each failure path sets one flag plus ConfigurationOk =
            ' False and returns at once.
            Dim oSlideState As SlideState
            Dim nbTag As Integer = 0
            ' Despite its name this counts slides: it starts at the expected total and drops by
            ' one for each slide whose value begins with JALRALOR.
            Dim nShapeCpt As Integer = 0
            Trace.WriteLine("DEBUT function CheckPresentationSlides")
            Trace.Indent()
            Try
                Dim nSlidesCount As Integer
                Dim nCpt As Integer

                Try
                    oSlideState.ConfigurationOk = True

                    ' Read once; the later loops use this snapshot as their bound.
                    nSlidesCount = oPresentation.Slides.Count

                    'vérification diapositive
                    If nSlidesCount > iStartSlidesCount Then
                        ' Checked before any tag is read: more slides now than iStartSlidesCount,
                        ' for example 6 against an expected 5, is reported as TooSlide.
                        oSlideState.TooSlide = True
                        oSlideState.ConfigurationOk = False
                        Return oSlideState
                    End If

                    Try

                        nShapeCpt = iStartSlidesCount
                        For nCpt = 1 To nSlidesCount

                            Try
                                ' Same eight-character prefix test as CountTag; a value too short
                                ' for Substring is skipped by the inner catch and leaves the
                                ' counter unchanged.
                                If oPresentation.Slides(nCpt).Tags("Identite").Substring(0, 8) = "JALRALOR" Then nShapeCpt = nShapeCpt - 1
                            Catch Exc As ArgumentOutOfRangeException
                                'rien
                            End Try
                        Next
                    Catch e As ArgumentOutOfRangeException
                        oSlideState.TooSlide = True
                        oSlideState.ConfigurationOk = False
                        Return oSlideState
                    End Try

                    ' A positive remainder means fewer prefixed slides than expected. For example,
                    ' with iStartSlidesCount 5 and 5 slides of which 4 are prefixed, 5 - 4 = 1
                    ' gives LessSlide; 3 slides all prefixed give 5 - 3 = 2, also LessSlide.
                    If nShapeCpt > 0 Then
                        oSlideState.LessSlide = True
                        oSlideState.ConfigurationOk = False
                        Return oSlideState
                    ElseIf nShapeCpt < 0 Then
                        oSlideState.TooSlide = True
                        oSlideState.ConfigurationOk = False
                        Return oSlideState
                    End If

                    'vérification du tag JALRALOR
                    For nCpt = 1 To nSlidesCount
                        Try
                            ' Slide n must carry exactly "JALRALORn". The first mismatch returns
                            ' UnorderedSlide. Because the counts were checked first, this flag is
                            ' only reported when they agreed.
                            If CheckTag(oPresentation.Slides(nCpt), "JALRALOR" & CStr(nCpt)) = False Then
                                oSlideState.UnorderedSlide = True
                                oSlideState.ConfigurationOk = False
                                Return oSlideState
                            End If
                        Catch e As ArgumentOutOfRangeException
                            'rien
                        End Try

                    Next

                    ' Reached only when the counts agree and each slide holds the value for its
                    ' own position, with ConfigurationOk still True.
                    Return oSlideState
                Catch ex As WindowsApplicationException
                    ' Errors raised inside CheckTag come up already wrapped with
                    ' Tag_CheckTag_Error and keep that number.
                    Throw
                Catch ex As Exception
                    Dim oEx As WindowsApplicationException
                    oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                    oEx.ErrorNumber = enuExceptionNumber.Tag_CheckPresentationSlides_Error
                    Trace.TraceError("Error : " & oEx.ToString)

                    Throw oEx
                End Try
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CheckPresentationSlides")
            End Try
        End Function

        ''' <summary>
        ''' Vérifie que la présentation est configurée pour fonctionner avec le plugin
        ''' </summary>
        Public Function CheckDesignSM(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iShapeCount As Integer, Optional ByVal nNumMaster As Integer = 0) As SlideMasterState
            ' Flags start False and ValidSlide at 0; SlideMasterOk is set True below and is only
            ' ever cleared afterwards.
            Dim oSlideMasterState As SlideMasterState
            Dim nbTag As Integer = 0
            Trace.WriteLine("DEBUT function CheckDesignSM")
            Trace.Indent()
            Try
                Dim nCptDesign As Integer
                Dim nCptShape As Integer

                Try
                    ' nbTag counts shapes carrying any tag that contains JALRALOR, and ValidSlide
                    ' counts those holding exactly the expected value. Comparing the two is how
                    ' misplaced shapes are found.
                    oSlideMasterState.SlideMasterOk = True

                    'vérification TAG
                    If nNumMaster = 0 Then
                        ' With nNumMaster 0 every design feeds the same two totals, so a problem
                        ' on one master fails the whole result without telling which master.
                        For nCptDesign = 1 To oPresentation.Designs.Count
                            For nCptShape = 1 To oPresentation.Designs(nCptDesign).SlideMaster.Shapes.Count
                                Try
                                    ' IndexOf matches JALRALOR anywhere in the value, so
                                    ' "1JALRALOR2:3"-style group tags are counted too.
                                    If CStr(oPresentation.Designs(nCptDesign).SlideMaster.Shapes(nCptShape).Tags("Identite")).IndexOf("JALRALOR") <> -1 Then nbTag = nbTag + 1
                                Catch Exc As ArgumentOutOfRangeException
                                    'rien
                                End Try

                                ' The expected value is the one TagDesignSM writes, for example
                                ' "JALRALOR2-5".
                                If CheckTag(oPresentation.Designs(nCptDesign).SlideMaster.Shapes(nCptShape), "JALRALOR" & nCptDesign & "-" & nCptShape) Then oSlideMasterState.ValidSlide = oSlideMasterState.ValidSlide + 1
                            Next
                        Next
                    Else
                        ' A single 1-based design is checked against the "JALRALOR" & nNumMaster &
                        ' "-" & n form that TagDesignSM writes for it.
                        For nCptShape = 1 To oPresentation.Designs(nNumMaster).SlideMaster.Shapes.Count
                            Try
                                If CStr(oPresentation.Designs(nNumMaster).SlideMaster.Shapes(nCptShape).Tags("Identite")).IndexOf("JALRALOR") <> -1 Then nbTag = nbTag + 1
                            Catch Exc As ArgumentOutOfRangeException
                                'rien
                            End Try

                            If CheckTag(oPresentation.Designs(nNumMaster).SlideMaster.Shapes(nCptShape), "JALRALOR" & nNumMaster & "-" & nCptShape) Then oSlideMasterState.ValidSlide = oSlideMasterState.ValidSlide + 1
                        Next
                    End If
                    ' More shapes containing JALRALOR than shapes holding their exact expected
                    ' value means some tagged shape now sits at another position or design. For
                    ' example, swapping shapes 2 and 3 of a 6-shape master gives nbTag 6 and
                    ' ValidSlide 4, so UnorderedShape is set.
                    If oSlideMasterState.ValidSlide < nbTag Then
                        oSlideMasterState.UnorderedShape = True
                        oSlideMasterState.SlideMasterOk = False
                    End If
                    ' A shortfall against iShapeCount only clears SlideMasterOk. For example,
                    ' deleting the last of 6 tagged shapes gives nbTag 5, ValidSlide 5 and
                    ' iShapeCount 6: not ok, yet UnorderedShape stays False.
                    If nbTag < iShapeCount Then oSlideMasterState.SlideMasterOk = False

                    Return oSlideMasterState
                Catch ex As WindowsApplicationException
                    Throw
                Catch ex As Exception
                    Dim oEx As WindowsApplicationException
                    oEx = New WindowsApplicationException("Une erreur est survenue durant la phase la fonction CheckDesignSM de la classe : " & Me.GetType.ToString, ex)
                    oEx.ErrorNumber = enuExceptionNumber.Tag_CheckDesignSM_Error
                    Trace.TraceError("Error : " & oEx.ToString)

                    Throw oEx
                End Try
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CheckDesignSM")
            End Try
        End Function

        ''' <summary>
        ''' Vérifie que la présentation est configurée pour fonctionner avec le plugin
        ''' </summary>
        Public Function CheckDesignLayoutSM(ByRef oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByVal nNumMaster As Integer = 0) As SlideMasterState
            Dim oSlideMasterState As SlideMasterState
            Dim nbTag As Integer = 0
            ' Running total of layouts over the designs checked so far, matched against the
            ' running nbTag.
            Dim nbLayout As Integer = 0
            Trace.WriteLine("DEBUT function CheckDesignLayoutSM")
            Trace.Indent()
            Try
                Dim nCptDesign As Integer
                Dim nCptLayout As Integer

                Try
                    oSlideMasterState.SlideMasterOk = True

                    'vérification TAG
                    If nNumMaster = 0 Then
                        ' Only the first shape of each layout is read, the single shape
                        ' TagDesignLayoutSM tags.
                        For nCptDesign = 1 To oPresentation.Designs.Count
                            For nCptLayout = 1 To oPresentation.Designs(nCptDesign).SlideMaster.CustomLayouts.Count

                                Try
                                    If CStr(oPresentation.Designs(nCptDesign).SlideMaster.CustomLayouts(nCptLayout).Shapes(1).Tags("Identite")).IndexOf("JALRALOR") <> -1 Then nbTag = nbTag + 1
                                Catch Exc As ArgumentOutOfRangeException
                                    'rien
                                End Try

                                ' The expected value has no design index, so "JALRALORn" is the
                                ' same for layout n in every design.
                                If CheckTag(oPresentation.Designs(nCptDesign).SlideMaster.CustomLayouts(nCptLayout).Shapes(1), "JALRALOR" & nCptLayout) Then oSlideMasterState.ValidSlide = oSlideMasterState.ValidSlide + 1
                            Next nCptLayout

                            ' nbTag counts the tags of every design checked so far, so it is
                            ' compared with all their layouts.
                            nbLayout = nbLayout + oPresentation.Designs(nCptDesign).SlideMaster.CustomLayouts.Count
                            ' For example, designs with 3 and 2 layouts where one layout of the
                            ' first has lost its tag: after design 1, nbTag 2 < nbLayout 3 clears
                            ' SlideMasterOk, and after design 2 the totals are 4 and 5, so the
                            ' flag stays cleared.
                            If nbTag < nbLayout Then
                                Trace.TraceInformation("Retour SlideMasterOk : " & False)
                                oSlideMasterState.SlideMasterOk = False
                            End If

                        Next nCptDesign
                    Else
                        ' One design only; its layouts are compared with its own layout count, not
                        ' with a running total.
                        For nCptLayout = 1 To oPresentation.Designs(nNumMaster).SlideMaster.CustomLayouts.Count

                            Try
                                If CStr(oPresentation.Designs(nNumMaster).SlideMaster.CustomLayouts(nCptLayout).Shapes(1).Tags("Identite")).IndexOf("JALRALOR") <> -1 Then nbTag = nbTag + 1
                            Catch Exc As ArgumentOutOfRangeException
                                'rien
                            End Try

                            If CheckTag(oPresentation.Designs(nNumMaster).SlideMaster.CustomLayouts(nCptLayout).Shapes(1), "JALRALOR" & nCptLayout) Then oSlideMasterState.ValidSlide = oSlideMasterState.ValidSlide + 1

                        Next nCptLayout

                        If nbTag < oPresentation.Designs(nNumMaster).SlideMaster.CustomLayouts.Count Then
                            Trace.TraceInformation("Retour SlideMasterOk : " & False)
                            oSlideMasterState.SlideMasterOk = False
                        End If
                    End If

                    ' For example, when layouts 1 and 2 of a two-layout design are swapped, their
                    ' first shapes keep "JALRALOR1" and "JALRALOR2" at the wrong positions, so
                    ' nbTag 2 exceeds ValidSlide 0 and UnorderedShape is set.
                    If oSlideMasterState.ValidSlide < nbTag Then
                        oSlideMasterState.UnorderedShape = True
                        oSlideMasterState.SlideMasterOk = False
                        Trace.TraceInformation("Retour SlideMasterOk : " & False)
                    End If

                    Trace.TraceInformation("Retour SlideMasterOk : True")
                    Return oSlideMasterState
                Catch ex As WindowsApplicationException
                    Throw
                Catch ex As Exception
                    Dim oEx As WindowsApplicationException
                    oEx = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CheckDesignLayoutSM de la classe : " & Me.GetType.ToString, ex)
                    oEx.ErrorNumber = enuExceptionNumber.Tag_CheckDesignLayoutSM_Error
                    Trace.TraceError("Error : " & oEx.ToString)

                    Throw oEx
                End Try
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CheckDesignLayoutSM")
            End Try
        End Function

        ''' <summary>
        ''' Vérifie que le masque de diapositives est conforme
        ''' </summary>
        Public Function CheckPresentationSlideMasterLayout(ByVal oCustomLayout As CustomLayout) As Boolean
            ' Counts exact matches only; there is no separate contains-count as in CheckDesignSM,
            ' so a misplaced shape and an untagged one lower it alike.
            Dim nbTag As Integer = 0
            Trace.WriteLine("DEBUT function CheckPresentationSlideMasterLayout")
            Trace.Indent()
            Try
                Dim nCpt As Integer
                Try

                    'vérification TAG
                    For nCpt = 1 To oCustomLayout.Shapes.Count
                        ' Shape n must carry exactly "JALRALORn", as TagSlideMasterLayout writes
                        ' it.
                        If CheckTag(oCustomLayout.Shapes(nCpt), "JALRALOR" & nCpt) Then nbTag = nbTag + 1
                    Next

                    ' Any shape short of its value fails the layout. For example, an untagged
                    ' shape inserted at position 2 of a 4-shape layout moves JALRALOR2 to
                    ' JALRALOR4 to positions 3 to 5, so only shape 1 matches and 1 < 5 returns
                    ' False; a layout with no shapes gives 0 < 0 and returns True.
                    If nbTag < oCustomLayout.Shapes.Count Then
                        Trace.TraceInformation("Retour : " & False)
                        Return False
                    End If

                    Trace.TraceInformation("Retour : " & True)
                    Return True
                Catch ex As WindowsApplicationException
                    Throw
                Catch ex As Exception
                    Dim oEx As WindowsApplicationException
                    oEx = New WindowsApplicationException("Une erreur est survenue durant la phase la fonction CheckPresentationSlideMasterLayout de la classe : " & Me.GetType.ToString, ex)
                    oEx.ErrorNumber = enuExceptionNumber.Tag_CheckPresentationSlideMasterLayout_Error
                    Trace.TraceError("Error : " & oEx.ToString)

                    Throw oEx
                End Try
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CheckPresentationSlideMasterLayout")
            End Try
        End Function

        ''' <summary>
        ''' recherche la forme dans la présentation et retourne l'index de la forme
        ''' </summary>
        Public Function CheckPresentationShape(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                               ByVal iNumSlide As Integer, _
                                               ByVal sFrameName As String, _
                                               ByVal bGroup As Boolean) As ShapeState
            ' Number of top-level shapes on the slide; the loop counter ending above it is how a
            ' missed search is detected.
            Dim nShapeMax As Integer
            Dim nCptShape As Integer
            ' Holds the current top-level group while its items are searched; cleared in the
            ' Finally.
            Dim oShape As Shape = Nothing
            Dim oShapeState As ShapeState
            ' Result of searching one group item, copied into oShapeState only on a match.
            Dim oShapeFound As ShapeState
            Trace.WriteLine("DEBUT function CheckPresentationShape")
            Trace.Indent()
            Try
                Dim nCptItemShape As Integer

                Try
                    nShapeMax = oPresentation.Slides(iNumSlide).Shapes.Count

                    For nCptShape = 1 To nShapeMax

                        ' A top-level shape holding exactly sFrameName ends the search with
                        ' nCptShape at its index.
                        If CheckTag(oPresentation.Slides(iNumSlide).Shapes(nCptShape), sFrameName) Then
                            Exit For
                        ElseIf bGroup Then 'rechercher dans le groupe
                            ' Only groups are searched; their items are handed to FindShape at
                            ' depth 1, and FindShape descends into nested groups.
                            If oPresentation.Slides(iNumSlide).Shapes(nCptShape).Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                                oShape = oPresentation.Slides(iNumSlide).Shapes(nCptShape)
                                For nCptItemShape = 1 To oShape.GroupItems.Count
                                    oShapeFound = FindShape(oShape.GroupItems(nCptItemShape), sFrameName, 1)
                                    ' The first matching item wins and its depth is kept.
                                    If oShapeFound.ShapeFound Then
                                        oShapeState.ShapeFound = True
                                        oShapeState.ShapeLevel = oShapeFound.ShapeLevel
                                        Exit For
                                    End If
                                Next
                            End If

                            ' Leaves the outer loop as well, so nCptShape stays at the index of
                            ' the group that held the match.
                            If oShapeState.ShapeFound Then
                                Exit For
                            End If
                        End If
                    Next

                    ' A For loop that runs to completion leaves its counter one past the end
                    ' value, so nCptShape = nShapeMax + 1 means no match. For example, 4 shapes
                    ' with no match leave 5 > 4 and give LessShape, a match on shape 3 leaves 3
                    ' and gives ShapeIndex 3, and an empty slide leaves 1 > 0, also LessShape.
                    If nShapeMax < nCptShape Then
                        oShapeState.LessShape = True
                        oShapeState.ShapeLevel = 0
                    Else
                        oShapeState.ShapeFound = True
                        oShapeState.ShapeIndex = nCptShape
                    End If

                    Return oShapeState
                Catch ex As WindowsApplicationException
                    Throw
                Catch ex As Exception
                    Dim oEx As WindowsApplicationException
                    oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                    oEx.ErrorNumber = enuExceptionNumber.Tag_CheckPresentationShape_Error
                    Trace.TraceError("Error : " & oEx.ToString)

                    Throw oEx
                End Try
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CheckPresentationShape")
                oShape = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Vérifie que la tag avec la version slide est valide
        ''' </summary>
        Public Function CheckTag(ByVal oSlide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal sTagSlide As String) As Boolean
            ' The Slide overload; a Shape argument selects the overload below, which writes no
            ' trace lines.
            Trace.WriteLine("DEBUT function CheckTag")
            Trace.Indent()
            Try
                ' The value must equal sTagSlide as a whole, so a slide holding "JALRALOR12" does
                ' not match "JALRALOR1".
                If oSlide.Tags("Identite") = sTagSlide Then
                    Return True
                End If
                Return False

            Catch e As ArgumentOutOfRangeException
                ' An ArgumentOutOfRangeException while reading the tag counts as a mismatch
                ' instead of an error.
                Return False
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim oEx As WindowsApplicationException
                oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction CheckTag de la classe : " & Me.GetType.ToString, ex)
                oEx.ErrorNumber = enuExceptionNumber.Tag_CheckTag_Error
                Trace.TraceError("Error : " & oEx.ToString)

                Throw oEx
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CheckTag")
            End Try
        End Function

        ''' <summary>
        ''' Vérifie que la tag avec la version shape existe
        ''' </summary>
        Public Function CheckTag(ByVal oShape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sTagShape As String) As Boolean
            ' Same comparison as the Slide overload without trace output, so the per-shape calls
            ' in the checking loops add no trace lines.
            Try
                If oShape.Tags("Identite") = sTagShape Then
                    Return True
                End If
                Return False
            Catch e As ArgumentOutOfRangeException
                Return False
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim oEx As WindowsApplicationException
                oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction CheckTag de la classe : " & Me.GetType.ToString, ex)
                ' Shares Tag_CheckTag_Error with the Slide overload, so the number alone does not
                ' tell which overload failed.
                oEx.ErrorNumber = enuExceptionNumber.Tag_CheckTag_Error
                Trace.TraceError("Error : " & oEx.ToString)

                Throw oEx
            End Try
        End Function

        ''' <summary>
        ''' fonction récursive de recherche des éléments nommés
        ''' </summary>
        Private Function FindShape(ByVal oShape As Shape, ByVal sName As String, ByVal iLevel As Integer) As ShapeState
            ' Local and default-initialised, so each call starts with no match, level 0 and zero
            ' counts.
            Dim oShapeState As ShapeState
            Dim nCptItemShape As Integer

            Trace.WriteLine("DEBUT function FindShape")
            Trace.Indent()
            Try

                Try

                    ' A shape holding exactly sName matches at the depth it was called with, and
                    ' its children are not searched.
                    If CheckTag(oShape, sName) Then
                        oShapeState.ShapeFound = True
                        oShapeState.ShapeLevel = iLevel
                        Return oShapeState
                    Else
                        ' These two literal names make the call test the shape's type as well; the
                        ' tag comparison above has already run and failed.
                        If sName = "msoFreeform" Then
                            If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoFreeform Then
                                oShapeState.ShapeFreeFormCount = oShapeState.ShapeFreeFormCount + 1
                            End If
                        End If
                        If sName = "msoShapeHorizontalScroll" Then
                            ' And does not short-circuit, so AutoShapeType is read for each shape
                            ' examined while this name is searched, whatever its Type.
                            If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoAutoShape And oShape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeHorizontalScroll Then
                                oShapeState.ShapeHorizontalScrollCount = oShapeState.ShapeHorizontalScrollCount + 1
                            End If
                        End If
                        ' Groups are searched item by item, one level deeper; the first matching
                        ' item stops the loop.
                        If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                            For nCptItemShape = 1 To oShape.GroupItems.Count
                                Dim oShapeTemp As ShapeState = FindShape(oShape.GroupItems(nCptItemShape), sName, iLevel + 1)
                                ' ShapeFound is overwritten by each item's result, so after the
                                ' loop it is True only when the loop stopped on a match.
                                oShapeState.ShapeFound = oShapeTemp.ShapeFound
                                If oShapeState.ShapeFound Then
                                    'retourner le niveau du shape
                                    oShapeState.ShapeLevel = iLevel + 1
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    Return oShapeState
                Catch Exc As ArgumentOutOfRangeException
                    ' An ArgumentOutOfRangeException anywhere in this call is reported as not
                    ' found instead of an error.
                    oShapeState.ShapeFound = False
                    Return oShapeState
                Catch ex As WindowsApplicationException
                    Throw
                Catch ex As Exception
                    Dim oEx As WindowsApplicationException
                    oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                    oEx.ErrorNumber = enuExceptionNumber.Tag_FindShape_Error
                    Trace.TraceError("Error : " & oEx.ToString)

                    Throw oEx
                End Try
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function FindShape")
            End Try
        End Function

        ''' <summary>
        ''' retourne le nombre de formes de la diapositive portant le tag demandé
        ''' </summary>
        Public Function CountTagShape(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                      ByVal iNumSlide As Integer, ByVal sName As String, _
                                      Optional ByRef oShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing) As Integer
            Dim nTagCount As Integer = 0
            Trace.WriteLine("DEBUT function CountTagShape")
            Trace.Indent()
            Try
                Dim nCptShape As Integer
                Try
                    ' Only top-level shapes are examined; items inside groups are not.
                    For nCptShape = 1 To oPresentation.Slides(iNumSlide).Shapes.Count

                        If CheckTag(oPresentation.Slides(iNumSlide).Shapes(nCptShape), sName) Then
                            nTagCount += 1
                            ' Each match overwrites oShape, so it ends as the last matching shape,
                            ' and with no match the caller's reference is left as passed. For
                            ' example, matches at shapes 2, 5 and 7 return 3 with oShape set to
                            ' shape 7.
                            oShape = oPresentation.Slides(iNumSlide).Shapes(nCptShape)
                        End If

                    Next

                    Return nTagCount
                Catch ex As WindowsApplicationException
                    Throw
                Catch ex As Exception
                    Dim oEx As WindowsApplicationException
                    oEx = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountTagShape de la class " & Me.GetType.ToString, ex)
                    oEx.ErrorNumber = enuExceptionNumber.Tag_CountTagShape_Error
                    Trace.TraceError("Error : " & oEx.ToString)

                    Throw oEx
                End Try
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CountTagShape")
            End Try
        End Function

        ''' <summary>
        ''' retourne le nombre de tag dans les custom layouts du masque
        ''' </summary>
        Public Function CountTaginCustomLayout(ByVal oMaster As Microsoft.Office.Interop.PowerPoint.Design, _
                                               Optional ByRef bNewCustomLayout As Boolean = False) As Integer
            Dim nTagCount As Integer = 0
            Trace.WriteLine("DEBUT function CountTaginCustomLayout")
            Trace.Indent()
            Try
                Dim nCpt As Integer
                Try
                    ' Only the first shape of each layout is read, the one TagDesignLayoutSM tags.
                    For nCpt = 1 To oMaster.SlideMaster.CustomLayouts.Count
                        Try
                            ' Prefix test on the first eight characters, as in CountTag, so the
                            ' layout number in the value is not compared.
                            If CType(oMaster.SlideMaster.CustomLayouts(nCpt).Shapes(1).Tags("Identite"), String).Substring(0, 8) = "JALRALOR" Then nTagCount += 1
                        Catch Exc As ArgumentOutOfRangeException
                            ' A value too short for Substring(0, 8) marks a layout as new; the
                            ' flag is only ever set True here, so a True passed in comes back True
                            ' whatever the layouts hold.
                            bNewCustomLayout = True
                        End Try
                    Next

                    Trace.TraceInformation("Retour " & nTagCount)
                    ' For example, 4 layouts of which one has a too-short value on its first shape
                    ' return 3 with bNewCustomLayout True.
                    Return nTagCount
                Catch ex As WindowsApplicationException
                    Throw
                Catch ex As Exception
                    Dim oEx As WindowsApplicationException
                    oEx = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountTaginCustomLayout de la class " & Me.GetType.ToString, ex)
                    oEx.ErrorNumber = enuExceptionNumber.Tag_CountTaginCustomLayout_Error
                    Trace.TraceError("Error : " & oEx.ToString)

                    Throw oEx
                End Try
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CountTaginCustomLayout")
            End Try
        End Function

#Region "Gestion des erreurs"
        ''' <summary>
        ''' Each method of the class has its own member, set on the WindowsApplicationException it
        ''' throws so a caller can tell which method failed; the two CheckTag overloads share one.
        ''' The enum is Friend, so code outside this assembly cannot name its members.
        ''' </summary>
        Friend Enum enuExceptionNumber

            Tag_TagShape_Error = 2031359
            Tag_TagTree_Error = 2031360
            Tag_CountTag_Error = 2031361
            Tag_CheckPresentationSlides_Error = 2031362
            Tag_CheckPresentationShape_Error = 2031364
            Tag_FindShape_Error = 2031365

            ''' <summary>
            ''' Members of this second group follow on from one another; a new member needs a value
            ''' no other member uses, since the number is all that separates one method's failure
            ''' from another's.
            ''' </summary>
            Tag_TagPresentationSlides_Error = 2031785
            Tag_TagDesignSM_Error = 2031786
            Tag_TagDesignLayoutSM_Error = 2031787
            Tag_TagSlideMasterLayout_Error = 2031788
            Tag_TagHandoutMaster_Error = 2031789
            Tag_CheckDesignSM_Error = 2031790
            Tag_CheckPresentationSlideMasterLayout_Error = 2031791
            Tag_CountTagShape_Error = 2031792
            Tag_CheckTag_Error = 2031793
            Tag_CountTaginCustomLayout_Error = 2031845
            Tag_CheckDesignLayoutSM_Error = 2031854

        End Enum


#End Region

    End Class
End Namespace
