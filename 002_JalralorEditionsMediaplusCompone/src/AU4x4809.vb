' Grades one Excel exercise through a fixed lifecycle of overrides. PreInit saves the user's
' settings and Init copies two files into the working folder and opens the first one. InitComplete
' saves that workbook, and PreTest checks its state before grading. Test scores the second sheet
' on whether data from the second copied file was imported through exactly one query table, with a
' matching defined name over $A$3:$G$14. TestComplete closes files and restores the settings that
' PreInit saved, so the field shared between them must be set first. Every method rethrows
' WindowsApplicationException unchanged and wraps any other error with its own number from
' enuExceptionNumber.
Option Strict Off
Option Explicit On

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports epb = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports enp = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop.Excel
Imports eco = Jalralor.Editions.Common.Exceptions



Friend Class AU4x4809
    Inherits epb.V1.AssignedUnit.Manager

#Region " Enumerations "
    ''' <summary>
    ''' Holds one error number per method (2005677 to 2005685). Each is assigned to the
    ''' WindowsApplicationException that the matching method builds when it wraps an unexpected
    ''' error, so the failing phase can be told from the number alone.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4809_PreInit_Error = 2005677
        AU4x4809_Init_Error = 2005678
        AU4x4809_InitComplete_Error = 2005679
        AU4x4809_PreTest_Error = 2005680
        AU4x4809_Test_Error = 2005681
        AU4x4809_TestComplete_Error = 2005682
        AU4x4809_ImportOK_Error = 2005683
        AU4x4809_CountLink_Error = 2005684
        AU4x4809_RefNameOK_Error = 2005685
    End Enum
