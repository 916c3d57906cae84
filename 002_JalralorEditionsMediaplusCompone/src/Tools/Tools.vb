' Helpers for an Excel add-in. Common checks cells and workbooks: whether a formula evaluates to
' an error, whether a cell holds an error value, and whether the workbook exposes a readable last
' print date. It also adapts dot decimals to the current culture. OfficeTheme reads an Office
' theme into a nested array, compares two such arrays, and checks a theme against a fixed set of
' colors and fonts. Each function opens a trace with TraceHelp.DebutTrace and closes it with
' FinTrace on each exit, including error paths. OfficeTheme functions wrap unexpected exceptions
' into WindowsApplicationException with a number from enuExceptionNumber, and let an already
' wrapped one pass through.
Option Explicit On
Option Infer Off

Imports Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Common

Namespace Tools
#Region " Classe Common "

    Public Class Common

#Region " Methodes sur les formules "

        ''' <summary>
        ''' Méthode permettant de tester si la plage contient une formule invalide
        ''' </summary>
        Public Function isErrorFormula(ByVal oRange As Range, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Boolean

            Dim oWorkSheet As Worksheet = oRange.Worksheet
            Dim sFormula As String = ""

            TraceHelp.DebutTrace(Me.GetType.ToString, "isErrorFormula")

            ' Only a cell holding a formula is tested. A constant or empty cell returns False
            ' without any evaluation.
            If CBool(oRange.HasFormula) Then

                ' Only the first "=" is removed (start 1, count 1), so "=A1=B1" becomes "A1=B1"
                ' and inner comparisons survive. FormulaLocal gives the formula with the user's
                ' local function names and separators.
                sFormula = Replace(oRange.FormulaLocal.ToString, "=", "", 1, 1)

                ' The formula text is wrapped in the function name read under the resource key
                ' IsErrorFormula and evaluated on the cell's worksheet. For example, "=SUM(A1:A3)"
                ' becomes name(SUM(A1:A3)). A non-Boolean result, such as the error code Evaluate
                ' returns for an unparsable expression, falls through to False.
                If TypeOf (oWorkSheet.Evaluate(resources.GetStringValue("IsErrorFormula") & "(" & sFormula & ")")) Is Boolean Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "isErrorFormula", "IsErrorFormula")
                    ' The same expression is evaluated a second time to get the value, because the
                    ' first call only checked its type.
                    Return CBool(oWorkSheet.Evaluate(resources.GetStringValue("IsErrorFormula") & "(" & sFormula & ")"))
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "isErrorFormula", "False")
                    Return False
                End If

            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "isErrorFormula", "False")
                Return False
            End If

        End Function

        ''' <summary>
        ''' Méthode permettant de tester si une valeur contient une erreur
        ''' </summary>
        Public Function isErrorValue(ByVal oRange As Range) As Boolean

            Dim oValue As Object

            TraceHelp.DebutTrace(Me.GetType.ToString, "isErrorValue")

            Try
                ' The function returns True when reading Value raises an exception or yields an error code.
                oValue = oRange.Value
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "isErrorValue", "True")
                Return True
            End Try

            ' Numeric cells come back from interop as Double, so an Integer is taken as an Excel
            ' error code. An empty cell (Nothing) or a multi-cell range (a 2-D array) yields
            ' False.
            If TypeOf oValue Is Integer Then
                TraceHelp.FinTrace(Me.GetType.ToString, "isErrorValue", "True")
                Return True
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "isErrorValue", "False")
            Return False

        End Function

        ''' <summary>
        ''' Méthode permettant de tester si le classeur vient d'ouvrir l'aperçu avant impression
        ''' </summary>
        Public Function isPrintViewActive(ByVal oWorkbook As Workbook) As Boolean

            TraceHelp.DebutTrace(Me.GetType.ToString, "isPrintViewActive")

            Try

                Dim objGetType As System.Type
                ' BuiltinDocumentProperties is a late-bound COM collection, so its item and value
                ' members are reached through reflection rather than typed calls.
                objGetType = oWorkbook.BuiltinDocumentProperties.GetType
                Dim objDateAppel As Object
                Dim sDateAppel As String

                ' Any failure in these two reads leads to the Catch and gives False. This includes
                ' a missing property, an unreadable value, or a Nothing value whose ToString
                ' throws. Only a readable last print date gives True.
                objDateAppel = objGetType.InvokeMember("item", Reflection.BindingFlags.Default Or Reflection.BindingFlags.GetProperty Or Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance, Nothing, oWorkbook.BuiltinDocumentProperties, New Object() {"Last Print Date"})
                sDateAppel = objDateAppel.GetType.InvokeMember("value", Reflection.BindingFlags.GetProperty Or Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance, Nothing, objDateAppel, New Object() {}).ToString

            Catch
                TraceHelp.FinTrace(Me.GetType.ToString, "isPrintViewActive", "False")
                Return False
            End Try

            TraceHelp.FinTrace(Me.GetType.ToString, "isPrintViewActive", "True")
            Return True

        End Function

#End Region

        ''' <summary>
        ''' Every dot is replaced, not just the first, with the current culture's decimal separator.
        ''' Under a comma culture, "3.14" becomes "3,14" and "1.234.5" becomes "1,234,5". No parsing
        ''' or validation is done.
        ''' </summary>
        Public Function convertDecimalSeparator(ByVal sDecimalNumber As String) As String

            Dim sDecimalForm As String = ""

            TraceHelp.DebutTrace(Me.GetType.ToString, "convertDecimalSeparator")

            sDecimalForm = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

            ' The trace records the input value, not the converted result.
            TraceHelp.FinTrace(Me.GetType.ToString, "convertDecimalSeparator", "sDecimalNumber : " & sDecimalNumber)

            Return sDecimalNumber.Replace(".", sDecimalForm)

        End Function

    End Class

