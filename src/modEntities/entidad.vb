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

        ''' <summary>
        ''' Busca por los datos dados; los vacios o en cero no filtran.
        ''' </summary>
        Public Shared Function FillListByFilter(conn As MySqlConnection, nombre As String, cuil As String, dni As Integer, telefono As String, estado As String, soloActivos As Boolean, localidad As String) As List(Of entidad)
            Return FillList("WHERE (@p0 = '' OR e.AyN LIKE CONCAT('%', @p0, '%')) AND (@p1 = '' OR REPLACE(e.cuil, '-', '') = REPLACE(@p1, '-', '')) " &
                            "AND (@p2 = 0 OR e.nro_documento = @p2) AND (@p3 = '' OR e.telefono LIKE CONCAT('%', @p3, '%')) " &
                            "AND (@p4 = '' OR e.localidad LIKE CONCAT('%', @p4, '%')) ORDER BY e.id", nombre, cuil, dni, telefono, localidad)
        End Function

        ''' <summary>
        ''' Las entidades con una cuenta de ese CBU; con parcial, las que lo contienen.
        ''' </summary>
        Public Shared Function FillListByCBU(cbu As String, conn As MySqlConnection, parcial As Boolean) As List(Of entidad)
            Return FillList("JOIN entidad_cuenta ec ON ec.entidad_id = e.id WHERE " & If(parcial, "ec.cbu LIKE CONCAT('%', @p0, '%')", "ec.cbu = @p0") & " ORDER BY e.id", cbu)
        End Function

        ''' <summary>
        ''' Busca por las partes del CBU: banco (3), sucursal (4) y cuenta (13, despues del digito verificador).
        ''' </summary>
        Public Shared Function FillListByCBUSeparado(banco As String, sucursal As String, cuenta As String) As List(Of entidad)
            Return FillList("JOIN entidad_cuenta ec ON ec.entidad_id = e.id WHERE SUBSTRING(ec.cbu, 1, 3) = @p0 AND SUBSTRING(ec.cbu, 4, 4) = @p1 AND SUBSTRING(ec.cbu, 9, 13) = @p2 ORDER BY e.id",
                            banco, sucursal, cuenta)
        End Function

        ''' <summary>
        ''' Busca por CUIT/CUIL (11 digitos) o por DNI; Nothing si no existe. Los ceros a la izquierda
        ''' de un campo de ancho fijo no cuentan: "00012345678" es el DNI 12345678.
        ''' </summary>
        Public Shared Function FillByCUIDNI(cuitODni As String, soloClientes As Boolean) As entidad
            Dim valor As String = cuitODni.Replace("-", "").Trim.TrimStart("0"c)
            If valor.Length = 11 Then Return FillList("WHERE REPLACE(e.cuil, '-', '') = @p0 ORDER BY e.id", valor).FirstOrDefault
            Return FillList("WHERE e.nro_documento = @p0 ORDER BY e.id", Val(valor)).FirstOrDefault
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
            Return FillList("WHERE cbu = @p0", cbu).FirstOrDefault
        End Function
    End Class

End Namespace
