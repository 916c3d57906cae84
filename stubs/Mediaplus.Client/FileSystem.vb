' Stand-in for the e-learning client program that loads these plug-ins: copies exercise files and empties folders.
Namespace Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

    Public Class FileInfos
        Public ReadOnly Property SourceName As String
        Public ReadOnly Property DestinationName As String

        Public Sub New(ByVal sourceName As String, ByVal destinationName As String)
            Me.SourceName = sourceName
            Me.DestinationName = destinationName
        End Sub
    End Class

    Public Class FolderInfos
        Public Property SourceFolder As String
        Public Property DestinationFolder As String
        Public ReadOnly Property FileInfosList As New List(Of FileInfos)
    End Class

    Public NotInheritable Class FileSystem

        Private Sub New()
        End Sub

        ''' <summary>Copies each listed file, renamed, into the destination folder (made when missing), overwriting;
        ''' with no file listed, copies every file of the source folder.</summary>
        Public Shared Sub FileCopy(ByVal folders As FolderInfos)
            Directory.CreateDirectory(folders.DestinationFolder)
            If folders.FileInfosList.Count = 0 Then
                For Each sFile As String In Directory.GetFiles(folders.SourceFolder)
                    File.Copy(sFile, Path.Combine(folders.DestinationFolder, Path.GetFileName(sFile)), True)
                Next
            End If
            For Each oFile As FileInfos In folders.FileInfosList
                File.Copy(Path.Combine(folders.SourceFolder, oFile.SourceName), Path.Combine(folders.DestinationFolder, oFile.DestinationName), True)
            Next
        End Sub

        ''' <summary>Deletes every file and folder inside the folder; the folder itself stays.</summary>
        Public Shared Sub EmptyTheFolder(ByVal folder As String)
            If Not Directory.Exists(folder) Then Return
            For Each sFile As String In Directory.GetFiles(folder)
                File.Delete(sFile)
            Next
            For Each sFolder As String In Directory.GetDirectories(folder)
                Directory.Delete(sFolder, True)
            Next
        End Sub

    End Class

End Namespace
