Imports modEntities

Partial Public Class ClsConvenios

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

End Class