#End Region

#Region " Classe OfficeTheme "

    Public Class OfficeTheme

#Region " Declarations "

        Dim pioOfficeTheme As Array = Nothing

#End Region

#Region " Enumerations "

        'Enumeration pour les numéros d'erreurs
        Friend Enum enuExceptionNumber
            ''' <summary>
            ''' Error numbers set on the WindowsApplicationException thrown when the matching
            ''' function fails.
            ''' </summary>
            OfficeTheme_isEqualArrayPropertiesTheme_Error = 2005816
            OfficeTheme_isMedianTheme_Error = 2005817
            OfficeTheme_PropertyTheme_Error = 2005818
        End Enum

#End Region

#Region " Proprietes "

        ''' <summary>
        ''' Default indexer: themes(oTheme) returns the three-slot array built by PropertyTheme,
        ''' reading the theme afresh on each access.
        ''' </summary>
        Default Public ReadOnly Property getPropertiesTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Array
            Get
                Return PropertyTheme(oTheme)
            End Get
        End Property

#End Region

#Region " Fonctions "

        ''' <summary>
        ''' Fonction permettant de vérifier si deux tableaux de propriétés de thèmes sont égaux
        ''' </summary>
        ''' <param name="tarray1">Tableau des propriétés du thème</param>
        ''' <param name="tArray2">Tableau des propriétés du thème</param>
        Public Function isEqualArrayPropertiesTheme(ByVal tarray1 As Array, ByVal tArray2 As Array) As Boolean

            TraceHelp.DebutTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme")

            Try

                ' Slot 0 holds the 12 theme colors, and slots 1 and 2 hold the first three major
                ' and minor font names, matching PropertyTheme's layout. The extra trailing entry
                ' of each inner array from PropertyTheme is not compared.
                For i As Integer = 0 To 2
                    If i = 0 Then
                        For j As Integer = 0 To 11
                            ' Values are compared as strings, and the first difference returns
                            ' False at once.
                            If CType(tarray1.GetValue(i), Array).GetValue(j).ToString <> CType(tArray2.GetValue(i), Array).GetValue(j).ToString Then
                                TraceHelp.FinTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme", "False")
                                Return False
                            End If
                        Next
                    Else
                        For j As Integer = 0 To 2
                            If CType(tarray1.GetValue(i), Array).GetValue(j).ToString <> CType(tArray2.GetValue(i), Array).GetValue(j).ToString Then
                                TraceHelp.FinTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme", "False")
                                Return False
                            End If
                        Next
                    End If
                Next

            Catch eApp As Exceptions.WindowsApplicationException
                ' An exception that is already wrapped is rethrown unchanged, so its error number
                ' is kept.
                TraceHelp.FinTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme")
                Throw
            Catch ex As Exception
                ' Any other failure is wrapped with error number 2005816 and logged before being
                ' thrown. Examples are an array with fewer slots, or a Nothing entry whose
                ' ToString throws.
                Dim eApp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isEqualArrayPropertiesTheme de la classe Tools", ex)
                eApp.ErrorNumber = enuExceptionNumber.OfficeTheme_isEqualArrayPropertiesTheme_Error
                Trace.TraceError("Error : " & eApp.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme")
                Throw eApp
            End Try

            TraceHelp.FinTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme", "True")
            Return True

        End Function

        ''' <summary>
        ''' Fonction permettant de vérifier si le thême du classeur est le thème median 
        ''' </summary>
        Public Function isMedianTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Boolean

            Dim icouleurPropertiesTheme As Integer()
            Dim tabText As String()
            Dim tabTextTheme As String()

            ' Expected RGB values of theme colors 1 to 12, in index order. Entry i is compared
            ' with Colors(i + 1).
            icouleurPropertiesTheme = {0, _
                                       16777215, _
                                       5594999, _
                                       12836331, _
                                       13809300, _
                                       4686045, _
                                       8498085, _
                                       6075096, _
                                       10332027, _
                                       9211030, _
                                       1423095, _
                                       279664}

            ' Expected names for font language indices 1 to 3. Only the first is non-empty, so the
            ' other two slots must have empty names to match.
            tabText = {"Tw Cen MT", _
                       "", _
                       ""}

            ' This assigns the same array reference, so the minor fonts are checked against
            ' exactly the same names as the major fonts.
            tabTextTheme = tabText

            TraceHelp.DebutTrace(Me.GetType.ToString, "isMedianTheme")

            Try

                ' The index is offset by one because Office theme indices start at 1. Colors are
                ' checked first, then major fonts, then minor fonts, and the first mismatch
                ' returns False.
                For i As Integer = 0 To 11
                    If oTheme.ThemeColorScheme.Colors(CType((i + 1), Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB <> icouleurPropertiesTheme(i) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme", "False")
                        Return False
                    End If
                Next
                For i As Integer = 0 To 2
                    If oTheme.ThemeFontScheme.MajorFont.Item(CType((i + 1), Microsoft.Office.Core.MsoFontLanguageIndex)).Name <> tabText(i) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme", "False")
                        Return False
                    End If
                Next
                For i As Integer = 0 To 2
                    If oTheme.ThemeFontScheme.MinorFont.Item(CType((i + 1), Microsoft.Office.Core.MsoFontLanguageIndex)).Name <> tabTextTheme(i) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme", "False")
                        Return False
                    End If
                Next

            Catch eApp As Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme")
                Throw
            Catch ex As Exception
                ' Any other failure is wrapped with error number 2005817 and logged, for example
                ' when a theme index cannot be read.
                Dim eApp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isMedianTheme de la classe Tools", ex)
                eApp.ErrorNumber = enuExceptionNumber.OfficeTheme_isMedianTheme_Error
                Trace.TraceError("Error : " & eApp.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme")
                Throw eApp
            End Try

            TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme", "True")
            Return True

        End Function

        ''' <summary>
        ''' Fonction permettant de renvoyer les propriétés du thême
        ''' </summary>
        Private Function PropertyTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Array

            ' VB sizes arrays by upper bound, so this array holds 13 strings and the font arrays
            ' hold 4. Only indices 0 to 11 and 0 to 2 are filled, so the last slot of each stays
            ' Nothing.
            Dim icouleurPropertiesTheme(12) As String
            Dim tabMajorFont(3) As String
            Dim tabMinorFont(3) As String

            TraceHelp.DebutTrace(Me.GetType.ToString, "PropertyTheme")

            Try

                ' The loop counter is typed as the enum but starts at 0 to index the array. i + 1
                ' converts it to the 1-based Office index, so slot 0 receives Colors(1) and slot
                ' 11 receives Colors(12).
                For i As Microsoft.Office.Core.MsoThemeColorSchemeIndex = 0 To 11
                    ' The RGB value is stored as text, which is the form
                    ' isEqualArrayPropertiesTheme compares with ToString.
                    icouleurPropertiesTheme(i) = oTheme.ThemeColorScheme.Colors(CType((i + 1), Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB.ToString
                Next

                For i As Microsoft.Office.Core.MsoFontLanguageIndex = 0 To 2
                    tabMajorFont(i) = oTheme.ThemeFontScheme.MajorFont.Item(CType((i + 1), Microsoft.Office.Core.MsoFontLanguageIndex)).Name()
                Next

                For i As Microsoft.Office.Core.MsoFontLanguageIndex = 0 To 2
                    tabMinorFont(i) = oTheme.ThemeFontScheme.MinorFont.Item(CType((i + 1), Microsoft.Office.Core.MsoFontLanguageIndex)).Name()
                Next

                Dim tArray As Array

                ' The outer array is of Object so it can hold the three string arrays: 0 for
                ' colors, 1 for major font names, 2 for minor font names.
                tArray = Array.CreateInstance(GetType(Object), 3)
                tArray.SetValue(icouleurPropertiesTheme, 0)
                tArray.SetValue(tabMajorFont, 1)
                tArray.SetValue(tabMinorFont, 2)

                TraceHelp.FinTrace(Me.GetType.ToString, "PropertyTheme", "tArray")

                Return tArray

            Catch eApp As Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "PropertyTheme")
                Throw
            Catch ex As Exception
                ' A failure is wrapped with error number 2005818 and logged, and callers of
                ' getPropertiesTheme receive this exception.
                Dim eApp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction PropertyTheme de la classe Tools", ex)
                eApp.ErrorNumber = enuExceptionNumber.OfficeTheme_PropertyTheme_Error
                Trace.TraceError("Error : " & eApp.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "PropertyTheme")
                Throw eApp
            End Try

        End Function

#End Region

    End Class

#End Region

End Namespace
