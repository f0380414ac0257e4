Imports System.IO
Imports System.Text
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

#Region "Archivos"
    ''' <summary>
    ''' Las cuotas de lstLibroDiario que pueden ir al archivo. Las que no tienen el dato (tieneDato
    ''' da False) quedan afuera: van a lstLibroDiarioErrores, se cuentan en errores y se describen
    ''' en mjErr.
    ''' </summary>
    Private Function CuotasConDato(falta As String, tieneDato As Func(Of libro_diario, Boolean), ByRef errores As Integer, ByRef mjErr As String) As List(Of libro_diario)
        lstLibroDiarioErrores = Nothing
        Dim cuotas As New List(Of libro_diario)
        For Each l As libro_diario In lstLibroDiario
            If tieneDato(l) Then
                cuotas.Add(l)
            Else
                lstLibroDiarioErrores.Add(l)
                errores += 1
                mjErr &= String.Format("Sin {0}: {1} (factura {2}, cuota {3})", falta, l.vEntidadAyN, l.comprobante, l.cuota) & vbCrLf
            End If
        Next
        Return cuotas
    End Function

    ''' <summary>
    ''' Las cuotas cuya entidad tiene CBU; las demas quedan afuera (ver CuotasConDato).
    ''' </summary>
    Private Function CuotasConCbu(ByRef errores As Integer, ByRef mjErr As String) As List(Of libro_diario)
        Return CuotasConDato("CBU", Function(l) CbuDe(l) IsNot Nothing, errores, mjErr)
    End Function

    ''' <summary>
    ''' Escribe en el Escritorio la cabecera (si hay) y las lineas, cada una terminada en CR LF, y
    ''' avisa donde quedo el archivo. Devuelve la cantidad de lineas, sin la cabecera.
    ''' </summary>
    Private Shared Function EscribirArchivo(nombre As String, cabecera As String, lineas As List(Of String)) As Integer
        Dim ruta As String = Path.Combine(FileIO.SpecialDirectories.Desktop, nombre)
        Dim texto As String = String.Concat(lineas.Select(Function(x) x & vbCrLf))
        If cabecera IsNot Nothing Then texto = cabecera & vbCrLf & texto
        File.WriteAllText(ruta, texto, Encoding.Default)
        MessageBox.Show("Se genero el archivo " & ruta & " con " & lineas.Count & " registros.", "Convenio", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return lineas.Count
    End Function

    ''' <summary>
    ''' El primer CBU de 22 digitos de la entidad de la cuota, del banco dado (vacio: cualquiera);
    ''' Nothing si no tiene.
    ''' </summary>
    Private Shared Function CbuDe(l As libro_diario, Optional banco As String = "") As String
        Return l.Entidad.lstEntidadCuenta.Select(Function(c) c.cbu).FirstOrDefault(Function(c) c.Length = 22 AndAlso c.All(AddressOf Char.IsDigit) AndAlso c.StartsWith(banco))
    End Function

    ''' <summary>
    ''' Un importe en centavos.
    ''' </summary>
    Private Shared Function Centavos(importe As Decimal) As Long
        Return CLng(Math.Round(importe * 100))
    End Function

    ''' <summary>
    ''' Campo numerico: el valor con ceros a la izquierda hasta el largo.
    ''' </summary>
    Private Shared Function Numero(valor As Object, largo As Integer) As String
        Return CStr(valor).PadLeft(largo, "0"c)
    End Function

    ''' <summary>
    ''' Campo de texto: alineado a la izquierda, con espacios hasta el largo (y cortado si lo pasa).
    ''' </summary>
    Private Shared Function Campo(valor As String, largo As Integer) As String
        Return Left(valor, largo).PadRight(largo)
    End Function
#End Region

End Class
