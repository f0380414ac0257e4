Imports System.Configuration
Imports MySql.Data.MySqlClient

Namespace Global.modEntities

    ''' <summary>
    ''' Sesion de trabajo: una conexion abierta y la empresa, sucursal y usuario leidos al inicio.
    ''' Sus ids vienen de App.config (no hay pantalla de ingreso).
    ''' </summary>
    Public Class ClsVariablesSesion

        ''' <summary>
        ''' Single session instance shared by every class. The first read builds it: the constructor
        ''' opens the connection, then Cargar loads the ids from App.config. If the constructor
        ''' throws, _Instancia stays Nothing, so the next read tries again.
        ''' </summary>
        Private Shared _Instancia As ClsVariablesSesion
        Public Shared ReadOnly Property Instancia As ClsVariablesSesion
            Get
                If _Instancia Is Nothing Then
                    ' The field is assigned before Cargar runs, and the order matters. Cargar's
                    ' queries go through ClsMain.Consultar, which reads Instancia again to get the
                    ' connection. That nested read must find this instance instead of starting a
                    ' second construction.
                    _Instancia = New ClsVariablesSesion
                    _Instancia.Cargar()
                End If
                Return _Instancia
            End Get
        End Property

        ''' <summary>
        ''' Opened once in the constructor and never reopened. Every query from ClsMain runs on it.
        ''' </summary>
        Private _Conn As MySqlConnection
        ''' <summary>
        ''' Nothing outside a unit of work. getTrn sets it and TerminarTransaccion clears it. While
        ''' it is set, ClsMain attaches it to every command, including reads.
        ''' </summary>
        Private _Trn As MySqlTransaction

        Public Property Empresa As empresa
        Public Property Sucursal As sucursal
        Public Property Usuario As usuario

        Private Sub New()
            ' The connection string is taken from the entry named "base". Construction fails if
            ' that entry is missing or the server refuses to connect.
            _Conn = New MySqlConnection(ConfigurationManager.ConnectionStrings("base").ConnectionString)
            _Conn.Open()
        End Sub

        Private Sub Cargar()
            ' FillByEmpresa and FillByUsuario always return an object, with id 0 when no row
            ' matches. FillBySucursal returns Nothing in that case.
            Empresa = empresa.FillByEmpresa(CInt(ConfigurationManager.AppSettings("empresa_id")))
            Sucursal = sucursal.FillBySucursal(CInt(ConfigurationManager.AppSettings("sucursal_id")))
            Usuario = usuario.FillByUsuario(CInt(ConfigurationManager.AppSettings("usuario_id")))
        End Sub

        ''' <summary>
        ''' This is the one shared open connection. Closing or disposing it breaks every later query
        ''' of the session.
        ''' </summary>
        Public Function getConn() As MySqlConnection
            Return _Conn
        End Function

        Public Function getTrn() As MySqlTransaction
            ' Starts a transaction only on the first call. Later calls, including nested ones, get
            ' the same transaction until TerminarTransaccion.
            If _Trn Is Nothing Then _Trn = _Conn.BeginTransaction
            Return _Trn
        End Function

        ''' <summary>
        ''' La transaccion en curso, o Nothing.
        ''' </summary>
        Friend ReadOnly Property TransaccionAbierta As MySqlTransaction
            Get
                ' Unlike getTrn, reading this never starts a transaction.
                Return _Trn
            End Get
        End Property

        ''' <summary>
        ''' Confirma o deshace la transaccion en curso; la proxima se inicia en el proximo uso.
        ''' </summary>
        Public Sub TerminarTransaccion(confirmar As Boolean)
            ' With no transaction started, this is a no-op, so calling it twice does nothing the
            ' second time.
            If _Trn Is Nothing Then Exit Sub
            If confirmar Then _Trn.Commit() Else _Trn.Rollback()
            ' Cleared so that the next getTrn begins a new transaction instead of reusing a
            ' finished one.
            _Trn = Nothing
        End Sub

    End Class

    Public Class empresa
        Public Property id As Integer
        Public Property nombre As String = ""
        Public Property cuit As String = ""

        ''' <summary>
        ''' With no matching row this returns an empresa with id 0 and empty texts.
        ''' </summary>
        Friend Shared Function FillByEmpresa(id As Integer) As empresa
            Dim e As New empresa
            For Each r As DataRow In ClsMain.Consultar("SELECT * FROM empresa WHERE id = @p0", id).Rows
                e.id = r("id") : e.nombre = r("nombre") : e.cuit = r("cuit")
            Next
            Return e
        End Function
    End Class

    Public Class sucursal
        Public Property id As Integer
        Public Property nombre As String = ""
        Public Property entidad_id As Integer

        Friend Shared Function FillBySucursal(id As Integer) As sucursal
            ' Returns Nothing when the id does not exist.
            Return FillList("WHERE id = @p0", id).FirstOrDefault
        End Function

        Friend Shared Function FillList(filtro As String, ParamArray valores() As Object) As List(Of sucursal)
            Dim lst As New List(Of sucursal)
            For Each r As DataRow In ClsMain.Consultar("SELECT * FROM sucursal " & filtro, valores).Rows
                lst.Add(New sucursal With {.id = r("id"), .nombre = r("nombre"), .entidad_id = r("entidad_id")})
            Next
            Return lst
        End Function
    End Class

    Public Class usuario
        Public Property id As Integer
        Public Property nombre As String = ""

        ''' <summary>
        ''' Las categorias de cliente que el usuario puede ver.
        ''' </summary>
        Public ReadOnly Property vLstClienteCategoria As IEnumerable(Of cliente_categoria)
            Get
                ' Runs the query on every read; nothing is cached. The filter uses alias c, which
                ' cliente_categoria.FillList gives to its table.
                Return cliente_categoria.FillList("JOIN usuario_cliente_categoria u ON u.cliente_categoria_id = c.id WHERE u.usuario_id = @p0", id)
            End Get
        End Property

        ''' <summary>
        ''' With no matching row this returns a usuario with id 0 and an empty name.
        ''' </summary>
        Friend Shared Function FillByUsuario(id As Integer) As usuario
            Dim u As New usuario
            For Each r As DataRow In ClsMain.Consultar("SELECT * FROM usuario WHERE id = @p0", id).Rows
                u.id = r("id") : u.nombre = r("nombre")
            Next
            Return u
        End Function
    End Class

    Public Class moneda
        Public Property id As Integer
        Public Property nombre As String = ""
    End Class

End Namespace
