Imports modEntities

''' <summary>
''' Holds one parsed line of a bank or card response file, filled field by field by the
''' ClsRendiciones readers. Text fields default to empty, so a reader sets only the ones its format
''' carries.
''' </summary>
Friend Class ArchivoRespBco
    Public Property CuentaConvenio As String = ""
    Public Property CuentaCredito As String = ""
    Public Property NombreArchivo As String
    Public Property DescripcionConvenio As String = ""
    Public Property Cbu As String = ""
    Public Property CodigoConfirmacion As String = ""
    Public Property DescripcionConfirmacion As String = ""
    ''' <summary>
    ''' Kept as the text "SI" or "NO" rather than a Boolean. It starts as "NO", so a record the
    ''' reader never confirms counts as rejected; the readers set "SI" only for code "000".
    ''' </summary>
    Public Property Confirmado As String = "NO"
    ''' <summary>
    ''' Holds Date's default value until a reader assigns it. The Banco Rio rejection paths leave it
    ''' unset.
    ''' </summary>
    Public Property FechaRendicion As Date = Nothing
    ''' <summary>
    ''' Set to "SI" when the client or its account cannot be found.
    ''' </summary>
    Public Property ErrorEntidad As String = ""
    Public Property ErrorPresentacion As String = ""

    Public Property NroFila As String = ""
    Public Property Opcional1 As String = ""
    Public Property Opcional2 As String = ""
    ''' <summary>
    ''' Holds factura.id as text, and only after the invoice lookup succeeds.
    ''' </summary>
    Public Property FacturaId As String = ""
    Public Property NroTarjeta As String = ""


    Public Property EsUnaReversion As Boolean

    ''' <summary>
    ''' Readers assign the raw fixed-width digits here and then divide by 100, so the stored value
    ''' is in pesos.
    ''' </summary>
    Public Property Importe As Decimal = 0
    Public ReadOnly Property vAyN As String
        Get
            Return Entidad.AyN
        End Get
    End Property

    Public ReadOnly Property vVendedor As String
        Get
            Return Factura.UsuarioNombre
        End Get
    End Property
    Public ReadOnly Property vNDoc As String
        Get
            ' CStr turns the numeric document number into text. An unfilled entity gives its
            ' default number.
            Return CStr(Entidad.nro_documento)
        End Get
    End Property
    Public ReadOnly Property vCuit As String
        Get
            Return Entidad.cuil
        End Get
    End Property
    Public ReadOnly Property vTelefono As String
        Get
            Return Entidad.v_telefonosLinea
        End Get
    End Property
    Public ReadOnly Property v_Convenio As String
        Get
            Dim cuenta As New cuenta
            ' An empty account skips the lookup. Each read of this property queries the database
            ' again.
            If Me.CuentaConvenio <> "" Then
                cuenta.FillBycuenta(Me.CuentaConvenio, ClsVariablesSesion.Instancia.getConn)
                Return cuenta.descripcion
            Else
                Return ""
            End If

        End Get
    End Property

#Region "Entidades Compuestas"

    Private _Entidad As modEntities.entidad
    Public Property Entidad As modEntities.entidad
        Get
            ' Created on first read so the v-properties never dereference Nothing. An unfilled
            ' entity yields its default values.
            If _Entidad Is Nothing Then _Entidad = New modEntities.entidad
            Return _Entidad
        End Get
        Set(value As modEntities.entidad)
            _Entidad = value
        End Set
    End Property


    Private _Factura As modEntities.factura
    Public Property Factura As modEntities.factura
        Get
            If _Factura Is Nothing Then _Factura = New modEntities.factura
            Return _Factura
        End Get
        Set(value As modEntities.factura)
            _Factura = value
        End Set
    End Property


#End Region

End Class
