' Runs one graded PowerPoint exercise through the lifecycle phases of its base manager, which are
' expected to be called in order: PreInit, Init, InitComplete, PreTest, Test and TestComplete.
' PreInit checks the environment, empties the template folder and stores the user's application
' settings in pioUserParameters. Init and TestComplete later pass that same field on for saving
' and restoring, so PreInit must succeed first. Init copies the exercise file into the working
' folder and opens it, and InitComplete tags shapes and saves the file. PreTest validates that
' presentation, Test scores it 0 or 100, partly through an XML export read by CheckGraphStyle, and
' TestComplete restores the settings and closes the files.
Option Strict On
Option Explicit On

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Imports System.IO
Imports System.Windows.Forms
Imports System.Threading
Imports System.Xml

Imports PowerPointApi = Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports Tools = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools

Friend Class AU2x4405
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enumerations "

    ''' <summary>
    ''' Error numbers given to wrapped exceptions, one per phase. Only the first value is set, so
    ''' the rest count up by one: PreInit 2031738, Init 2031739, up to CheckGraphStyle 2031744.
    ''' Inserting a member shifts the number of every member after it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4405_PreInit_Error = 2031738
        AU2x4405_Init_Error
        AU2x4405_InitComplete_Error
        AU2x4405_PreTest_Error
        AU2x4405_Test_Error
        AU2x4405_TestComplete_Error
        AU2x4405_CheckGraphStyle_Error
    End Enum

#End Region

