Imports MySql.Data.MySqlClient

Namespace Global.modEntities

    ''' <summary>
    ''' Persona o empresa con la que se opera; sus clientes y sus cuentas bancarias cuelgan de ella.
    ''' </summary>
    Public Class entidad
        Public Property id As Integer
        Public Property AyN As String = ""
        Public Property nro_documento As Long
        Public Property cuil As String = ""
        Public Property telefono As String = ""
        Public Property localidad As String = ""
        Public Property observacion As String = ""

        Public ReadOnly Property v_telefonosLinea As String
            Get
                Return telefono
            End Get
        End Property

        Private _lstEntidadCuenta As List(Of entidad_cuenta)
        Public Property lstEntidadCuenta As List(Of entidad_cuenta)
            Get
                If _lstEntidadCuenta Is Nothing Then _lstEntidadCuenta = entidad_cuenta.FillListByEntidad(id)
                Return _lstEntidadCuenta
            End Get
            Set(value As List(Of entidad_cuenta))
                _lstEntidadCuenta = value
            End Set
        End Property

        Private _Cliente As cliente
        Public ReadOnly Property Cliente As cliente
            Get
                If _Cliente Is Nothing Then _Cliente = cliente.FillByEntidad(Me)
                Return _Cliente
            End Get
        End Property

        Friend Sub Cargar(r As DataRow)
            id = r("id")
            AyN = ClsMain.Nz(r("AyN"))
            nro_documento = ClsMain.Nz(r("nro_documento"), 0)
            cuil = ClsMain.Nz(r("cuil"))
            telefono = ClsMain.Nz(r("telefono"))
            localidad = ClsMain.Nz(r("localidad"))
            observacion = ClsMain.Nz(r("observacion"))
            _lstEntidadCuenta = Nothing
            _Cliente = Nothing
        End Sub

        ''' <summary>
        ''' Carga la entidad por id; deja id en 0 si no existe.
        ''' </summary>
        Public Sub FillByEntidad(id As Object, conn As MySqlConnection)
            Me.id = 0
            _lstEntidadCuenta = Nothing
            Dim valor As Decimal
            If Not Decimal.TryParse(CStr(id), valor) Then Exit Sub
            For Each r As DataRow In ClsMain.Consultar("SELECT * FROM entidad WHERE id = @p0", valor).Rows
                Cargar(r)
            Next
        End Sub

        Friend Shared Function FillList(filtro As String, ParamArray valores() As Object) As List(Of entidad)
            Dim lst As New List(Of entidad)
            For Each r As DataRow In ClsMain.Consultar("SELECT DISTINCT e.* FROM entidad e " & filtro, valores).Rows
                Dim e As New entidad
                e.Cargar(r)
                lst.Add(e)
            Next
            Return lst
        End Function

        Public Shared Function FillListByFilter(conn As MySqlConnection, nombre As String, cuil As String, dni As Integer, telefono As String, estado As String, soloActivos As Boolean, localidad As String) As List(Of entidad)
            Throw New NotImplementedException("Issue 3: Rendiciones, importar las respuestas")
        End Function

        Public Shared Function FillListByCBU(cbu As String, conn As MySqlConnection, exacto As Boolean) As List(Of entidad)
            Throw New NotImplementedException("Issue 3: Rendiciones, importar las respuestas")
        End Function

        Public Shared Function FillListByCBUSeparado(banco As String, sucursal As String, cuenta As String) As List(Of entidad)
            Throw New NotImplementedException("Issue 3: Rendiciones, importar las respuestas")
        End Function

        Public Shared Function FillByCUIDNI(cuitODni As String, soloClientes As Boolean) As entidad
            Throw New NotImplementedException("Issue 3: Rendiciones, importar las respuestas")
        End Function
    End Class

    Public Class entidad_cuenta
        Public Property id As Integer
        Public Property entidad_id As Integer
        Public Property cbu As String = ""

        ''' <summary>
        ''' El codigo de banco: los 3 primeros digitos del CBU.
        ''' </summary>
        Public ReadOnly Property v_cbuBanco As String
            Get
                Return If(cbu.Length >= 3, cbu.Substring(0, 3), cbu)
            End Get
        End Property

        Friend Shared Function FillList(filtro As String, ParamArray valores() As Object) As List(Of entidad_cuenta)
            Return (From r As DataRow In ClsMain.Consultar("SELECT * FROM entidad_cuenta " & filtro & " ORDER BY id", valores).Rows
                    Select New entidad_cuenta With {.id = r("id"), .entidad_id = r("entidad_id"), .cbu = ClsMain.Nz(r("cbu"))}).ToList
        End Function

        Friend Shared Function FillListByEntidad(entidadId As Integer) As List(Of entidad_cuenta)
            Return FillList("WHERE entidad_id = @p0", entidadId)
        End Function

        Public Shared Function FillByCBU(cbu As String) As entidad_cuenta
            Throw New NotImplementedException("Issue 3: Rendiciones, importar las respuestas")
        End Function
    End Class

End Namespace
