' Holds three user settings as plain read/write properties over private fields, with no validation
' or side effects: a previous file path, a tooltip setting kept as text, and an Excel comment
' display mode.
Namespace Tools

    Public Class UserParameters

#Region "Variables privées"

        Private pisOldFilePath As String = ""
        Private pisShowToolTips As String = ""
        ''' <summary>
        ''' Not initialised, so CommentStatus returns the enum's zero value until it is set.
        ''' </summary>
        Private pieCommentStatus As Microsoft.Office.Interop.Excel.XlCommentDisplayMode

#End Region

#Region "Property"
        Public Property OldFilePath() As String
            Get
                Return pisOldFilePath
            End Get
            Set(ByVal value As String)
                pisOldFilePath = value
            End Set
        End Property

        ''' <summary>
        ''' ShowToolTips is a String, not a Boolean, so callers decide which text means on or off.
        ''' </summary>
        Public Property ShowToolTips() As String
            Get
                Return pisShowToolTips
            End Get
            Set(ByVal value As String)
                pisShowToolTips = value
            End Set
        End Property

        Public Property CommentStatus() As Microsoft.Office.Interop.Excel.XlCommentDisplayMode
            Get
                Return pieCommentStatus
            End Get
            Set(ByVal value As Microsoft.Office.Interop.Excel.XlCommentDisplayMode)
                pieCommentStatus = value
            End Set
        End Property

#End Region

    End Class

End Namespace