#Region " Properties "

    ''' <summary>
    ''' Stays Nothing until PreInit reaches SaveParamApplication. The same object then goes to
    ''' SaveParamPresentation and FinalTasks in Init, and to RestoreParamPresentation and
    ''' RestoreParamApplication in TestComplete.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Methods "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ' Class members

    Protected Property Paths() As Component.Paths
        Get
            ' Casts the base class's pioPaths to this component's Paths type, and the setter
            ' writes back to that same base field, so both levels share one object. CType throws
            ' if the field holds an object of an incompatible type.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first state that is not Ok. A missing
    ''' application returns before the template folder is emptied, and an open dialog box returns
    ''' after emptying but before any settings are saved. MyBase.PreInit is called only when every
    ''' step passed.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Is The application Installed ?
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Clean up previous directory
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'is Dialog Box Closed ?
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Proceed to common tasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' These are the application settings that TestComplete restores, so PreInit has to
            ' finish before Init hands them on.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch oEx As WindowsApplicationException
            ' Every exit path calls FinTrace so that each DebutTrace is paired with a closing
            ' trace. A WindowsApplicationException is rethrown unchanged; any other exception is
            ' wrapped just below.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception

            ' Keeps the original exception as the inner exception, tags it with this phase's
            ' number, logs it and throws it, so callers only ever see WindowsApplicationException.
            ' The other phases use the same pattern.
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oExc.ErrorNumber = enuExceptionNumber.AU2x4405_PreInit_Error
            Trace.TraceError("Error : " & oExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oExc

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies one file, from the resource key File_SourceName_1 to File_DestinationName_1, out of
    ''' SourceFilePath into Paths(Resources). It then opens the copy from that same destination
    ''' folder and name, so the key used for the copy and the key used for the open must match.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oSourceFolder, oDestinationFolder As Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos

        Dim oPresentation As PowerPointApi.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            oSourceFolder = New Client.Plugin.Base.Component.FolderInfos
            oSourceFolder.SourceFolder = Paths.SourceFilePath
            oSourceFolder.DestinationFolder = Paths(Resources)
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oSourceFolder.FileInfosList.Add(oFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oSourceFolder)    'Copie des fichiers depuis Paths.SourceFilePath  vers Paths.WorkingFilePath

            My.Component.ApplicationManager.Application.Activate()

            ' The arguments are ReadOnly false, Untitled false and WithWindow true. The file
            ' therefore opens editable under its real name, which lets the FileSave in
            ' InitComplete write back to it, and with a window, which the maximize step just below
            ' needs.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oSourceFolder.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            If Not oPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PowerPointApi.PpWindowState.ppWindowMaximized
            End If

            ' Called after the working file is open. TestComplete restores these presentation
            ' settings before it closes the working file.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oExc.ErrorNumber = enuExceptionNumber.AU2x4405_Init_Error
            Trace.TraceError("Error : " & oExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oExc
        Finally
            oSourceFolder = Nothing
            oFileInfos = Nothing
            oDestinationFolder = Nothing
            oPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Does nothing except trace and call the base method when no presentation is open. Init keeps
    ''' no reference to the file it opened, so this phase uses ActivePresentation.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                'Proceed common tasks
                Dim oCurrentPresentation As PowerPointApi.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
                My.Component.InitComplete.CommonTasks(oCurrentPresentation)

                ' The value 4 is passed to ActiveSlide and TagShapes here, and Test passes the
                ' same 4 to CheckPresentationShape. Changing it in one place and not the others
                ' would make the tag check in Test fail.
                My.Component.InitComplete.ActiveSlide(PowerPointApi.PpViewType.ppViewNormal, 4, True)
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)


                ' Runs PowerPoint's built-in Save command, which writes the tagged presentation
                ' back to the working copy that Init opened read-write.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oExc.ErrorNumber = enuExceptionNumber.AU2x4405_InitComplete_Error
            Trace.TraceError("Error : " & oExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oExc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' A chain of checks that returns the first state that is not Ok. oPresentation starts as
    ''' Nothing and is passed to GetPresentation along with the working file's full path, and the
    ''' same variable then goes to each later check.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As PowerPointApi.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate()

            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Get the list of shape tagged with the calculated custom property
            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The slide check is given 5, while the tagging calls use 4.
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oExc.ErrorNumber = enuExceptionNumber.AU2x4405_PreTest_Error
            Trace.TraceError("Error : " & oExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oExc

        Finally
            oPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Saves a copy of the presentation as a single-file XML package named PowerPoint.xml in the
    ''' working folder, then reads the first chart part. It returns False when that part's root is
    ''' not c:chartSpace, when it has no c:style child, or when the style's val attribute is not
    ''' "19". If no chart part matches, the If is skipped and True is returned. SaveCopyAs leaves
    ''' the open presentation's own file and path unchanged.
    ''' </summary>
    Private Function CheckGraphStyle(ByVal oPresentation As PowerPointApi.Presentation) As Boolean
        Dim oXDoc As New XmlDocument
        Dim oXMLNamespaceManager As XmlNamespaceManager = Nothing
        Dim oXPathNav As XPath.XPathNavigator = Nothing
        Dim oXPathIter As XPath.XPathNodeIterator = Nothing
        Dim oXPathIter2 As XPath.XPathNavigator = Nothing
        Dim sPPTXfile As String = Paths(Resources) & "\PowerPoint.xml"

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CheckGraphStyle")

        Try

            'Sauvegarde de la présentation en XML
            oPresentation.SaveCopyAs(sPPTXfile, PowerPointApi.PpSaveAsFileType.ppSaveAsXMLPresentation, MsoTriState.msoTriStateMixed)

            'Chargement du fichier XML en mémoire
            oXDoc.XmlResolver = Nothing
            ' XmlResolver is Nothing, so loading resolves no external resources.
            oXDoc.Load(sPPTXfile)

            oXMLNamespaceManager = New XmlNamespaceManager(oXDoc.NameTable)
            ' The pkg prefix is bound to the root element's namespace URI, so the XPath matches
            ' whatever package namespace the saved file declares.
            oXMLNamespaceManager.AddNamespace("pkg", oXDoc.DocumentElement.NamespaceURI)

            oXPathNav = oXDoc.CreateNavigator
            ' The first part named /ppt/charts/chartN.xml is read, whatever its number, so the
            ' style check looks at that one chart part; Test calls this only after counting
            ' exactly one chart.
            oXPathIter = oXPathNav.Select("/pkg:package/pkg:part[starts-with(@pkg:name,'/ppt/charts/chart')]/pkg:xmlData", oXMLNamespaceManager)

            If oXPathIter.MoveNext Then
                ' Moves from pkg:xmlData to its first element child, which is the chart part's
                ' root. If there is no element child, the navigator stays on xmlData and the name
                ' check below returns False.
                oXPathIter.Current.MoveToChild(XPath.XPathNodeType.Element)
                ' Binds the c prefix to the URI that the chart part itself declares for c, so the
                ' c:style lookup uses the document's own mapping.
                oXMLNamespaceManager.AddNamespace("c", oXPathIter.Current.GetNamespace("c"))
                ' Name is the qualified name, so a root element with a different prefix fails here
                ' even if its namespace is the same.
                If oXPathIter.Current.Name <> "c:chartSpace" Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckGraphStyle", "False")
                    Return False
                End If

                oXPathIter2 = oXPathIter.Current.SelectSingleNode("c:style", oXMLNamespaceManager)
                If oXPathIter2 Is Nothing Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckGraphStyle", "False")
                    Return False
                End If

                ' The val attribute is read with no namespace and compared as text, so only
                ' exactly "19" passes; for example, "019" fails.
                If oXPathIter2.GetAttribute("val", "") <> "19" Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckGraphStyle", "False")
                    Return False
                End If
            End If

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckGraphStyle", "True")

            Return True

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckGraphStyle")
            Throw

        Catch ex As Exception
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
            oExc.ErrorNumber = enuExceptionNumber.AU2x4405_CheckGraphStyle_Error
            Trace.TraceError("Error : " & oExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckGraphStyle")
            Throw oExc

        Finally
            ' Only the in-memory objects are released. PowerPoint.xml stays on disk in the working
            ' folder.
            oXDoc = Nothing
            oXMLNamespaceManager = Nothing
            oXPathNav = Nothing
            oXPathIter = Nothing
            oXPathIter2 = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Replaces result before any check, then scores in this order: exactly one chart, the tagged
    ''' shape, then the chart style. For example, two charts give Count 2, which means Score 0 and
    ''' Html_Response_A without running the other checks. A missing tag also gives Html_Response_A,
    ''' a wrong style gives Html_Response_B, and passing all three gives 100. Every scored outcome
    ''' returns Ok; failures only surface as exceptions.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oTag As New Tools.Tag
        Dim oCommon As New Tools.Common
        Dim oResults As List(Of Tools.Common.GraphResult)
        Dim oPresentation As PowerPointApi.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' This call sits before the Try, so an error here propagates as-is, without the Test error
        ' number.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            oResults = oCommon.GetGraphCount(oPresentation, -1)
            If oResults.Count <> 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Get the list of shape tagged with the calculated custom property
            If Not oTag.CheckPresentationShape(oPresentation, 4, Resources.GetStringValue("Var_TagName"), True).ShapeFound Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not CheckGraphStyle(oPresentation) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oEx As WindowsApplicationException
            ' Unlike the other phases, this rethrow path does not call FinTrace.
            Throw

        Catch ex As Exception
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oExc.ErrorNumber = enuExceptionNumber.AU2x4405_Test_Error
            Trace.TraceError("Error : " & oExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oExc
        Finally
            oPresentation = Nothing
            oTag = Nothing
            oCommon = Nothing
            oResults = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' After CommonTasks returns Ok, the steps run in this order. Presentation settings are
    ''' restored while the working file is still open, then the files are closed. Application
    ''' settings are restored only if CloseOtherFiles returns Ok. QuitAppForHiddenPresentation runs
    ''' only after the final folder-wide close has also returned Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            oReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' After a None, the files are closed. A failed close is returned, but after
                ' a successful one the None is, without running the restore steps further
                ' down.
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' Closes files in both the working folder and the template folder, the same
                    ' template folder that PreInit emptied.
                    Dim oReadyStateClose As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

                    If oReadyStateClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyStateClose
                    End If

                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState

            End If

            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' The returned state of this close is not checked, unlike the other close calls in
            ' this method.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oExc.ErrorNumber = enuExceptionNumber.AU2x4405_TestComplete_Error
            Trace.TraceError("Error : " & oExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oExc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every step above passed, and returns the base class's TestComplete
        ' state.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
