' Stand-in for the maker's logging library (Calrevel.Common.Logging), which can't be had here.
' It writes each message to Trace, where a caller's listener sees it.
Namespace Calrevel.Common.Logging

    Public Class Config

        Public Shared Sub LogMessage(ByVal category As String, ByVal message As String, ByVal data As Object)
            Trace.WriteLine(message, category)
        End Sub

    End Class

End Namespace
