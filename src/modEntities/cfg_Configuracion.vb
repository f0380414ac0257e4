Namespace Global.modEntities

    ''' <summary>
    ''' Lectores tipados de la configuracion guardada en cfg_configuracion.
    ''' </summary>
    Public Class cfg_Configuracion

        ''' <summary>
        ''' Queries the table on every call; no value is cached. A missing key or a NULL valor both
        ''' give "".
        ''' </summary>
        Private Shared Function Leer(clave As String) As String
            Dim DT As DataTable = ClsMain.Consultar("SELECT valor FROM cfg_configuracion WHERE clave = @p0", clave)
            If DT.Rows.Count = 0 Then Return ""
            Return CStr(ClsMain.Nz(DT.Rows(0)("valor")))
        End Function

        Public Shared ReadOnly Property Param_NUMERO_COMERCIO_TARJETA_CREDITO_NBCH As String
            Get
                Return Leer("NUMERO_COMERCIO_TARJETA_CREDITO_NBCH")
            End Get
        End Property

        Public Shared ReadOnly Property Param_CTA_CREDITO_TARJETA_TUYA_NBCH As Integer
            Get
                ' Val reads the leading number and ignores the rest. For example, "12abc" gives
                ' 12, and "" or "abc" gives 0. The result is then converted to Integer.
                Return Val(Leer("CTA_CREDITO_TARJETA_TUYA_NBCH"))
            End Get
        End Property

        Public Shared ReadOnly Property Param_CTA_CREDITO_CABAL As Integer
            Get
                Return Val(Leer("CTA_CREDITO_CABAL"))
            End Get
        End Property

        Public Shared ReadOnly Property Param_NRO_COMERCIO_CONVENIO As String
            Get
                Return Leer("NRO_COMERCIO_CONVENIO")
            End Get
        End Property

        Public Shared ReadOnly Property Param_CODIGO_SERVICIO_DD_NBCH As String
            Get
                Return Leer("CODIGO_SERVICIO_DD_NBCH")
            End Get
        End Property

        Public Shared ReadOnly Property Param_CTA_CREDITO_COMPANIA_FINANCIERA As Integer
            Get
                Return Val(Leer("CTA_CREDITO_COMPANIA_FINANCIERA"))
            End Get
        End Property

        Public Shared ReadOnly Property Param_CAT_CLIENTE_IDS_GENERACION_ARCHIVO_BANCO As String
            Get
                Return Leer("CAT_CLIENTE_IDS_GENERACION_ARCHIVO_BANCO")
            End Get
        End Property

        Public Shared ReadOnly Property Param_UTILIZA_NUEVO_DISEÑO_CABAL As Boolean
            Get
                ' Only the exact text "1" counts as True. "true", " 1" or a missing key give
                ' False.
                Return Leer("UTILIZA_NUEVO_DISEÑO_CABAL") = "1"
            End Get
        End Property

    End Class

End Namespace
