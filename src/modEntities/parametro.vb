Namespace Global.modEntities

    ''' <summary>
    ''' Valores guardados por clave.
    ''' </summary>
    Public Class parametro

        ''' <summary>
        ''' Lee el valor de la clave; si no existe la guarda con el valor por defecto y lo devuelve.
        ''' </summary>
        Public Shared Function GetValor(clave As String, valorPorDefecto As String, descripcion As String) As String
            Dim DT As DataTable = ClsMain.Consultar("SELECT valor FROM parametro WHERE clave = @p0", clave)
            If DT.Rows.Count > 0 Then Return CStr(ClsMain.Nz(DT.Rows(0)("valor")))
            ClsMain.Ejecutar(Nothing, "INSERT INTO parametro (clave, valor, descripcion) VALUES (@p0, @p1, @p2)", clave, valorPorDefecto, descripcion)
            Return valorPorDefecto
        End Function

    End Class

End Namespace
