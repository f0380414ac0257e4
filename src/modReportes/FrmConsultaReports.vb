Imports modEntities

Namespace Global.modReportes

    ''' <summary>
    ''' Ventana que muestra un reporte.
    ''' </summary>
    Public Class FrmConsultaReports
        Inherits Form

        Friend ReportViewer1 As Telerik.ReportViewer.WinForms.ReportViewer

        Public Sub New()
            Throw New NotImplementedException("Issue 6: archivos Banco de Corrientes, Nacion y NBCH")
        End Sub

    End Class

    Public Class rptArchivoConvenioConBancos
        Inherits Telerik.Reporting.Report

        Public Sub New(sesion As ClsVariablesSesion)
            Throw New NotImplementedException("Issue 6: archivos Banco de Corrientes, Nacion y NBCH")
        End Sub

        Public Sub CargarDatos(lst As List(Of libro_diario), convenio As String, fechaGeneracion As Date, fechaVtoBanco As Date, cantidadLineas As Integer)
        End Sub
    End Class

    Public Class rptArchivoConvenioConBancoNacionInteligente
        Inherits Telerik.Reporting.Report

        Public Sub New(sesion As ClsVariablesSesion)
            Throw New NotImplementedException("Issue 6: archivos Banco de Corrientes, Nacion y NBCH")
        End Sub

        Public Sub CargarDatos(lst As List(Of libro_diario), convenio As String, fechaGeneracion As Date, cantidadLineas As Integer, fechaVto As Date)
        End Sub
    End Class

End Namespace
