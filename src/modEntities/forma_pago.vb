Namespace Global.modEntities

    Public Class forma_pago
        Public Property id As Integer
        Public Property nombre As String = ""
        Public Property cuenta_id As Integer
        Public Property tipo As String = ""

        ''' <summary>
        ''' Returns every form ordered by nombre; each column is converted directly from the row.
        ''' </summary>
        Friend Shared Function FillList() As List(Of forma_pago)
            Return (From r As DataRow In ClsMain.Consultar("SELECT * FROM forma_pago ORDER BY nombre").Rows
                    Select New forma_pago With {.id = r("id"), .nombre = r("nombre"), .cuenta_id = r("cuenta_id"), .tipo = r("tipo")}).ToList
        End Function
    End Class

    Public Class cuenta
        Public Property id As Integer
        Public Property descripcion As String = ""

        ''' <summary>
        ''' Val takes the leading number of the argument. id is reset to 0 first, so a missing row
        ''' leaves 0 while descripcion keeps its previous text.
        ''' </summary>
        Public Sub FillBycuenta(id As Object, conn As MySql.Data.MySqlClient.MySqlConnection)
            Me.id = 0
            For Each r As DataRow In ClsMain.Consultar("SELECT * FROM cuenta WHERE id = @p0", Val(id)).Rows
                Me.id = r("id") : descripcion = r("descripcion")
            Next
        End Sub

        Friend Shared Function FillList() As List(Of cuenta)
            Return (From r As DataRow In ClsMain.Consultar("SELECT * FROM cuenta ORDER BY id").Rows
                    Select New cuenta With {.id = r("id"), .descripcion = r("descripcion")}).ToList
        End Function
    End Class

    Public Class pto_vta
        Public Property id As Integer
        Public Property numero As Integer
        Public Property descripcion As String = ""
        Public Property sucursal_id As Integer
        Public Property conciliado As Boolean
        Public Property adicional As String = ""

        Public ReadOnly Property vDescripcionNro As String
            Get
                ' Pads the number to four digits, so 12 and "Caja" give "0012 - Caja". Numbers
                ' above 9999 keep all their digits.
                Return numero.ToString("0000") & " - " & descripcion
            End Get
        End Property

        Public Function getAdicional(clave As String) As String
            Return Adicionales.Leer(adicional, clave)
        End Function

        ''' <summary>
        ''' True cuando el valor esta en la lista separada por comas guardada bajo la clave.
        ''' </summary>
        Public Function hasAdicional(clave As String, valor As Integer) As Boolean
            ' Items are not trimmed. For example, "3,5,7" contains 5, but "3, 5" does not, because
            ' " 5" differs from "5". A missing key gives "", which never equals a number's text.
            Return getAdicional(clave).Split(","c).Contains(CStr(valor))
        End Function

        Friend Shared Function FillListBySucursal(sucursalId As Integer) As List(Of pto_vta)
            ' conciliado goes through CBool, and a NULL adicional becomes "".
            Return (From r As DataRow In ClsMain.Consultar("SELECT * FROM pto_vta WHERE sucursal_id = @p0 ORDER BY numero", sucursalId).Rows
                    Select New pto_vta With {.id = r("id"), .numero = r("numero"), .descripcion = r("descripcion"), .sucursal_id = r("sucursal_id"),
                                             .conciliado = CBool(r("conciliado")), .adicional = ClsMain.Nz(r("adicional"))}).ToList
        End Function
    End Class

    ''' <summary>
    ''' Valores adicionales guardados en una columna de texto como "clave=valor;clave=valor".
    ''' </summary>
    Friend Module Adicionales
        ''' <summary>
        ''' Pairs are split on ';'. The key is the text before the first '='. The first matching
        ''' pair wins, and its value may itself contain '='. For example, "a=1;b=x=y" with clave "b"
        ''' gives "x=y".
        ''' </summary>
        Function Leer(texto As String, clave As String) As String
            For Each par As String In If(texto, "").Split(";"c)
                Dim i As Integer = par.IndexOf("="c)
                ' i > 0 skips pairs with no '=' or with an empty key. The key comparison is exact
                ' and case-sensitive.
                If i > 0 AndAlso par.Substring(0, i) = clave Then Return par.Substring(i + 1)
            Next
            Return ""
        End Function

        Function Escribir(texto As String, clave As String, valor As Object) As String
            ' Drops every existing pair for the key and any empty entries, then appends the new
            ' pair at the end. For example, "a=1;b=2" written with a=3 gives "b=2;a=3". A Nothing
            ' value is stored as "a=".
            Dim pares = If(texto, "").Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(p) Not p.StartsWith(clave & "=")).ToList
            pares.Add(clave & "=" & CStr(valor))
            Return String.Join(";", pares)
        End Function
    End Module

End Namespace
