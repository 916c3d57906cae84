Namespace Tools
    ''' <summary>
    ''' The user's PowerPoint settings read in PreInit (recent folders, screen tips), kept so that
    ''' TestComplete can put them back.
    ''' </summary>
    Public Class UserParameters
        Public Property OldDefaultPath As String = ""
        Public Property OldSoundPath As String = ""
        Public Property OldMultimediaPath As String = ""
        Public Property OldPicturePath As String = ""
        Public Property OldTemplatePath As String = ""
        Public Property DisplayToolTips As String = ""
    End Class
End Namespace
