' Stand-in for Enterprise Library's Validation block (Microsoft.Practices.EnterpriseLibrary.
' Validation), which no registry serves: the results that a validation collects.
Namespace Microsoft.Practices.EnterpriseLibrary.Validation

    Public Class ValidationResult
        Public ReadOnly Message As String

        Public Sub New(ByVal message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class ValidationResults
        Inherits List(Of ValidationResult)
    End Class

End Namespace
