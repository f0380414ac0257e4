Imports modEntities

Partial Public Class ClsConvenios

#Region "Tarjetas y compania financiera"
    Public Sub ArchivoNaranja(vto As Date, ByRef errores As Integer, lote As Integer)
        Throw New NotImplementedException("Issue 8: archivos de tarjetas y compania financiera")
    End Sub

    Public Sub GenerarArchivoCABAL(vto As Date, ByRef errores As Integer, ByRef mjErr As String, dgv As DataGridView)
        Throw New NotImplementedException("Issue 8: archivos de tarjetas y compania financiera")
    End Sub

    Public Sub GenerarArchivoTarjetaCredito(vto As Date, ByRef errores As Integer, ByRef mjErr As String, dgv As DataGridView)
        Throw New NotImplementedException("Issue 8: archivos de tarjetas y compania financiera")
    End Sub

    Public Sub GenerarExcelCompaniaFinanciera(vto As Date, ByRef errores As Integer, ByRef mjErr As String, dgv As DataGridView)
        Throw New NotImplementedException("Issue 8: archivos de tarjetas y compania financiera")
    End Sub

    Public Function ArchTarjetaCreditoNBCH(vto As Date) As Integer
        Throw New NotImplementedException("Issue 8: archivos de tarjetas y compania financiera")
    End Function
#End Region

End Class
