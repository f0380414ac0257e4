Imports modEntities

Partial Public Class ClsConvenios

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

End Class