#End Region
#Region " Attributes :"
    ''' <summary>
    ''' Holds the user settings captured by PreInit and handed back to RestoreParamUser in
    ''' TestComplete. It stays Nothing if PreInit returns early or fails.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Properties :"
    ''' <summary>
    ''' Shadows the inherited Paths with a typed view by casting pioPaths to Component.Paths. This
    ''' gives access to SourceFilePath, PersonalFolder, TemplateFolder and the indexer
    ''' Paths(Resources), which the methods below use as the working folder.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' preinit
            Dim oReady As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state from the application check ends PreInit at once. In that case the
            ' user settings are not saved and MyBase.PreInit is not called.
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReady
            End If

            ' Init Common Tasks
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' sauvegarde les données de l'utilisateur sur le poste
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch exApp As eco.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim eco2 As New eco.WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            eco2.ErrorNumber = enuExceptionNumber.AU4x4809_PreInit_Error
            Trace.TraceError("Error : " & eco2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw eco2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' MyBase.PreInit is reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFile As epb.Component.FileInfos
        Dim osFolder As epb.Component.FolderInfos
        Dim owbWorkBook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' préparer le dossier source et destination
            osFolder = New epb.Component.FolderInfos
            ' The source folder is the component's SourceFilePath and the destination is
            ' Paths(Resources). PreTest and TestComplete rebuild the same destination path, so the
            ' two must stay in step.
            osFolder.SourceFolder = Me.Paths.SourceFilePath
            osFolder.DestinationFolder = Me.Paths(Me.Resources)
            ' The two source/destination name pairs come from resources. The second destination
            ' file is the one that Test and CountLink later look for inside query connection
            ' strings.
            oFile = New epb.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            osFolder.FileInfosList.Add(oFile)
            oFile = New epb.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            osFolder.FileInfosList.Add(oFile)

            ' copier les fichiers
            epb.Component.FileSystem.FileCopy(osFolder)

            ' ouvrir le fichier de travail
            owbWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(osFolder.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activate makes the opened copy the ActiveWorkbook. InitComplete saves ActiveWorkbook
            ' and Test reads ActiveWorkbook, so they work on this file.
            owbWorkBook.Activate()

            ' ne plus afficher le commentaire
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator

            ' maximiser la fenetre le cas échéant
            If owbWorkBook IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized

            ' passe toutes les opérations qui doivent se faire à la toute fin
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch exApp As eco.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim eco2 As New eco.WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            eco2.ErrorNumber = enuExceptionNumber.AU4x4809_Init_Error
            Trace.TraceError("Error : " & eco2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            ' Non-application errors, such as a failed copy or a failed Workbooks.Open, are
            ' wrapped with AU4x4809_Init_Error. The Finally block then drops the local references.
            Throw eco2
        Finally
            ' nettoyage
            owbWorkBook = Nothing
            oFile = Nothing
            osFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Saving happens only when at least one workbook is open, so an empty Workbooks
            ' collection is not an error.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch exApp As eco.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim eco2 As New eco.WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            eco2.ErrorNumber = enuExceptionNumber.AU4x4809_InitComplete_Error
            Trace.TraceError("Error : " & eco2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw eco2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oReady As AssignedUnit.ReadyState
        Dim owb As Workbook = Nothing


        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Intéractivité
            oReady = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            ' Active l'application
            My.Component.ApplicationManager.Activate()

            ' Vérification du mode différent du mode modification
            oReady = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            ' Vérification de la présence d'un workbook, sinon retourne owb
            oReady = My.Component.PreTest.GetWorkBook(Me.Resources, owb, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            ' Vérification que le Workbook n'est pas masqué
            oReady = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            ' Vérification qu'il n'y a aucun objet actif
            oReady = My.Component.PreTest.IsWorkBookActive(Me.Resources, owb)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            ' Vérifie le nombre de feuille
            oReady = My.Component.PreTest.IsSheetNumberOK(Me.Resources, owb)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            ' Vérifie les noms des feuilles
            oReady = My.Component.PreTest.IsSheetsNameOK(Me.Resources, owb, 0)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            ' Vérifie le commentaire de la cellule L13 de la feuille 'Itinéraire 1'
            oReady = My.Component.PreTest.IsCommentOK(Me.Resources, owb, 1, "L13")
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            ' Vérifie le commentaire de la cellule E4 de la feuille 'Itinéraire 2'
            oReady = My.Component.PreTest.IsCommentOK(Me.Resources, owb, 2, "E4")
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            ' Vérifie le commentaire de la cellule J10 de la feuille 'Itinéraire 3'
            oReady = My.Component.PreTest.IsCommentOK(Me.Resources, owb, 3, "J10")
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

        Catch exApp As eco.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim eco2 As New eco.WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            eco2.ErrorNumber = enuExceptionNumber.AU4x4809_PreTest_Error
            Trace.TraceError("Error : " & eco2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw eco2
        Finally
            ' suppression
            owb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' MyBase.PreTest is reached only when all checks returned Ok.
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As enp.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim wbClassRef As Workbook = Nothing
        Dim owsClassRef As Worksheet = Nothing
        Dim oRange As Range = Nothing
        Dim quClassRef As QueryTable = Nothing
        Dim nmClassRef As Name = Nothing
        Dim iCountQuery As Integer

        ' A fresh Result is created before anything else, so the caller always gets an object.
        ' Every grading outcome below returns an Ok ReadyState, and the verdict is carried only in
        ' Score and Message.
        result = New enp.AssignedUnit.Result
        wbClassRef = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' sélectionne la feuille "Itinéraire 2"
            owsClassRef = wbClassRef.Sheets(2)
            owsClassRef.Activate()
            oRange = owsClassRef.Range("A3")

            ' An empty A3 means nothing was imported. This case is answered with Html_Response_A
            ' before the stricter content check in ImportOK.
            If oRange.Text.ToString = "" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test si l'importation du fichier a eu lieu
            If Me.ImportOK(wbClassRef) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' compte le nombre de lien
            iCountQuery = Me.CountLink(wbClassRef)

            If iCountQuery = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test de si plus de 1 lien vers le fichier source
            If iCountQuery > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' récupère le dernier lien du classeur source
            For iIndex As Integer = 1 To CType(wbClassRef.ActiveSheet, Worksheet).QueryTables.Count
                If CType(wbClassRef.ActiveSheet, Worksheet).QueryTables.Item(iIndex).Connection.ToString.ToLower.IndexOf(Me.Resources.GetStringValue("File_DestinationName_2").ToLower) <> -1 Then
                    quClassRef = CType(wbClassRef.ActiveSheet, Worksheet).QueryTables.Item(iIndex)
                End If
            Next

            ' Test si la requete existe
            If quClassRef.WorkbookConnection Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' test si le nom du Name correspond à la query
            If Me.RefNameOK(wbClassRef, quClassRef) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Récupère la cellules de references dans le classeur source
            For iIndex As Integer = 1 To wbClassRef.Names.Count
                If wbClassRef.Names.Item(iIndex).Name.ToLower.Replace(Me.Resources.GetStringValue("Name_Sheet_2").ToLower & "!", "") = quClassRef.Name.ToLower Then
                    nmClassRef = wbClassRef.Names.Item(iIndex)
                End If
            Next

            ' test si la cellule de reference correspond à la plage de données
            If nmClassRef.RefersTo.ToString.ToLower <> "=" & Me.Resources.GetStringValue("Name_Sheet_2").ToLower & "!$a$3:$g$14" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Full marks are given only after all six checks above have passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch exApp As eco.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim eco2 As New eco.WindowsApplicationException _
                ("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            eco2.ErrorNumber = enuExceptionNumber.AU4x4809_Test_Error
            Trace.TraceError("Error : " & eco2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw eco2
        Finally
            wbClassRef = Nothing
            owsClassRef = Nothing
            oRange = Nothing
            quClassRef = Nothing
            nmClassRef = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test returns its own Ok state instead of calling MyBase.Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim oReady As AssignedUnit.ReadyState
            ' CommonTasks can stop TestComplete early. When its state is None, files open in the
            ' working and template folders are closed first. A failure there is returned in place
            ' of the original state; otherwise the original non-Ok state is returned.
            oReady = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReady.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oReadyClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If


            ' Vérification du mode différent du mode modification
            oReady = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If


            ' ferme le fichier en cours
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 2)

            ' ferme tout fichier ouvert excepté ceux des dossier Jalralor
            oReady = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If

            ' restauration des données de l'utilisateur sur le poste
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            ' Vérifie si un fichier est ouvert dans les répertoires de travail
            oReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If

        Catch exApp As eco.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim eco2 As New eco.WindowsApplicationException _
                ("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            eco2.ErrorNumber = enuExceptionNumber.AU4x4809_TestComplete_Error
            Trace.TraceError("Error : " & eco2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw eco2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function


#Region " Fonctions de test "

    ''' <summary>
    ''' Returns True only when all four cells match. A3 and A12 are compared to fixed codes after
    ''' trimming. G3 and G12 are compared to resource values after trimming and removing "+", so a
    ''' cell that displays "+12" compares as "12". The cells are read through Text, so the displayed
    ''' formatting affects the result. VB's And evaluates all four comparisons even when one fails.
    ''' </summary>
    Private Function ImportOK(ByVal oWorkbook As Workbook) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "ImportOK")

        Try
            If CType(oWorkbook.ActiveSheet, Worksheet).Range("A3").Text.ToString.Trim = "YELL" And _
            CType(oWorkbook.ActiveSheet, Worksheet).Range("A12").Text.ToString.Trim = "CKSN" And _
            CType(oWorkbook.ActiveSheet, Worksheet).Range("G3").Text.ToString.Trim.Replace("+", "") = Me.Resources.GetStringValue("Var_CellG3Value") And _
            CType(oWorkbook.ActiveSheet, Worksheet).Range("G12").Text.ToString.Trim.Replace("+", "") = Me.Resources.GetStringValue("Var_CellG12Value") Then
                TraceHelp.FinTrace(Me.GetType.ToString, "ImportOK", "True")
                Return True
            End If

        Catch exApp As eco.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ImportOK")
            Throw
        Catch ex As Exception
            Dim eco2 As New eco.WindowsApplicationException _
                ("Une erreur est survenue la vérification de la fonction ImportOK du point : " & Me.GetType.ToString, ex)
            eco2.ErrorNumber = enuExceptionNumber.AU4x4809_ImportOK_Error
            Trace.TraceError("Error : " & eco2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ImportOK")
            Throw eco2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "ImportOK", "False")
        Return False
    End Function


    ''' <summary>
    ''' Counts the query tables on the active sheet whose lowercased connection string contains the
    ''' lowercased name of the second destination file. A sheet with no query tables returns 0,
    ''' because the loop does not run.
    ''' </summary>
    Private Function CountLink(ByVal oWorkbook As Workbook) As Integer
        Dim iCountQuery As Integer
        Dim QueryLink As QueryTable = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "CountLink")

        Try

            ' Compte le nombre de query
            For iIndex As Integer = 1 To CType(oWorkbook.ActiveSheet, Worksheet).QueryTables.Count
                QueryLink = CType(oWorkbook.ActiveSheet, Worksheet).QueryTables.Item(iIndex)
                If QueryLink.Connection.ToString.ToLower.IndexOf(Me.Resources.GetStringValue("File_DestinationName_2").ToLower) <> -1 Then
                    iCountQuery += 1
                End If
            Next

        Catch exApp As eco.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CountLink")
            Throw
        Catch ex As Exception
            Dim eco2 As New eco.WindowsApplicationException _
                ("Une erreur est survenue la vérification de la fonction CountLink du point : " & Me.GetType.ToString, ex)
            eco2.ErrorNumber = enuExceptionNumber.AU4x4809_CountLink_Error
            Trace.TraceError("Error : " & eco2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CountLink")
            Throw eco2
        Finally
            ' libération
            QueryLink = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "CountLink", "iCountQuery" & iCountQuery.ToString)
        Return iCountQuery
    End Function

    ''' <summary>
    ''' Returns True on the first workbook Name that, after lowercasing and removing the "&lt;sheet
    ''' 2 name&gt;!" prefix, equals the lowercased query table name. For example, with a sheet
    ''' resource "S2", the name "S2!Data" becomes "data" and matches a query table named "Data". If
    ''' nothing matches, it returns False.
    ''' </summary>
    Private Function RefNameOK(ByVal oWorkbook As Workbook, ByVal oQuery As QueryTable) As Boolean
        Dim nmName As Name = Nothing
        Dim sNameName As String
        TraceHelp.DebutTrace(Me.GetType.ToString, "RefNameOK")

        Try

            ' Compte le Name
            For iIndex As Integer = 1 To oWorkbook.Names.Count
                nmName = oWorkbook.Names.Item(iIndex)
                ' Workbook-level names have no sheet prefix, so Replace leaves them unchanged.
                ' This means a workbook-level name can match the query just as well as a
                ' sheet-scoped one.
                sNameName = nmName.Name.ToLower.Replace(Me.Resources.GetStringValue("Name_Sheet_2").ToLower & "!", "")
                If sNameName = oQuery.Name.ToLower Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "RefNameOK", "True")
                    Return True
                End If
            Next

        Catch exApp As eco.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "RefNameOK")
            Throw
        Catch ex As Exception
            Dim eco2 As New eco.WindowsApplicationException _
                ("Une erreur est survenue la vérification de la fonction RefNameOK du point : " & Me.GetType.ToString, ex)
            eco2.ErrorNumber = enuExceptionNumber.AU4x4809_RefNameOK_Error
            Trace.TraceError("Error : " & eco2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "RefNameOK")
            Throw eco2
        Finally
            ' libération
            nmName = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "RefNameOK", "False")
        Return False
    End Function

#End Region
End Class
