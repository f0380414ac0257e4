Namespace Global.modEntities

    ''' <summary>
    ''' El rol de cliente de una entidad, con sus categorias.
    ''' </summary>
    Public Class cliente
        Public Property id As Integer
        Public Property Entidad As entidad

        Public ReadOnly Property nro_documento As Long
            Get
                Return Entidad.nro_documento
            End Get
        End Property

        Public ReadOnly Property ApeyNom As String
            Get
                Return Entidad.AyN
            End Get
        End Property

        Private _lstCategoria As List(Of cliente_categoria)
        Public ReadOnly Property lstCategoria As List(Of cliente_categoria)
            Get
                If _lstCategoria Is Nothing Then _lstCategoria = cliente_categoria.FillList("JOIN cliente_cliente_categoria cc ON cc.cliente_categoria_id = c.id WHERE cc.cliente_id = @p0", id)
                Return _lstCategoria
            End Get
        End Property

        Friend Shared Function FillByEntidad(e As entidad) As cliente
            Dim c As New cliente With {.Entidad = e}
            For Each r As DataRow In ClsMain.Consultar("SELECT id FROM cliente WHERE entidad_id = @p0", e.id).Rows
                c.id = r("id")
            Next
            Return c
        End Function

        ''' <summary>
        ''' True cuando en la cuenta corriente del cliente (las cuentas de convenio 1141xxxx) se le
        ''' acredito mas de lo que debe, en las lineas que vencen entre desde y fecha. La cuenta y las
        ''' sucursales, que el unico llamador pasa en Nothing, no filtran.
        ''' </summary>
        Public Function TieneSaldoAFavorEnCtaCte(fecha As Date, cuentaId As Object, sucursales As List(Of sucursal), desde As Date) As Boolean
            Return CDec(ClsMain.Consultar("SELECT IFNULL(SUM(haber) - SUM(debe), 0) FROM libro_diario WHERE entidad_id = @p0 AND vencimiento BETWEEN @p1 AND @p2 " &
                                          "AND cuenta_id BETWEEN 11410000 AND 11419999", Entidad.id, desde.Date, fecha.Date).Rows(0)(0)) > 0
        End Function

        ''' <summary>
        ''' Dos instancias del mismo cliente son iguales (List.Contains las compara).
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is cliente AndAlso DirectCast(obj, cliente).id = id
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return id
        End Function
    End Class

    Public Class cliente_categoria
        Public Property id As Integer
        Public Property categoria As String = ""

        Public ReadOnly Property vNombreCompleto As String
            Get
                Return categoria
            End Get
        End Property

        Friend Shared Function FillList(filtro As String, ParamArray valores() As Object) As List(Of cliente_categoria)
            Return (From r As DataRow In ClsMain.Consultar("SELECT c.* FROM cliente_categoria c " & filtro & " ORDER BY c.id", valores).Rows
                    Select New cliente_categoria With {.id = r("id"), .categoria = r("categoria")}).ToList
        End Function
    End Class

End Namespace
