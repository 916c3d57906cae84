' Stand-in for the e-learning client program that loads these plug-ins: the strings that ship with a part,
' read from its Data/Resources.xml (shared <string name=…> elements, and <unit name=…> elements holding a
' unit's own strings).
Imports System.Xml

Namespace Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

    Public Class ResourceManager

        Private ReadOnly pioShared As New Dictionary(Of String, String)
        Private ReadOnly pioUnit As New Dictionary(Of String, String)

        ''' <summary>Reads the shared strings of the file and, when unitName is given, that unit's own.</summary>
        Public Sub New(ByVal file As String, Optional ByVal unitName As String = Nothing)
            Dim oDocument As New XmlDocument
            oDocument.Load(file)
            Read(oDocument.SelectNodes("/resources/string"), pioShared)
            If unitName IsNot Nothing Then
                Read(oDocument.SelectNodes("/resources/unit[@name='" & unitName & "']/string"), pioUnit)
            End If
        End Sub

        Private Shared Sub Read(ByVal nodes As XmlNodeList, ByVal values As Dictionary(Of String, String))
            For Each oNode As XmlElement In nodes
                values(oNode.GetAttribute("name")) = oNode.InnerText
            Next
        End Sub

        Public Function GetStringValue(ByVal key As String) As String
            If pioUnit.ContainsKey(key) Then Return pioUnit(key)
            Return GetBaseStringValue(key)
        End Function

        Public Function GetBaseStringValue(ByVal key As String) As String
            If Not pioShared.ContainsKey(key) Then Throw New KeyNotFoundException("Resource not found: " & key)
            Return pioShared(key)
        End Function

        ''' <summary>A string value, read as GetStringValue reads it.</summary>
        Public Function GetTypedStringValue(ByVal key As String) As String
            Return GetStringValue(key)
        End Function

        Public ReadOnly Property ApplicationProcessName As String
            Get
                Return GetStringValue("ApplicationProcessName")
            End Get
        End Property

        Public ReadOnly Property HtmlWellDone As String
            Get
                Return GetStringValue("HtmlWellDone")
            End Get
        End Property

        Public ReadOnly Property JalralorExerciseFolder As String
            Get
                Return GetStringValue("JalralorExercise_Folder")
            End Get
        End Property

    End Class

End Namespace

Namespace Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

    ''' <summary>The strings of one unit.</summary>
    Public Class ResourceManager
        Inherits V1.ResourceManager

        Public Sub New(ByVal file As String, ByVal unitName As String)
            MyBase.New(file, unitName)
        End Sub

    End Class

End Namespace
