' Carries one response record whose card, reference, instalment and amount parts are kept as raw
' text, alongside a decimal Importe and confirmation state that defaults to "NO". The holder's
' name and document come from a linked entity that is created lazily.
Imports modEntities

Friend Class ArchivoRespTarjetaTuyaNBCH

    Public Property NumrComrc As String = ""

    Public Property NumrTarjt As String = ""

    Public Property NumrRefrn As String = ""

    Public Property CuotActiv As String = ""

    Public Property CantCuots As String = ""

    Public Property FrecDebtc As String = ""

    Public Property ImprEntrs As String = ""

    Public Property ImprDecml As String = ""

    Public Property PerdDebtc As String = ""

    Public Property Tipomoned As String = ""

    Public Property CodgError As String = ""

    Public Property Importe As Decimal = 0

    Public Property NombreArchivo As String = ""

    Public Property Confirmado As String = "NO"

    Public Property DescripcionConfirmacion As String = ""

    Public Property CodigoConfirmacion As String = ""

    Public Property ErrorEntidad As String = ""

    Public Property CuentaConvenio As String = ""

    Public Property CuentaCredito As String = ""

    Private _Entidad As entidad
    Public Property Entidad() As entidad
        Get
            ' Lazily creates an empty entidad, so the read-only name and document properties below
            ' always have an instance to read.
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
            ' CStr turns the entity's document number into a string.
            Return CStr(Entidad.nro_documento)
        End Get
    End Property

End Class
