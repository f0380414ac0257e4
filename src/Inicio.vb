Imports modEntities

''' <summary>
''' Arranque: abre la sesion y muestra la ventana principal.
''' </summary>
Module Inicio

    Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Try
            ClsVariablesSesion.Instancia.getConn()
        Catch ex As Exception
            MessageBox.Show("No se pudo abrir la sesion: " & ex.Message, "Inicio", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        Application.Run(New FrmPrincipal)
    End Sub

End Module
