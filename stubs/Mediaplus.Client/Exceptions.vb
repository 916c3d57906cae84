' Stand-in for the e-learning client program that loads these plug-ins: its exception types.
Namespace Global.Jalralor.Editions.Common.Exceptions

    Public Class BaseException
        Inherits Exception

        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class WindowsApplicationException
        Inherits BaseException

        Public Property ErrorNumber As Integer

        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

End Namespace
