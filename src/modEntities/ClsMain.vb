Imports MySql.Data.MySqlClient

Namespace Global.modEntities

    ''' <summary>
    ''' Base de las clases de proceso: fecha del dia, conexion y transaccion de la sesion.
    ''' </summary>
    Public Class ClsMain

        Public Shared ReadOnly Property FechaHoy As Date
            Get
                Return Date.Today
            End Get
        End Property

        Public ReadOnly Property FechaHora As Date
            Get
                Return Date.Now
            End Get
        End Property

        Public Function getConn() As MySqlConnection
            Return ClsVariablesSesion.Instancia.getConn
        End Function

        ''' <summary>
        ''' La transaccion abierta de la sesion; se inicia en el primer uso. Quien empieza la
        ''' unidad de trabajo la confirma o la deshace.
        ''' </summary>
        Public Function gettrn() As MySqlTransaction
            Return ClsVariablesSesion.Instancia.getTrn
        End Function

        ''' <summary>
        ''' Ejecuta una consulta con parametros @p0, @p1... en la conexion (y la transaccion
        ''' abierta, si la hay) de la sesion.
        ''' </summary>
        Friend Shared Function Consultar(sql As String, ParamArray valores() As Object) As DataTable
            Dim DT As New DataTable
            Using COM As MySqlCommand = NuevoComando(sql, valores)
                Using DtA As New MySqlDataAdapter(COM)
                    DtA.Fill(DT)
                End Using
            End Using
            Return DT
        End Function

        ''' <summary>
        ''' Ejecuta una sentencia y devuelve el ultimo id insertado.
        ''' </summary>
        Friend Shared Function Ejecutar(trn As MySqlTransaction, sql As String, ParamArray valores() As Object) As Integer
            Using COM As MySqlCommand = NuevoComando(sql, valores)
                If trn IsNot Nothing Then COM.Transaction = trn
                COM.ExecuteNonQuery()
                Return CInt(COM.LastInsertedId)
            End Using
        End Function

        Private Shared Function NuevoComando(sql As String, valores() As Object) As MySqlCommand
            Dim COM As New MySqlCommand(sql, ClsVariablesSesion.Instancia.getConn)
            COM.Transaction = ClsVariablesSesion.Instancia.TransaccionAbierta
            For i As Integer = 0 To valores.Length - 1
                COM.Parameters.AddWithValue("@p" & i, If(valores(i), DBNull.Value))
            Next
            Return COM
        End Function

        Friend Shared Function Nz(valor As Object, Optional porDefecto As Object = "") As Object
            Return If(valor Is DBNull.Value OrElse valor Is Nothing, porDefecto, valor)
        End Function

    End Class

End Namespace
