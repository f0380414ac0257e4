' Stand-in for Telerik's commercial Reporting controls, written for this project (no registry serves them).
Namespace Telerik.Reporting

    ''' <summary>A plain report: a title and the rows to show.</summary>
    Public Class Report
        Inherits System.ComponentModel.Component

        Public Property Name As String
        Public Property DocumentName As String
        Public Property DataSource As Object
    End Class

End Namespace
