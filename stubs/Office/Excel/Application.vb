' Stand-in for Microsoft.Office.Interop.Excel (Excel 2007 through COM interop): the application, its workbooks
' and windows. The application runs as a process named after the program (EXCEL) from creation to Quit, and a
' workbook file is the plain XML form of the stand-in's state.
Imports System.IO
Imports Microsoft.Office.Core

Namespace Global.Microsoft.Office.Interop.Excel

    Public Class _Application
        Inherits StandInObject

        ''' <summary>The name the program's process has, as a real install runs it.</summary>
        Public Const ProcessName As String = "EXCEL"

        Private pioProcess As Process
        Private ReadOnly pioWorkbooks As Workbooks
        Private ReadOnly pioCustomLists As New List(Of String())
        Friend ReadOnly Bars As New ApplicationCommandBars
        Private ReadOnly pioWatches As New Watches

        Friend Sub New()
            pioWorkbooks = New Workbooks(Me)
            Bars.Application = Me
            pioProcess = OfficeStandIn.Installation.StartProcess(ProcessName)
            ' A fresh install has the built-in day and month lists.
            pioCustomLists.Add(New String() {"Sun", "Mon", "Tue", "Wed", "Thu", "Fri", "Sat"})
            ' This stub starts with only the short day and month lists, so CustomListCount begins
            ' at 2 and the first added list is number 3. Excel also has the full-name day and
            ' month lists built in, so its first added list is number 5.
            pioCustomLists.Add(New String() {"Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec"})
            SetP("DefaultFilePath", Environment.GetFolderPath(Environment.SpecialFolder.Personal))
            For Each sBar As String In New String() {"Worksheet Menu Bar", "Standard", "Formatting", "Clipboard", "Task Pane", "Watch Window", "Signatures", "Stop Recording", "Reviewing"}
                Bars.Add(New CommandBar With {.Name = sBar, .Visible = sBar = "Worksheet Menu Bar" OrElse sBar = "Standard" OrElse sBar = "Formatting"})
            Next
            ' Show All Comments (1964) shows or hides every comment; Stop Recording ends the macro recorder.
            Bars.Item("Reviewing").Controls.Add(New CommandBarControl With {.Id = 1964, .Caption = "Show All &Comments", .Action = Sub() DisplayCommentIndicator = If(DisplayCommentIndicator = XlCommentDisplayMode.xlCommentAndIndicator, XlCommentDisplayMode.xlCommentIndicatorOnly, XlCommentDisplayMode.xlCommentAndIndicator)})
            Bars.Item("Stop Recording").Controls.Add(New CommandBarControl With {.Id = 2186, .Caption = "Stop Recording", .Action = AddressOf StopRecording})
            ' The menu bar's File menu (control 18) is disabled while a cell is being edited.
            Bars.Item("Worksheet Menu Bar").Controls.Add(New CommandBarControl With {.Id = 18, .Caption = "&File"})
        End Sub

        ''' <summary>Record Macro (ribbon command MacroRecord): a new macro MacroN of Module1 in the active workbook,
        ''' recorded until Stop Recording. The stand-in keeps no recorded steps: running it does nothing.</summary>
        Friend Sub StartRecording()
            Dim oBook As Workbook = ActiveWorkbook
            If oBook Is Nothing OrElse CBool(GetP("Recording", False)) Then Throw New System.Runtime.InteropServices.COMException("The macro recorder cannot start.")
            Dim iNumber As Integer = 1
            While oBook.KidsOf(Of Macro)().Any(Function(m) String.Equals(m.Name, "Macro" & iNumber, StringComparison.OrdinalIgnoreCase))
                iNumber += 1
            End While
            oBook.AddKid(Of Macro)().Name = "Macro" & iNumber
            SetP("Recording", True)
        End Sub

        ''' <summary>Stop Recording; with no recording going on the command is disabled and Execute fails.</summary>
        Friend Sub StopRecording()
            If Not CBool(GetP("Recording", False)) Then Throw New System.Runtime.InteropServices.COMException("The command is not available.")
            SetP("Recording", False)
        End Sub

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return pioWorkbooks
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return CType(Me, Application)
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return pioWorkbooks.Active
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                If ActiveWorkbook Is Nothing Then Return Nothing
                Return ActiveWorkbook.ActiveSheet
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                If ActiveWorkbook Is Nothing Then Return Nothing
                ' This is always the active workbook's first window here, unlike Excel, which
                ' returns whichever window is active, so a workbook's second window is never the
                ' active one in this stub.
                Return ActiveWorkbook.Windows(1)
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                Dim oSheet As Worksheet = TryCast(ActiveSheet, Worksheet)
                If oSheet Is Nothing Then Return Nothing
                Return oSheet.Range(oSheet.ActiveCellAddress)
            End Get
        End Property

        ''' <summary>What is selected in the active window: a range or a chart part.</summary>
        Public ReadOnly Property Selection As Object
            Get
                Dim oSheet As Worksheet = TryCast(ActiveSheet, Worksheet)
                If oSheet Is Nothing Then Return Nothing
                ' A selected text box is seen through the object model's TextBox drawing object.
                Dim oShape As Shape = TryCast(oSheet.SelectedObject, Shape)
                If oShape IsNot Nothing AndAlso oShape.Type = MsoShapeType.msoTextBox Then
                    Dim oTextBox As New TextBox
                    oTextBox.Owner = oSheet
                    oTextBox.Props("Name") = oShape.Name
                    Return oTextBox
                End If
                If oSheet.SelectedObject IsNot Nothing Then Return oSheet.SelectedObject
                Return oSheet.Range(oSheet.SelectionAddress)
            End Get
        End Property

        Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Get
                Return CType(ActiveSheet, Worksheet).Range(Cell1, Cell2)
            End Get
        End Property

        Public Property Visible As Boolean
            Get
                Return CBool(GetP("Visible", False))
            End Get
            Set(ByVal value As Boolean)
                SetP("Visible", value)
            End Set
        End Property

        ''' <summary>False while a cell is being edited or a dialog is open.</summary>
        Public Property Ready As Boolean
            Get
                Return Not CBool(GetP("EditMode", False))
            End Get
            Friend Set(ByVal value As Boolean)
                SetP("EditMode", Not value)
            End Set
        End Property

        ''' <summary>Puts the application in (or out of) cell edit mode, as a learner typing in a cell does.</summary>
        Public Sub SetEditMode(ByVal editing As Boolean)
            Ready = Not editing
            Bars.Item("Worksheet Menu Bar").FindControl(1, 18).Enabled = Not editing
        End Sub

        Public Property ScreenUpdating As Boolean
            Get
                Return CBool(GetP("ScreenUpdating", True))
            End Get
            Set(ByVal value As Boolean)
                SetP("ScreenUpdating", value)
            End Set
        End Property

        ''' <summary>The name of the person using the program (Excel Options, Popular); a shared workbook's changes carry it.</summary>
        Public Property UserName As String
            Get
                Return CStr(GetP("UserName", Environment.UserName))
            End Get
            Set(ByVal value As String)
                SetP("UserName", value)
            End Set
        End Property

        Public Property DisplayCommentIndicator As XlCommentDisplayMode
            Get
                Return CType(GetP("DisplayCommentIndicator", XlCommentDisplayMode.xlCommentIndicatorOnly), XlCommentDisplayMode)
            End Get
            Set(ByVal value As XlCommentDisplayMode)
                SetP("DisplayCommentIndicator", CInt(value))
            End Set
        End Property

        Public Property WindowState As XlWindowState
            Get
                Return CType(GetP("WindowState", XlWindowState.xlNormal), XlWindowState)
            End Get
            Set(ByVal value As XlWindowState)
                SetP("WindowState", CInt(value))
            End Set
        End Property

        Public Property DefaultFilePath As String
            Get
                Return CStr(GetP("DefaultFilePath"))
            End Get
            Set(ByVal value As String)
                SetP("DefaultFilePath", value)
            End Set
        End Property

        Public Property ActivePrinter As String
            Get
                ' Unless it has been set, a fixed printer name is reported, unlike Excel, which
                ' reports the machine's current default printer.
                Return CStr(GetP("ActivePrinter", "Printer on Ne00:"))
            End Get
            Set(ByVal value As String)
                SetP("ActivePrinter", value)
            End Set
        End Property

        Public Property MeasurementUnit As Integer
            Get
                Return CInt(GetP("MeasurementUnit", 0))
            End Get
            Set(ByVal value As Integer)
                SetP("MeasurementUnit", value)
            End Set
        End Property

        Public Property PivotTableSelection As Boolean
            Get
                Return CBool(GetP("PivotTableSelection", False))
            End Get
            Set(ByVal value As Boolean)
                SetP("PivotTableSelection", value)
            End Set
        End Property

        Public ReadOnly Property TemplatesPath As String
            Get
                Return CStr(GetP("TemplatesPath", Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates"))) & Path.DirectorySeparatorChar
            End Get
        End Property

        Public ReadOnly Property CommandBars As CommandBars
            Get
                Return Bars
            End Get
        End Property

        Public ReadOnly Property Watches As Watches
            Get
                Return pioWatches
            End Get
        End Property

        Public ReadOnly Property CustomListCount As Integer
            Get
                Return pioCustomLists.Count
            End Get
        End Property

        Public Sub AddCustomList(ByVal ListArray As Object, Optional ByVal ByRow As Object = Nothing)
            ' A list already present is added again here and ByRow is ignored. Excel leaves an
            ' existing list alone and uses ByRow to read a range source.
            pioCustomLists.Add(CType(ListArray, IEnumerable).Cast(Of Object).Select(Function(o) CStr(o)).ToArray())
        End Sub

        ''' <summary>The number of the custom list that is exactly the given items, 0 when there is none.</summary>
        Public Function GetCustomListNum(ByVal ListArray As Object) As Integer
            Dim tItems As String() = CType(ListArray, IEnumerable).Cast(Of Object).Select(Function(o) CStr(o)).ToArray()
            For i As Integer = 0 To pioCustomLists.Count - 1
                If pioCustomLists(i).SequenceEqual(tItems, StringComparer.OrdinalIgnoreCase) Then Return i + 1
            Next
            Return 0
        End Function

        Public Sub DeleteCustomList(ByVal ListNum As Integer)
            ' Any number is removed here, built-in lists included, whereas Excel raises an error
            ' for a built-in list. A number out of range throws ArgumentOutOfRangeException rather
            ' than a COM error.
            pioCustomLists.RemoveAt(ListNum - 1)
        End Sub

        Public Function GetCustomListContents(ByVal ListNum As Integer) As Object
            Return pioCustomLists(ListNum - 1)
        End Function

        ''' <summary>Runs "book!Module.Macro": the macro is a Macro element of that open workbook's file, which
        ''' reads (Get) or sets (Set, from the first argument) one property of the application.</summary>
        Public Function Run(Optional ByVal Macro As Object = Nothing, Optional ByVal Arg1 As Object = Nothing, Optional ByVal Arg2 As Object = Nothing) As Object
            Dim sMacro As String = CStr(Macro)
            Dim iBang As Integer = sMacro.IndexOf("!"c)
            Dim oBook As Workbook = If(iBang < 0, ActiveWorkbook, pioWorkbooks.Find(sMacro.Substring(0, iBang).Trim("'"c)))
            If oBook Is Nothing Then Throw New System.Runtime.InteropServices.COMException("Cannot run the macro '" & sMacro & "'.")
            Dim sName As String = sMacro.Substring(iBang + 1)
            Dim oMacro As Macro = oBook.KidsOf(Of Macro)().FirstOrDefault(Function(m) String.Equals(m.Name, sName, StringComparison.OrdinalIgnoreCase) OrElse sName.EndsWith("." & m.Name, StringComparison.OrdinalIgnoreCase))
            If oMacro Is Nothing Then Throw New System.Runtime.InteropServices.COMException("Cannot run the macro '" & sMacro & "'.")
            ' Only one argument reaches the macro: Arg2 is ignored, and Excel's further optional
            ' arguments are not declared.
            Return oMacro.Execute(Me, Arg1)
        End Function

        Public Sub Quit()
            For Each oBook As Workbook In pioWorkbooks.ToList()
                ' Each workbook is closed without saving and with no prompt, unlike Excel, which
                ' asks about unsaved workbooks while DisplayAlerts is True.
                oBook.Close(False)
            Next
            If pioProcess IsNot Nothing AndAlso Not pioProcess.HasExited Then
                pioProcess.Kill()
                pioProcess.WaitForExit()
            End If
            pioProcess = Nothing
        End Sub

    End Class

    Public Class Application
        Inherits _Application
        Friend Sub New()
        End Sub
    End Class

    ''' <summary>Creating one starts the program.</summary>
    Public Class ApplicationClass
        Inherits Application
    End Class

    ''' <summary>The application's command bars; a few ribbon commands act on the workbook.</summary>
    Public Class ApplicationCommandBars
        Inherits CommandBars

        Friend Application As _Application

        ''' <summary>The cell-text commands (indent, alignment) are off while a drawing object is selected.</summary>
        Public Overrides Function GetEnabledMso(ByVal idMso As String) As Boolean
            If idMso.StartsWith("Indent", StringComparison.OrdinalIgnoreCase) AndAlso Application IsNot Nothing Then Return TypeOf Application.Selection Is Range
            Return MyBase.GetEnabledMso(idMso)
        End Function

        Public Overrides Sub ExecuteMso(ByVal idMso As String)
            If String.Equals(idMso, "MacroRecord", StringComparison.OrdinalIgnoreCase) AndAlso Application IsNot Nothing Then
                Application.StartRecording()
            ElseIf String.Equals(idMso, "MacroRecordingStop", StringComparison.OrdinalIgnoreCase) AndAlso Application IsNot Nothing Then
                Application.StopRecording()
            Else
                MyBase.ExecuteMso(idMso)
            End If
        End Sub
    End Class

    ''' <summary>A recorded macro of a workbook: Kind Get returns the application property named Property, Kind Set
    ''' sets it to the macro's argument.</summary>
    Public Class Macro
        Inherits StandInObject

        Public Property Name As String
            Get
                Return CStr(GetP("Name"))
            End Get
            Set(ByVal value As String)
                SetP("Name", value)
            End Set
        End Property

        Friend Function Execute(ByVal application As _Application, ByVal argument As Object) As Object
            Dim sProperty As String = CStr(GetP("Property", ""))
            If sProperty = "" Then Return Nothing ' a macro recorded in the stand-in: no steps kept
            If String.Equals(CStr(GetP("Kind")), "Set", StringComparison.OrdinalIgnoreCase) Then
                CallByName(application, sProperty, CallType.Let, argument)
                Return Nothing
            End If
            Return CallByName(application, sProperty, CallType.Get)
        End Function
    End Class

    Public Class Workbooks
        Inherits StandInObject
        Implements IEnumerable

        Private ReadOnly pioApplication As _Application
        Private ReadOnly pioBooks As New List(Of Workbook)
        Friend Active As Workbook

        Friend Sub New(ByVal application As _Application)
            pioApplication = application
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioBooks.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Workbook
            Get
                If TypeOf Index Is String Then
                    Dim oBook As Workbook = Find(CStr(Index))
                    If oBook Is Nothing Then Throw New System.Runtime.InteropServices.COMException("Subscript out of range")
                    Return oBook
                End If
                ' A number out of range throws ArgumentOutOfRangeException here, not the COM
                ' "Subscript out of range" error that the name branch and Excel raise.
                Return pioBooks(CInt(Index) - 1)
            End Get
        End Property

        Friend Function Find(ByVal name As String) As Workbook
            Return pioBooks.FirstOrDefault(Function(b) String.Equals(b.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Function ToList() As List(Of Workbook)
            Return New List(Of Workbook)(pioBooks)
        End Function

        ''' <summary>Opens a workbook file; the file must exist. A workbook already open is activated.</summary>
        Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal Format As Object = Nothing, Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing, Optional ByVal IgnoreReadOnlyRecommended As Object = Nothing, Optional ByVal Origin As Object = Nothing, Optional ByVal Delimiter As Object = Nothing, Optional ByVal Editable As Object = Nothing, Optional ByVal Notify As Object = Nothing, Optional ByVal Converter As Object = Nothing, Optional ByVal AddToMru As Object = Nothing, Optional ByVal Local As Object = Nothing, Optional ByVal CorruptLoad As Object = Nothing) As Workbook
            ' Every optional argument is ignored, unlike in Excel: a password-protected file opens
            ' without its password, and ReadOnly has no effect.
            Dim sFull As String = Path.GetFullPath(Filename)
            Dim oOpen As Workbook = pioBooks.FirstOrDefault(Function(b) String.Equals(b.FullName, sFull, StringComparison.OrdinalIgnoreCase))
            If oOpen IsNot Nothing Then
                oOpen.Activate()
                Return oOpen
            End If
            If Not File.Exists(sFull) Then Throw New System.Runtime.InteropServices.COMException("'" & sFull & "' could not be found.")
            Dim oBook As Workbook = CType(FromXml(XElement.Load(sFull), Me), Workbook)
            oBook.Attach(pioApplication, sFull)
            pioBooks.Add(oBook)
            oBook.Activate()
            Return oBook
        End Function

        ''' <summary>A new workbook with three sheets, not yet saved.</summary>
        Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook
            ' Template is ignored and the book always gets three sheets, unlike Excel, which opens
            ' the template or follows SheetsInNewWorkbook.
            Dim oBook As New Workbook
            oBook.Owner = Me
            For i As Integer = 1 To 3
                oBook.AddKid(Of Worksheet)().Name = "Sheet" & i
            Next
            Dim iNumber As Integer = 1
            While pioBooks.Any(Function(b) b.Name = "Book" & iNumber)
                iNumber += 1
            End While
            oBook.Loaded()
            oBook.Attach(pioApplication, Nothing)
            oBook.SetP("NewName", "Book" & iNumber)
            pioBooks.Add(oBook)
            oBook.Activate()
            Return oBook
        End Function

        Friend Sub Remove(ByVal book As Workbook)
            pioBooks.Remove(book)
            If Active Is book Then Active = pioBooks.LastOrDefault()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return ToList().GetEnumerator()
        End Function
    End Class

    Public Class _Workbook
        Inherits StandInObject

        Private pisFullName As String
        Private pioApplication As _Application
        Friend ReadOnly WindowList As New List(Of Window)

        Friend Sub Attach(ByVal application As _Application, ByVal fullName As String)
            pioApplication = application
            pisFullName = fullName
            If Not KidsOf(Of Window)().Any() Then AddKid(Of Window)()
            Props("Saved") = True
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return CType(pioApplication, Application)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                If pisFullName Is Nothing Then Return CStr(GetP("NewName"))
                Return System.IO.Path.GetFileName(pisFullName)
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                If pisFullName Is Nothing Then Return Name
                Return pisFullName
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                If pisFullName Is Nothing Then Return ""
                Return System.IO.Path.GetDirectoryName(pisFullName)
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets(Me, False)
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(Me, True)
            End Get
        End Property

        Public ReadOnly Property Charts As Sheets
            Get
                Return New Sheets(Me, False, True)
            End Get
        End Property

        Friend ReadOnly Property AllSheets As List(Of StandInObject)
            Get
                Return Kids.Where(Function(k) TypeOf k Is Worksheet OrElse TypeOf k Is Chart).ToList()
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Dim tSheets = AllSheets
                Dim iActive As Integer = CInt(GetP("ActiveSheet", 1))
                If iActive < 1 OrElse iActive > tSheets.Count Then iActive = 1
                Return If(tSheets.Count = 0, Nothing, tSheets(iActive - 1))
            End Get
        End Property

        Friend Sub ActivateSheet(ByVal sheet As StandInObject)
            SetP("ActiveSheet", AllSheets.IndexOf(sheet) + 1)
        End Sub

        Public ReadOnly Property Windows As Windows
            Get
                Return New Windows(KidsOf(Of Window)())
            End Get
        End Property

        Public ReadOnly Property Names As Names
            Get
                Return New Names(Me)
            End Get
        End Property

        Public ReadOnly Property CustomViews As CustomViews
            Get
                Return New CustomViews(Me)
            End Get
        End Property

        Public ReadOnly Property BuiltinDocumentProperties As Object
            Get
                ' Only built-in properties that have been given a value are listed, each with Type
                ' 0, and an unknown name gives Nothing. Excel's collection always holds every
                ' built-in property.
                Return DocumentProperties("Builtin.")
            End Get
        End Property

        Public ReadOnly Property CustomDocumentProperties As Object
            Get
                Return New DocumentPropertyBag(Me, "Custom.")
            End Get
        End Property

        ''' <summary>The workbook's document properties of one kind, as the Office library lists them.</summary>
        Private Function DocumentProperties(ByVal prefix As String) As DocumentProperties
            Dim oList As New DocumentProperties
            For Each kv In Props.Where(Function(p) p.Key.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
                oList.Add(New DocumentProperty With {.Name = kv.Key.Substring(prefix.Length), .Value = kv.Value})
            Next
            Return oList
        End Function

        ''' <summary>Prints the workbook (on the stand-in, no page comes out): the print date is recorded.</summary>
        Public Function PrintOut(Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal Copies As Object = Nothing, Optional ByVal Preview As Object = Nothing) As Object
            SetP("Builtin.Last Print Date", Date.Now)
            Return Nothing
        End Function

        Private pioSignatures As SignatureSet
        Private ReadOnly pioSignatureKids As New Dictionary(Of Signature, WorkbookSignature)

        ''' <summary>The workbook's digital signatures; one removed with Delete leaves the workbook.</summary>
        Public ReadOnly Property Signatures As SignatureSet
            Get
                If pioSignatures Is Nothing Then
                    pioSignatures = New SignatureSet
                    For Each oSignature In KidsOf(Of WorkbookSignature)()
                        Dim o As New Signature
                        o.Details.SignatureText = CStr(oSignature.GetP("SignatureText", ""))
                        pioSignatures.Add(o)
                        pioSignatureKids(o) = oSignature
                    Next
                End If
                SyncSignatures()
                Return pioSignatures
            End Get
        End Property

        Friend Sub SyncSignatures()
            If pioSignatures Is Nothing Then Return
            For Each kv In pioSignatureKids.ToList()
                If Not pioSignatures.Contains(kv.Key) Then
                    Kids.Remove(kv.Value)
                    pioSignatureKids.Remove(kv.Key)
                    Changed()
                End If
            Next
        End Sub

        Public ReadOnly Property Theme As OfficeTheme
            Get
                Dim oTheme As New OfficeTheme
                ' Colours as the theme's RGB values (red + green*256 + blue*65536); the default is Office's theme.
                Dim tColors As String() = CStr(GetP("Theme.Colors", "8210719,14809582,12419407,5066944,5880731,10642560,13020235,4626167,16711680,8388736,0,16777215")).Split(","c)
                For i As Integer = 0 To tColors.Length - 1
                    oTheme.ThemeColorScheme.Colors(CType(i + 1, MsoThemeColorSchemeIndex)).RGB = CInt(tColors(i))
                Next
                Dim tMajor As String() = CStr(GetP("Theme.MajorFonts", "Cambria,,")).Split(","c)
                Dim tMinor As String() = CStr(GetP("Theme.MinorFonts", "Calibri,,")).Split(","c)
                For i As Integer = 0 To 2
                    oTheme.ThemeFontScheme.MajorFont(CType(i + 1, MsoFontLanguageIndex)).Name = If(i < tMajor.Length, tMajor(i), "")
                    oTheme.ThemeFontScheme.MinorFont(CType(i + 1, MsoFontLanguageIndex)).Name = If(i < tMinor.Length, tMinor(i), "")
                Next
                Return oTheme
            End Get
        End Property

        ''' <summary>Applies a theme file of the stand-in (an XML Theme element: Colors the twelve RGB values, MajorFonts and MinorFonts three font names, comma-separated).</summary>
        Public Sub ApplyTheme(ByVal Filename As String)
            Dim e As XElement = XElement.Load(Filename)
            For Each sKey As String In New String() {"Colors", "MajorFonts", "MinorFonts"}
                If e.Attribute(sKey) IsNot Nothing Then SetP("Theme." & sKey, e.Attribute(sKey).Value)
            Next
            Changed()
        End Sub

        Public Property Saved As Boolean
            Get
                Return CBool(GetP("Saved", True))
            End Get
            Set(ByVal value As Boolean)
                Props("Saved") = value
            End Set
        End Property

        Friend Sub Changed()
            Props("Saved") = False
        End Sub

        Friend Overrides Sub SetP(ByVal key As String, ByVal value As Object)
            MyBase.SetP(key, value)
            If Not String.Equals(key, "Saved", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(key, "ActiveSheet", StringComparison.OrdinalIgnoreCase) Then Props("Saved") = False
        End Sub

        Public Property Final As Boolean
            Get
                Return CBool(GetP("Final", False))
            End Get
            Set(ByVal value As Boolean)
                SetP("Final", value)
            End Set
        End Property

        Public ReadOnly Property HasPassword As Boolean
            Get
                Return Not String.IsNullOrEmpty(CStr(GetP("Password", "")))
            End Get
        End Property

        Public WriteOnly Property Password As String
            Set(ByVal value As String)
                SetP("Password", value)
            End Set
        End Property

        Public ReadOnly Property MultiUserEditing As Boolean
            Get
                Return CBool(GetP("MultiUserEditing", False))
            End Get
        End Property

        Public Property HighlightChangesOnScreen As Boolean
            Get
                Return CBool(GetP("HighlightChangesOnScreen", False))
            End Get
            Set(ByVal value As Boolean)
                SetP("HighlightChangesOnScreen", value)
            End Set
        End Property

        ''' <summary>True lists the tracked changes of a shared workbook on a new sheet named History; False removes it.</summary>
        Public Property ListChangesOnNewSheet As Boolean
            Get
                Return CBool(GetP("ListChangesOnNewSheet", False))
            End Get
            Set(ByVal value As Boolean)
                Dim oOld = AllSheets.OfType(Of Worksheet)().FirstOrDefault(Function(w) String.Equals(w.Name, "History", StringComparison.OrdinalIgnoreCase))
                If oOld IsNot Nothing Then Kids.Remove(oOld)
                If value AndAlso MultiUserEditing Then ListChanges()
                SetP("ListChangesOnNewSheet", value)
            End Set
        End Property

        ''' <summary>Set while the stand-in writes cells that are not a user's change (merges, the History sheet).</summary>
        Friend NotTracking As Boolean

        ''' <summary>In a shared workbook, records a cell change by the application's user.</summary>
        Friend Sub TrackChange(ByVal sheet As String, ByVal cell As String, ByVal value As Object)
            If NotTracking OrElse Not MultiUserEditing Then Return
            Dim oChange As Change = AddKid(Of Change)()
            oChange.SetP("Who", If(pioApplication Is Nothing, Environment.UserName, pioApplication.UserName))
            oChange.SetP("When", Date.Now.AddTicks(-(Date.Now.Ticks Mod TimeSpan.TicksPerSecond)))
            oChange.SetP("Sheet", sheet)
            oChange.SetP("Range", cell)
            oChange.SetP("NewValue", value)
        End Sub

        Private Sub ListChanges()
            Dim tChanges = KidsOf(Of Change)()
            Dim oLast As StandInObject = AllSheets.Last()
            NotTracking = True
            Try
                Dim oHistory As Worksheet = CType(Worksheets.Add(After:=oLast), Worksheet)
                oHistory.Name = "History"
                Dim tHeads As String() = {"Action Number", "Date", "Time", "Who", "Change", "Sheet", "Range", "New Value", "Old Value"}
                For i As Integer = 0 To tHeads.Length - 1
                    oHistory.Cells(1, i + 1).Value = tHeads(i)
                Next
                For i As Integer = 0 To tChanges.Count - 1
                    Dim oChange = tChanges(i)
                    Dim dWhen As Date = CDate(oChange.GetP("When", Date.Now))
                    oHistory.Cells(i + 2, 1).Value = i + 1
                    oHistory.Cells(i + 2, 2).Value = dWhen.Date
                    oHistory.Cells(i + 2, 3).Value = dWhen.TimeOfDay.TotalDays
                    oHistory.Cells(i + 2, 4).Value = oChange.GetP("Who")
                    oHistory.Cells(i + 2, 5).Value = "Cell Change"
                    oHistory.Cells(i + 2, 6).Value = oChange.GetP("Sheet")
                    oHistory.Cells(i + 2, 7).Value = oChange.GetP("Range")
                    oHistory.Cells(i + 2, 8).Value = oChange.GetP("NewValue")
                Next
            Finally
                NotTracking = False
            End Try
        End Sub

        ''' <summary>Compare and Merge Workbooks: brings in the changes of another copy of this shared workbook that
        ''' this one lacks, with their author.</summary>
        Public Sub MergeWorkbook(ByVal Filename As Object)
            If Not MultiUserEditing Then Throw New System.Runtime.InteropServices.COMException("Only a shared workbook can be merged.")
            Dim oOther As XElement = XElement.Load(System.IO.Path.GetFullPath(CStr(Filename)))
            If Not CBool(Decode(If(CStr(oOther.Attribute("MultiUserEditing")), "False"))) Then Throw New System.Runtime.InteropServices.COMException("'" & CStr(Filename) & "' is not a shared copy of this workbook.")
            NotTracking = True
            Try
                For Each e In oOther.Elements("Change")
                    Dim oChange = CType(FromXml(e, Me), Change)
                    Dim sKey As String = e.ToString()
                    If KidsOf(Of Change)().Any(Function(c) c.ToXml().ToString() = sKey) Then Continue For
                    Kids.Add(oChange)
                    Dim oSheet = AllSheets.OfType(Of Worksheet)().FirstOrDefault(Function(w) String.Equals(w.Name, CStr(oChange.GetP("Sheet")), StringComparison.OrdinalIgnoreCase))
                    If oSheet IsNot Nothing Then oSheet.Range(CStr(oChange.GetP("Range"))).Value = oChange.GetP("NewValue")
                Next
            Finally
                NotTracking = False
            End Try
            Changed()
        End Sub

        Public Sub HighlightChangesOptions(Optional ByVal [When] As Object = Nothing, Optional ByVal Who As Object = Nothing, Optional ByVal Where As Object = Nothing)
            SetP("HighlightChanges.When", [When])
            SetP("HighlightChanges.Who", Who)
            SetP("HighlightChanges.Where", Where)
        End Sub

        Public Sub Activate()
            Dim oBooks As Workbooks = TryCast(Owner, Workbooks)
            If oBooks IsNot Nothing Then oBooks.Active = CType(Me, Workbook)
        End Sub

        Public Sub Save()
            ' A workbook never saved goes to the default folder under its own name.
            If pisFullName Is Nothing Then
                SaveAs(System.IO.Path.Combine(pioApplication.DefaultFilePath, Name & ".xlsx"))
            Else
                SaveAs(pisFullName)
            End If
        End Sub

        ''' <summary>Writes the workbook file; AccessMode xlShared (2) shares the workbook.</summary>
        Public Sub SaveAs(Optional ByVal Filename As Object = Nothing, Optional ByVal FileFormat As Object = Nothing, Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing, Optional ByVal ReadOnlyRecommended As Object = Nothing, Optional ByVal CreateBackup As Object = Nothing, Optional ByVal AccessMode As Object = Nothing)
            If Password IsNot Nothing Then SetP("Password", CStr(Password))
            If AccessMode IsNot Nothing AndAlso CInt(AccessMode) = XlSaveAsAccessMode.xlShared Then SetP("MultiUserEditing", True)
            If FileFormat IsNot Nothing Then SetP("FileFormat", CInt(FileFormat))
            pisFullName = System.IO.Path.GetFullPath(CStr(Filename))
            SyncSignatures()
            Props("Saved") = True
            ToXml().Save(pisFullName)
        End Sub

        ''' <summary>The items published as web pages (File, Save As, Web Page, Publish).</summary>
        Public ReadOnly Property PublishObjects As PublishObjects
            Get
                Return New PublishObjects(Me)
            End Get
        End Property

        Public Sub SaveCopyAs(ByVal Filename As String)
            SyncSignatures()
            ToXml().Save(System.IO.Path.GetFullPath(Filename))
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal Filename As Object = Nothing, Optional ByVal RouteWorkbook As Object = Nothing)
            ' With SaveChanges omitted, an unsaved workbook is closed without saving or asking,
            ' whereas Excel prompts the user; RouteWorkbook is ignored.
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) AndAlso Not Saved Then
                If Filename IsNot Nothing Then SaveAs(Filename) Else Save()
            End If
            Dim oBooks As Workbooks = TryCast(Owner, Workbooks)
            If oBooks IsNot Nothing Then oBooks.Remove(CType(Me, Workbook))
        End Sub

        Friend Overrides Sub Loaded()
            For Each oWindow In KidsOf(Of Window)()
                oWindow.Owner = Me
            Next
        End Sub
    End Class

    ''' <summary>A tracked change of a shared workbook: Who, When, Sheet, Range, NewValue.</summary>
    Public Class Change
        Inherits StandInObject
    End Class

    Public Class PublishObjects
        Inherits StandInObject

        Private ReadOnly pioBook As _Workbook

        Friend Sub New(ByVal book As _Workbook)
            pioBook = book
        End Sub

        Public Function Add(ByVal SourceType As XlSourceType, ByVal Filename As String, Optional ByVal Sheet As Object = Nothing, Optional ByVal Source As Object = Nothing, Optional ByVal HtmlType As Object = Nothing, Optional ByVal DivID As Object = Nothing, Optional ByVal Title As Object = Nothing) As PublishObject
            ' The new item is not kept, since the collection is built fresh on each access.
            ' Source, HtmlType, DivID and Title are ignored, so a range or chart cannot be
            ' published alone as it can in Excel.
            Return New PublishObject(pioBook, SourceType, Filename, If(Sheet Is Nothing, "", CStr(Sheet)))
        End Function
    End Class

    ''' <summary>A web page of the workbook or of one sheet. The page is written in the stand-in's workbook form;
    ''' a single sheet's page holds that sheet alone, without the sheet's custom properties.</summary>
    Public Class PublishObject
        Inherits StandInObject

        Private ReadOnly pioBook As _Workbook
        Private ReadOnly piSourceType As XlSourceType
        Private ReadOnly pisSheet As String

        Friend Sub New(ByVal book As _Workbook, ByVal sourceType As XlSourceType, ByVal fileName As String, ByVal sheet As String)
            pioBook = book
            piSourceType = sourceType
            pisSheet = sheet
            SetP("Filename", fileName)
        End Sub

        Public ReadOnly Property Filename As String
            Get
                Return CStr(GetP("Filename"))
            End Get
        End Property

        Public Sub Publish(Optional ByVal Create As Object = Nothing)
            Dim e As XElement = pioBook.ToXml()
            If piSourceType <> XlSourceType.xlSourceWorkbook Then
                For Each oSheet In e.Elements().Where(Function(x) x.Name.LocalName = "Worksheet" OrElse x.Name.LocalName = "Chart").ToList()
                    If Not String.Equals(CStr(oSheet.Attribute("Name")), pisSheet, StringComparison.OrdinalIgnoreCase) Then
                        oSheet.Remove()
                    Else
                        oSheet.Elements("CustomProperty").Remove()
                    End If
                Next
                e.SetAttributeValue("ActiveSheet", Nothing)
            End If
            e.Save(System.IO.Path.GetFullPath(Filename))
        End Sub
    End Class

    Public Class Workbook
        Inherits _Workbook
    End Class

    ''' <summary>A digital signature added to a workbook.</summary>
    Public Class WorkbookSignature
        Inherits StandInObject
    End Class

    ''' <summary>The workbook's built-in or custom document properties, as the late-bound collection of the object model.</summary>
    Public Class DocumentPropertyBag
        Implements IEnumerable

        Private ReadOnly pioBook As _Workbook
        Private ReadOnly pisPrefix As String

        Friend Sub New(ByVal book As _Workbook, ByVal prefix As String)
            pioBook = book
            pisPrefix = prefix
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As DocumentProperty
            Get
                Dim tProps = List()
                If TypeOf Index Is String Then
                    Dim o = tProps.FirstOrDefault(Function(p) String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If o Is Nothing Then Throw New ArgumentException("No document property named " & CStr(Index))
                    Return o
                End If
                Return tProps(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property

        Public Function Add(ByVal Name As String, ByVal LinkToContent As Boolean, Optional ByVal Type As Object = Nothing, Optional ByVal Value As Object = Nothing, Optional ByVal LinkSource As Object = Nothing) As DocumentProperty
            pioBook.SetP(pisPrefix & Name, Value)
            ' LinkToContent and LinkSource are ignored, and a property added without Type reads
            ' back as 4 (text). Office requires Type when the property is not linked to content.
            If Type IsNot Nothing Then pioBook.SetP(pisPrefix.TrimEnd("."c) & "Type." & Name, CInt(Type))
            Return Item(Name)
        End Function

        Private Function List() As List(Of DocumentProperty)
            Dim sTypes As String = pisPrefix.TrimEnd("."c) & "Type."
            Return pioBook.Props.Where(Function(kv) kv.Key.StartsWith(pisPrefix, StringComparison.OrdinalIgnoreCase)).Select(Function(kv) New DocumentProperty With {.Name = kv.Key.Substring(pisPrefix.Length), .Value = kv.Value, .Type = CInt(pioBook.GetP(sTypes & kv.Key.Substring(pisPrefix.Length), 4))}).ToList()
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
    End Class

    Public Class Window
        Inherits StandInObject

        Public Property Caption As Object
            Get
                Dim oBook As _Workbook = TryCast(Owner, _Workbook)
                Return GetP("Caption", If(oBook Is Nothing, "", oBook.Name))
            End Get
            Set(ByVal value As Object)
                SetP("Caption", value)
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return CBool(GetP("Visible", True))
            End Get
            Set(ByVal value As Boolean)
                SetP("Visible", value)
            End Set
        End Property

        Public Property WindowState As XlWindowState
            Get
                Return CType(GetP("WindowState", XlWindowState.xlNormal), XlWindowState)
            End Get
            Set(ByVal value As XlWindowState)
                SetP("WindowState", CInt(value))
            End Set
        End Property

        Public Property Zoom As Object
            Get
                Return GetP("Zoom", 100.0)
            End Get
            Set(ByVal value As Object)
                SetP("Zoom", value)
            End Set
        End Property

        Public Property View As XlWindowView
            Get
                Return CType(GetP("View", XlWindowView.xlNormalView), XlWindowView)
            End Get
            Set(ByVal value As XlWindowView)
                SetP("View", CInt(value))
            End Set
        End Property

        Public Property FreezePanes As Boolean
            Get
                Return CBool(GetP("FreezePanes", False))
            End Get
            Set(ByVal value As Boolean)
                SetP("FreezePanes", value)
            End Set
        End Property

        Public Property Split As Boolean
            Get
                Return CBool(GetP("Split", False))
            End Get
            Set(ByVal value As Boolean)
                SetP("Split", value)
            End Set
        End Property

        Public Property SplitColumn As Integer
            Get
                Return CInt(GetP("SplitColumn", 0))
            End Get
            Set(ByVal value As Integer)
                SetP("SplitColumn", value)
            End Set
        End Property

        Public Property SplitRow As Integer
            Get
                Return CInt(GetP("SplitRow", 0))
            End Get
            Set(ByVal value As Integer)
                SetP("SplitRow", value)
            End Set
        End Property

        Public Property ScrollColumn As Integer
            Get
                Return CInt(GetP("ScrollColumn", 1))
            End Get
            Set(ByVal value As Integer)
                SetP("ScrollColumn", value)
            End Set
        End Property

        Public Property ScrollRow As Integer
            Get
                Return CInt(GetP("ScrollRow", 1))
            End Get
            Set(ByVal value As Integer)
                SetP("ScrollRow", value)
            End Set
        End Property

        Friend Overrides Sub SetP(ByVal key As String, ByVal value As Object)
            MyBase.SetP(key, value)
            Dim oBook As _Workbook = TryCast(Owner, _Workbook)
            If oBook IsNot Nothing Then oBook.Changed()
        End Sub
    End Class

    Public Class Windows
        Implements IEnumerable

        Private ReadOnly pioWindows As List(Of Window)

        Friend Sub New(ByVal windows As List(Of Window))
            pioWindows = windows
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Window
            Get
                ' Only a number is taken here. Excel also accepts a window caption, which here
                ' goes through CInt and fails unless it reads as a number.
                Return pioWindows(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return pioWindows.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioWindows.GetEnumerator()
        End Function
    End Class

End Namespace
