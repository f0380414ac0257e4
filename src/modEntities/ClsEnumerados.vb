Namespace Global.modEntities

    ''' <summary>
    ''' Tablas de referencia leidas una vez por sesion.
    ''' </summary>
    Public Class ClsEnumerados

        ''' <summary>
        ''' Created on first access and then kept, so the lists are read once and not refreshed
        ''' afterwards.
        ''' </summary>
        Private Shared _Instancia As ClsEnumerados
        Public Shared ReadOnly Property Instancia As ClsEnumerados
            Get
                If _Instancia Is Nothing Then _Instancia = New ClsEnumerados
                Return _Instancia
            End Get
        End Property

        Public Property Formas_Pago As List(Of forma_pago)
        Public Property lst_Sucursal As List(Of sucursal)
        Public Property lst_Moneda As List(Of moneda)
        Public Property Cuentas As List(Of cuenta)
        Public Property lstPtoVtaSucursal As List(Of pto_vta)

        ''' <summary>
        ''' The constructor is private, so only Instancia builds the object. It queries the database
        ''' and reads the session's branch, so the session must already be open.
        ''' </summary>
        Private Sub New()
            Formas_Pago = forma_pago.FillList()
            lst_Sucursal = sucursal.FillList("")
            lst_Moneda = (From r As DataRow In ClsMain.Consultar("SELECT * FROM moneda ORDER BY id").Rows
                          Select New moneda With {.id = r("id"), .nombre = r("nombre")}).ToList
            Cuentas = cuenta.FillList()
            lstPtoVtaSucursal = pto_vta.FillListBySucursal(ClsVariablesSesion.Instancia.Sucursal.id)
        End Sub

    End Class

End Namespace
