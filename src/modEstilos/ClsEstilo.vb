Imports System.ComponentModel
Imports System.Reflection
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
            If Type.GetType("Mono.Runtime") IsNot Nothing Then AvisarReinicioDeGrillas(frm)
        End Sub

        ''' <summary>
        ''' Bajo Mono una grilla no avisa DataBindingComplete cuando su lista se reinicia (en .NET
        ''' si): se lo hace avisar, para que las ventanas rehagan totales y colores en cada carga.
        ''' </summary>
        Private Shared Sub AvisarReinicioDeGrillas(ctl As Control)
            For Each hijo As Control In ctl.Controls
                If TypeOf hijo Is DataGridView Then AddHandler DirectCast(hijo, DataGridView).DataSourceChanged, AddressOf GrillaDataSourceChanged
                AvisarReinicioDeGrillas(hijo)
            Next
        End Sub

        Private Shared Sub GrillaDataSourceChanged(sender As Object, e As EventArgs)
            Dim dgv As DataGridView = sender
            Dim bs As BindingSource = TryCast(dgv.DataSource, BindingSource)
            If bs Is Nothing Then Exit Sub
            AddHandler bs.ListChanged, Sub(s, a)
                                           If a.ListChangedType = ListChangedType.Reset AndAlso dgv.DataSource Is bs Then
                                               GetType(DataGridView).GetMethod("OnDataBindingComplete", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(dgv, {New DataGridViewBindingCompleteEventArgs(ListChangedType.Reset)})
                                           End If
                                       End Sub
        End Sub

    End Class

End Namespace
