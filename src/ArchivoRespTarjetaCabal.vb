' Carries one parsed response record as settable properties, plus confirmation state that starts
' unconfirmed and is filled in afterwards. The linked entity is created lazily, so the derived
' name and document properties never read Nothing. The agreement description is fetched from the
' database through the session connection every time it is read.
Imports modEntities

Friend Class ArchivoRespTarjetaCabal
    Public Property IdentificacionSocio As String = ""

    Public Property NroTarjeta As String = ""

    Public Property ImporteOriginal As Decimal = 0

    Public Property Domicilio As String = ""

    Public Property SucursalEmisora As String = ""

    Public Property Localidad As String = ""

    Public Property ResultadoNovedad As String = ""

    Public Property IndicativoNuevaTarjeta As String = "0"

    Public Property LeyendaResumen As String = ""

    Public Property FechaPresentacion As Date = Nothing

    Public Property NombreTitular As String = ""

    Public Property CicloFacturacion As String = ""

    Public Property NroComercio As String = ""

    Public Property CodigoMoneda As String = ""

    Public Property FechaVtoTarjeta As String = ""

    Public Property NroUsuarioActual As String = ""

    Public Property SignoImporte As String = " "

    Public Property NroCupon As String = ""

    Public Property NroComponente As String = ""

    Public Property CodigoPostal As String = ""

    Public Property CodOperacion As String = ""

    Public Property IdentificacionSocioExtendida As String = ""

    Public Property Importe As Decimal = 0

    Public Property EsContracargo As Boolean = False

    Public Property NombreArchivo As String = ""

    ''' <summary>
    ''' Defaults to "NO", so a record counts as unconfirmed until something sets this value.
    ''' </summary>
    Public Property Confirmado As String = "NO"

    Public Property DescripcionConfirmacion As String = ""

    Public Property CodigoConfirmacion As String = ""

    Public Property ErrorEntidad As String = ""

    Public Property CuentaConvenio As String = ""

    Public Property CuentaCredito As String = ""

    Public Property DescripcionConvenio As String = "CABAL DEBITO AUTOMATICO"

    Private _Entidad As entidad
    ''' <summary>
    ''' Creates an empty entidad on first read when none was assigned, so vAyN and vNDoc can use it
    ''' without a null check.
    ''' </summary>
    Public Property Entidad() As entidad
        Get
            If _Entidad Is Nothing Then _Entidad = New entidad
            Return _Entidad
        End Get
        Set(ByVal value As entidad)
            _Entidad = value
        End Set
    End Property

    Public ReadOnly Property vAyN As String
        Get
            Return Entidad.AyN
        End Get
    End Property

    Public ReadOnly Property vNDoc As String
        Get
            Return CStr(Entidad.nro_documento)
        End Get
    End Property

    Public ReadOnly Property v_Convenio As String
        Get
            Dim objcuenta As New cuenta
            If Not String.IsNullOrWhiteSpace(CuentaConvenio) Then
                ' Each read runs a fresh lookup, and CInt raises an exception if CuentaConvenio
                ' holds non-numeric text.
                objcuenta.FillBycuenta(CInt(CuentaConvenio), ClsVariablesSesion.Instancia.getConn)
                Return objcuenta.descripcion
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property vFechaVtoTarjeta As String
        Get
            ' A four-character value is read as two year digits and then two month digits, so
            ' "2512" becomes "12/2025". A value of any other length is returned unchanged.
            If FechaVtoTarjeta.Length = 4 Then
                Return FechaVtoTarjeta.Substring(2, 2) & "/20" & FechaVtoTarjeta.Substring(0, 2)
            Else
                Return FechaVtoTarjeta
            End If
        End Get
    End Property

End Class
