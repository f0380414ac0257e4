Imports modEntities

''' <summary>
''' Busca las cuotas pendientes de un convenio y genera el archivo de cobranza que su banco o
''' tarjeta espera.
''' </summary>
Partial Public Class ClsConvenios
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

    ''' <summary>
    ''' Llena lstLibroDiario con las cuotas todavia adeudadas de la cuenta del convenio que vencen
    ''' hasta la fecha, de los clientes de las categorias dadas (todas si la lista esta vacia).
    ''' </summary>
    Public Sub CuentaCorriente(fecha As Date, cuentaId As Integer, incluirConciliados As Boolean, categorias As List(Of Integer))
        Dim filtro As String = "WHERE c.cuenta_id = @p0 AND c.vencimiento <= @p1 AND c.debe > c.haber"
        If Not incluirConciliados Then filtro &= " AND c.conciliado = 0"
        Dim valores As New List(Of Object) From {cuentaId, fecha.Date}
        If categorias IsNot Nothing AndAlso categorias.Count > 0 Then
            filtro &= " AND EXISTS (SELECT 1 FROM cliente cl JOIN cliente_cliente_categoria cc ON cc.cliente_id = cl.id WHERE cl.entidad_id = c.entidad_id AND cc.cliente_categoria_id IN (" &
                      String.Join(",", categorias.Select(Function(x, i) "@p" & (i + 2))) & "))"
            valores.AddRange(categorias.Cast(Of Object))
        End If
        lstLibroDiario = libro_diario.FillListCuotas(filtro, valores.ToArray)
    End Sub

End Class
