Imports modEntities

Namespace Global.modEstilos

    ''' <summary>
    ''' Estilo comun de las ventanas.
    ''' </summary>
    Public Class ClsEstilo

        ''' <summary>
        ''' Pone el nombre de la empresa y la sucursal en el titulo y el color de fondo de la casa.
        ''' </summary>
        Public Shared Sub AplicarEstilo(frm As Form, sesion As ClsVariablesSesion)
            frm.BackColor = Color.WhiteSmoke
            frm.KeyPreview = True
            frm.Text = frm.Text & " - " & sesion.Empresa.nombre & " (" & sesion.Sucursal.nombre & ")"
        End Sub

    End Class

End Namespace
