Imports modEntities

''' <summary>
''' Busca las cuotas pendientes de un convenio y genera el archivo de cobranza que su banco o
''' tarjeta espera.
''' </summary>
Public Class ClsConvenios
    Inherits ClsMain

    Public Enum CategoriaNBCH
        SC
        CC
    End Enum

    Private _lstLibroDiario As List(Of libro_diario)
    Public Property lstLibroDiario As List(Of libro_diario)
        Get
            If _lstLibroDiario Is Nothing Then _lstLibroDiario = New List(Of libro_diario)
            Return _lstLibroDiario
        End Get
        Set(value As List(Of libro_diario))
            _lstLibroDiario = value
        End Set
    End Property

    Private _lstLibroDiarioErrores As List(Of libro_diario)
    Public Property lstLibroDiarioErrores As List(Of libro_diario)
        Get
            If _lstLibroDiarioErrores Is Nothing Then _lstLibroDiarioErrores = New List(Of libro_diario)
            Return _lstLibroDiarioErrores
        End Get
        Set(value As List(Of libro_diario))
            _lstLibroDiarioErrores = value
        End Set
    End Property

    Public Property LibroDiario As libro_diario

    Public Sub CuentaCorriente(fecha As Date, cuentaId As Integer, incluirConciliados As Boolean, categorias As List(Of Integer))
        Throw New NotImplementedException("Issue 5: FrmConvenio, busqueda y grilla")
    End Sub

#Region "Banco de Corrientes, Nacion y NBCH"
    Public Function ArchBancoCtesDA(vto As Date, ByRef errores As Integer, ByRef mjErr As String) As Integer
        Throw New NotImplementedException("Issue 6: archivos Banco de Corrientes, Nacion y NBCH")
    End Function

    Public Function ArchBancoCtesDD(fechaGen As Date, ByRef errores As Integer, ByRef mjErr As String) As Integer
        Throw New NotImplementedException("Issue 6: archivos Banco de Corrientes, Nacion y NBCH")
    End Function

    Public Sub ArchBcoNacionDirecto(vto As Date, ByRef errores As Integer, lote As Integer)
        Throw New NotImplementedException("Issue 6: archivos Banco de Corrientes, Nacion y NBCH")
    End Sub

    Public Sub ArchBcoNacionInteligente(vto As Date, ByRef errores As Integer, sec As Integer)
        Throw New NotImplementedException("Issue 6: archivos Banco de Corrientes, Nacion y NBCH")
    End Sub

    Public Function ArchNBCHDD(vto As Date, sinCbu As List(Of cliente), vto2 As Date) As Integer
        Throw New NotImplementedException("Issue 6: archivos Banco de Corrientes, Nacion y NBCH")
    End Function

    Public Function ArchNBCHDA_NuevoFormato(vto As Date, cat As CategoriaNBCH, codigoConvenio As String, sinCbu As List(Of cliente)) As Integer
        Throw New NotImplementedException("Issue 6: archivos Banco de Corrientes, Nacion y NBCH")
    End Function
#End Region

#Region "Banco Rio, Entre Rios, Patagonia, MACRO, Galicia, Comafi"
    Public Sub ArchivoBcoRioDebitoDirecto(vto As Date, ByRef errores As Integer, lote As Integer)
        Throw New NotImplementedException("Issue 7: archivos Rio, Entre Rios, Patagonia, MACRO, Galicia, Comafi")
    End Sub

    Public Sub ArchivoBcoEntreRios(vto As Date, ByRef errores As Integer, lote As Integer)
        Throw New NotImplementedException("Issue 7: archivos Rio, Entre Rios, Patagonia, MACRO, Galicia, Comafi")
    End Sub

    Public Sub ArchivoBcoPatagonia(vto As Date, ByRef errores As Integer, lote As Integer)
        Throw New NotImplementedException("Issue 7: archivos Rio, Entre Rios, Patagonia, MACRO, Galicia, Comafi")
    End Sub

    Public Sub GenerarArchivoMacro(vto As Date, ByRef errores As Integer, lote As Integer)
        Throw New NotImplementedException("Issue 7: archivos Rio, Entre Rios, Patagonia, MACRO, Galicia, Comafi")
    End Sub

    Public Sub GenerarArchivoGalicia(vto As Date, ByRef errores As Integer, sec As Integer)
        Throw New NotImplementedException("Issue 7: archivos Rio, Entre Rios, Patagonia, MACRO, Galicia, Comafi")
    End Sub

    Public Sub GenerarArchivoComafi(vto As Date, ByRef errores As Integer, lote As Integer)
        Throw New NotImplementedException("Issue 7: archivos Rio, Entre Rios, Patagonia, MACRO, Galicia, Comafi")
    End Sub
#End Region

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
