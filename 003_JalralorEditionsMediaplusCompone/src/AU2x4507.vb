' Grades one PowerPoint exercise through the plugin manager's phases: PreInit, Init and
' InitComplete prepare the application and a working copy, PreTest and Test check and score the
' result, and TestComplete restores settings and closes files. User parameters saved in PreInit
' feed Init and are restored in TestComplete, and the shape count tagged in InitComplete is
' carried in a field to PreTest, so the phases must run on the same instance in that order. Test
' scores 0 or 100 depending on whether the second design's master background is a picture or
' texture fill, carries the transparency marker read from an XML copy of the deck, and is not
' tiled. Most failures inside a phase's Try are wrapped in a WindowsApplicationException with that
' phase's error number, while WindowsApplicationExceptions pass through unchanged.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports P2K7 = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Overrides every lifecycle hook of the base manager; on success each phase ends by returning the
''' base class's result for that phase, so the base still decides the final ready state.
''' </summary>
Friend Class AU2x4507
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumerations"

    ''' <summary>
    ''' One error number per phase, set on the wrapping exception so a caller can tell which phase
    ''' failed; the XML helper's wrapper sets none.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4507_PreInit_Error = 2031870
        AU2x4507_Init_Error = 2031871
        AU2x4507_InitComplete_Error = 2031872
        AU2x4507_PreTest_Error = 2031873
        AU2x4507_Test_Error = 2031874
        AU2x4507_TestComplete_Error = 2031875
    End Enum

#End Region

#Region " Properties "

    Public Overloads Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with a typed view of the shared pioPaths field; the CType conversion
    ''' throws if pioPaths holds some other type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get

        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Attributes"

    ''' <summary>
    ''' Filled in PreInit and handed on to Init's save and final tasks and to both restore calls in
    ''' TestComplete, so TestComplete depends on PreInit having run first.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Written by InitComplete from the design tagging and read by PreTest as the count that
    ''' TagShapesDesignsOk expects; it stays 0 if InitComplete found no open presentation.
    ''' </summary>
    Dim iShapecount As Integer

#End Region

#Region "Protected Methods"

#Region "Manager"

    ''' <summary>
    ''' Runs its gates in a fixed order, and the first non-Ok state is returned at once, skipping
    ''' the folder cleanup and parameter saving that follow it.
    ''' </summary>
    Public Overloads Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim udtReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Checked before anything touches the disk, so a missing application leaves the
            ' template folder untouched.
            udtReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If (udtReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return udtReadyState
            End If

            ' Clears the template folder before the dialog check, so it is emptied even when that
            ' check then fails.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

            udtReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If (udtReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return udtReadyState
            End If

            ' Runs only once both gates have returned Ok.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Saves the application settings last, once the gates are passed, so TestComplete has
            ' values to restore later.
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch exWindowsApplication As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the PreInit error number and
            ' logged before it is thrown; the original becomes the inner exception.
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oExcept.ErrorNumber = enuExceptionNumber.AU2x4507_PreInit_Error

            Trace.TraceError("Error : " & oExcept.ToString)

            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw oExcept
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' On success the base class's PreInit result is returned, not a local Ok.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies two source files into the working folder, opens the first copy in PowerPoint, then
    ''' records presentation settings; no ready-state gates here, so any failure surfaces as an
    ''' exception.
    ''' </summary>
    Public Overloads Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim objFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos


        Dim objFolderInfosCourse As Client.Plugin.Base.Component.FolderInfos
        Dim oPres As P2K7.Presentation = Nothing

        Try
            objFolderInfos = New Client.Plugin.Base.Component.FolderInfos

            ' The source is the exercise's source folder and the destination is the working folder
            ' returned by the indexed Paths(Resources) call, the same folder PreTest and
            ' TestComplete use.
            objFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Me.Paths(Resources)

            ' Both copies are queued in one FolderInfos and copied by a single FileCopy call; file
            ' 1 becomes the working presentation and file 2 is only copied.
            objFileInfos = New Client.Plugin.Base.Component.FileInfos( _
                                                Resources.GetStringValue("File_SourceName_1"), _
                                                      Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)

            objFileInfos = New Client.Plugin.Base.Component.FileInfos( _
                                Resources.GetStringValue("File_SourceName_2"), _
                                      Resources.GetStringValue("File_DestinationName_2"))
            objFolderInfos.FileInfosList.Add(objFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copied file 1 by its full path, with ReadOnly and Untitled set to false
            ' and WithWindow set to true, so the user edits the real file in a visible window.
            oPres = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), _
                                              Microsoft.Office.Core.MsoTriState.msoFalse, _
                                              Microsoft.Office.Core.MsoTriState.msoFalse, _
                                              Microsoft.Office.Core.MsoTriState.msoTrue)


            ' Maximizes the active window only when Open returned a presentation.
            If (oPres IsNot Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = P2K7.PpWindowState.ppWindowMaximized
            End If

            ' Saves the presentation settings after the deck is open; TestComplete restores them
            ' before closing the working file.
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch exWindowsApplication As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oExcept.ErrorNumber = enuExceptionNumber.AU2x4507_Init_Error

            Trace.TraceError("Error : " & oExcept.ToString)

            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw oExcept

        Finally
            ' Releasing the locals only drops references; the opened presentation stays open for
            ' the user.
            objFolderInfos = Nothing
            objFileInfos = Nothing
            objFolderInfosCourse = Nothing
            oPres = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Tags the master designs of the open deck and saves it, recording how many shapes were tagged
    ''' for PreTest to verify.
    ''' </summary>
    Public Overloads Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oTag As New Tools.Tag
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try


            Try

                ' With no presentation open the whole block is skipped, so nothing is tagged or
                ' saved and iShapecount keeps its previous value.
                If (My.Component.ApplicationManager.Application.Presentations.Count() > 0) Then

                    My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                    ' Switches to Slide Master view through the ribbon command before tagging the
                    ' masters and layouts of the active presentation.
                    My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewSlideMasterView")
                    ' The tagging call returns a count that is kept in the field; the same
                    ' argument 0 is passed to both tagging calls.
                    Me.iShapecount = oTag.TagDesignSM(My.Component.ApplicationManager.Application.ActivePresentation, 0)
                    oTag.TagDesignLayoutSM(My.Component.ApplicationManager.Application.ActivePresentation, 0)

                    ' Saves through the ribbon FileSave command so the tags are written to the
                    ' working copy before the user starts.
                    My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
                End If

            Catch exWindowsApplication As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

                Throw

            Catch ex As Exception
                Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                oExcept.ErrorNumber = enuExceptionNumber.AU2x4507_InitComplete_Error

                Trace.TraceError("Error : " & oExcept.ToString)

                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

                Throw oExcept
            End Try
        Finally
            ' The outer Try exists only so this Finally runs whether or not the inner handlers
            ' throw.
            oTag = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "ICheck"

    ''' <summary>
    ''' Chains eight gates in order; the first state that is not Ok is returned unchanged, so later
    ''' checks run only on a deck that passed the earlier ones.
    ''' </summary>
    Public Overloads Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As P2K7.Presentation = Nothing

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim udtReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' The common checks run first, before the application is activated or any presentation
            ' is looked up.
            udtReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (udtReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return udtReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ' Looks up the working copy by the same path Init opened: the working folder combined
            ' with File_DestinationName_1. The oPresentation variable is then passed to every
            ' later check.
            udtReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, Path.GetFullPath(Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If (udtReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return udtReadyState
            End If

            udtReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If (udtReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return udtReadyState
            End If

            udtReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If (udtReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return udtReadyState
            End If

            ' The fixed values 5 and 2 passed to the slide and design checks are part of the
            ' exercise's expected state.
            udtReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            If (udtReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return udtReadyState
            End If

            'Vérifier le nombre de design
            udtReadyState = My.Component.PreTest.NumberDesignsOk(Resources, oPresentation, 2)
            If (udtReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            'Vérifier si le nombre de Tag sont présent dans le Design
            udtReadyState = My.Component.PreTest.TagShapesDesignsOk(Resources, oPresentation, Me.iShapecount)
            If (udtReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            'Vérifier si le Tag sur le Layout du Design
            udtReadyState = My.Component.PreTest.TagDesignsLayoutSMOk(Resources, oPresentation)
            If (udtReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If
        Catch exWindowsApplication As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oExcept.ErrorNumber = enuExceptionNumber.AU2x4507_PreTest_Error

            Trace.TraceError("Error : " & oExcept.ToString)

            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw oExcept

        Finally
            oPresentation = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' A failed grading check is not an error: each check that fails sets Score 0 and a message
    ''' key, then returns Ok, so the caller reads the outcome from result alone.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As P2K7.Presentation = Nothing

        Dim oTest As New Tools.Common
        Dim bTransparency As Boolean = False
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result replaces whatever the caller passed in by reference before any check
        ' runs.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        ' Read outside the Try, so an exception here escapes without being wrapped as a Test
        ' error.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        ' The checks run in order and the first failure decides the message. For example, a
        ' picture fill without the transparency marker stops at Html_Response_B, and a textured
        ' fill with the marker but tiling on stops at Html_Response_C.
        Try
            'Vérifier que le background du design 2 est une image ou une texture
            If (oPresentation.Designs(2).SlideMaster.Background.Fill.Type = Microsoft.Office.Core.MsoFillType.msoFillPicture) = False And _
                 (oPresentation.Designs(2).SlideMaster.Background.Fill.Type = Microsoft.Office.Core.MsoFillType.msoFillTextured) = False Then
                'Sinon on ne poursuit pas le test
                result.Score = 0
                ' Reached when the second design's master background is neither a picture nor a
                ' texture fill; COM collections are 1-based, so Designs(2) is the second design,
                ' and a deck without one raises an error that gets wrapped.
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifier que le background a la propriété transparent dans le XML
            bTransparency = TransparencyPictureXML(oPresentation)
            ' The XML check runs only after the fill type passes, because it saves a copy of the
            ' whole deck to disk.
            If bTransparency = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifier que le background n'est pas répété
            If CType(oPresentation.Designs(2).SlideMaster.Background.Fill.TextureTile, Microsoft.Office.Core.MsoTriState) = Microsoft.Office.Core.MsoTriState.msoTrue Then
                ' TextureTile is cast to MsoTriState, and only msoTrue counts as tiled; any other
                ' value passes this check.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Si toutes les conditions sont réunies l'utilisateur a correctement fait l'exercice
            result.Score = 100
            ' Score 100 is set only when all three checks have passed.
            result.Message = Resources.HtmlWellDone

        Catch exWindowsApplication As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch ex As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oExcept.ErrorNumber = enuExceptionNumber.AU2x4507_Test_Error

            Trace.TraceError("Error : " & oExcept.ToString)

            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw oExcept
        Finally
            oPresentation = Nothing
            oTest = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores settings and closes files in a fixed order, stopping at the first non-Ok state;
    ''' QuitAppForHiddenPresentation runs only when every step before it returned Ok.
    ''' </summary>
    Public Overloads Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim udtReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' If this returns None, the working and template folders are closed before that state
            ' is returned; any other non-Ok state returns at once.
            udtReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (udtReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Only a None state closes every file in the working and template folders before
                ' returning; other non-Ok states return with the files left open.
                If (udtReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim udtOperationReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

                    udtOperationReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
                    If (udtOperationReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return udtOperationReadyState
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return udtReadyState
            End If

            ' Presentation settings are restored while the working file is still open, before
            ' CloseWorkingFile closes file 1.
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' This result is checked, while the two calls above return nothing that is looked at.
            udtReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (udtReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return udtReadyState
            End If

            ' Application settings are restored only after the other files have closed, mirroring
            ' PreInit, which saved them before Init saved the presentation settings.
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' A final sweep closes anything still open in the working and template folders.
            udtReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
            If (udtReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return udtReadyState
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch exWindowsApplication As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oExcept.ErrorNumber = enuExceptionNumber.AU2x4507_TestComplete_Error

            Trace.TraceError("Error : " & oExcept.ToString)

            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw oExcept
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Saves the presentation as a single XML package, finds the background properties of the
    ''' slideMaster2 part, and returns True if a blip fill in them has an alphaModFix whose amt
    ''' attribute is exactly 20000. It returns False when the part, the bgPr node or the marker is
    ''' absent.
    ''' </summary>
    Private Function TransparencyPictureXML(ByVal oPresentation As P2K7.Presentation) As Boolean
        Dim xdDocument As New XmlDocument
        Dim xmlNamespace As XmlNamespaceManager = Nothing
        Dim xNavigator As XPathNavigator = Nothing
        Dim xIterator As XPathNodeIterator = Nothing
        Dim xIterator2 As XPathNodeIterator = Nothing

        ' Written into the working folder, the same folder that TestComplete's final sweep closes
        ' files in.
        Dim strPathXML As String = Me.Paths(Resources) & "\PowerPoint.xml"
        Dim bTransparency As Boolean = False

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "TransparencyPictureXML")

        Try
            ' SaveCopyAs writes a copy and leaves the open presentation and its file name as they
            ' were.
            oPresentation.SaveCopyAs(strPathXML, P2K7.PpSaveAsFileType.ppSaveAsXMLPresentation, Microsoft.Office.Core.MsoTriState.msoTriStateMixed)

            ' With no resolver, loading does not fetch any external resource the file might
            ' reference.
            xdDocument.XmlResolver = Nothing
            xdDocument.Load(strPathXML)

            'Build namespace resolver for the document
            xmlNamespace = New XmlNamespaceManager(xdDocument.NameTable)
            ' Binds pkg to whatever namespace the root element uses, so the XPath below matches
            ' without hard-coding that URI.
            xmlNamespace.AddNamespace("pkg", xdDocument.DocumentElement.NamespaceURI)

            'Create the Xpath Navigator
            xNavigator = xdDocument.CreateNavigator

            'Select Content of SlideMaster2
            xIterator = xNavigator.Select("/pkg:package/pkg:part[@pkg:name='/ppt/slideMasters/slideMaster2.xml']/pkg:xmlData", xmlNamespace)

            ' If no part with that name exists, the function skips the search and returns False.
            If xIterator.MoveNext() Then
                'Move to the first child of xmlData
                xIterator.Current.MoveToChild(XPathNodeType.Element)

                'Add the namespace of the presentation
                xmlNamespace.AddNamespace("p", xIterator.Current.GetNamespace("p"))

                'Select bgPr in the Background
                xIterator2 = xIterator.Current.Select("p:cSld/p:bg/p:bgPr", xmlNamespace)
                If xIterator2.MoveNext Then

                    ' Walks only the bgPr subtree, so a blip fill elsewhere on the master is never
                    ' inspected.
                    Dim xReader As XmlReader = xIterator2.Current.ReadSubtree

                    While xReader.Read()
                        ' Names are compared with their prefixes, so the match requires the
                        ' drawing elements to be written with the a: prefix.
                        If xReader.Name = "a:blipFill" And xReader.NodeType = XmlNodeType.Element Then
                            ' Two Read calls step to the second node after the blipFill start tag.
                            ' For example, blipFill, blip, alphaModFix lands on alphaModFix, while
                            ' any other node order misses it.
                            xReader.Read()
                            xReader.Read()
                            If xReader.Name = "a:alphaModFix" Then
                                ' Compared as text, so the attribute must read exactly 20000; once
                                ' set, the flag stays True for the rest of the loop.
                                If xReader.GetAttribute("amt") = "20000" Then
                                    bTransparency = True
                                End If
                            End If
                        End If
                    End While
                End If


            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "TransparencyPictureXML", "bTransparency")
            Return bTransparency

        Catch exWindowsApplication As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TransparencyPictureXML")

            Throw

        Catch ex As Exception
            ' Unlike the phase handlers, this wrapper sets no ErrorNumber, and when it reaches
            ' Test it passes through unchanged as a WindowsApplicationException.
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ImageXML du point : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & oExcept.ToString)

            Call TraceHelp.FinTrace(Me.GetType.ToString, "TransparencyPictureXML")

            Throw oExcept
        Finally
            xdDocument = Nothing
            xmlNamespace = Nothing
            xNavigator = Nothing
            xIterator = Nothing
            xIterator2 = Nothing
        End Try
    End Function

#End Region

End Class
