Imports modEntities

''' <summary>
''' Edita los datos del cliente que la grilla muestra y los generadores usan: los de su entidad y el
''' CBU de su primera cuenta (si no tiene, se le agrega una).
''' </summary>
Public Class FrmAsociado
    Inherits Form

    ''' <summary>
    ''' Entity taken from the client when the form is built; Guardar writes its row by id and then
    ''' refills this same object from the database.
    ''' </summary>
    Private ReadOnly ent As entidad
    Private ReadOnly sesion As ClsVariablesSesion
    ''' <summary>
    ''' Each box is created by Campo in the order of its row, from 0 for the name to 6 for the
    ''' observation.
    ''' </summary>
    Private ReadOnly txtAyN, txtDocumento, txtCuil, txtTelefono, txtLocalidad, txtCbu, txtObservacion As TextBox

    Public Sub New(c As cliente, sesion As ClsVariablesSesion)
        ent = c.Entidad
        Me.sesion = sesion
        Text = "Cliente: " & ent.AyN
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(430, 290)
        txtAyN = Campo("Apellido y nombre:", ent.AyN, 0)
        ' A document number of 0 is shown blank, and a blank box saves as 0 again because dni
        ' keeps its default value.
        txtDocumento = Campo("Documento:", If(ent.nro_documento = 0, "", CStr(ent.nro_documento)), 1)
        txtCuil = Campo("CUIL:", ent.cuil, 2)
        txtTelefono = Campo("Telefono:", ent.telefono, 3)
        txtLocalidad = Campo("Localidad:", ent.localidad, 4)
        ' Only the first account's CBU is shown; with no account the box starts empty.
        txtCbu = Campo("CBU:", If(ent.lstEntidadCuenta.FirstOrDefault()?.cbu, ""), 5)
        txtObservacion = Campo("Observacion:", ent.observacion, 6)
        txtObservacion.Multiline = True
        txtObservacion.Height = 50
        Dim btnGuardar As New Button With {.Text = "Guardar", .Location = New Point(262, 255)}
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Location = New Point(343, 255), .DialogResult = DialogResult.Cancel}
        AddHandler btnGuardar.Click, AddressOf Guardar
        Controls.AddRange({btnGuardar, btnCancelar})
        AcceptButton = btnGuardar
        CancelButton = btnCancelar
        modEstilos.ClsEstilo.AplicarEstilo(Me, sesion)
    End Sub

    ''' <summary>
    ''' Rows are 30 px apart, with the label 3 px lower than its box. For example, row 6 puts the
    ''' box at y=192, and its 50 px height ends at 242, above the buttons at 255.
    ''' </summary>
    Private Function Campo(etiqueta As String, valor As String, fila As Integer) As TextBox
        Dim txt As New TextBox With {.Text = valor, .Location = New Point(130, 12 + fila * 30), .Width = 288}
        Controls.AddRange({New Label With {.Text = etiqueta, .Location = New Point(12, 15 + fila * 30), .AutoSize = True}, txt})
        Return txt
    End Function

    ''' <summary>
    ''' Guarda la entidad y el CBU en una transaccion y recarga la entidad.
    ''' </summary>
    Private Sub Guardar(sender As Object, e As EventArgs)
        Dim dni As Long
        Dim cbu As String = txtCbu.Text.Trim
        ' A blank document passes this check and is saved as 0; any text that is not a whole
        ' number stops the save before the transaction starts.
        If txtDocumento.Text.Trim <> "" AndAlso Not Long.TryParse(txtDocumento.Text.Trim, dni) Then
            MessageBox.Show("El documento debe ser un numero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' The CBU must be either empty or exactly 22 digits, so a 21-digit value is rejected.
        If cbu <> "" AndAlso Not (cbu.Length = 22 AndAlso cbu.All(AddressOf Char.IsDigit)) Then
            MessageBox.Show("El CBU debe tener 22 digitos.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Try
            ' Every statement below uses the session transaction, so the entity and its account
            ' are committed or rolled back together.
            Dim trn = sesion.getTrn
            ClsMain.Ejecutar(trn, "UPDATE entidad SET AyN = @p0, nro_documento = @p1, cuil = @p2, telefono = @p3, localidad = @p4, observacion = @p5 WHERE id = @p6",
                             txtAyN.Text.Trim, dni, txtCuil.Text.Trim, txtTelefono.Text.Trim, txtLocalidad.Text.Trim, txtObservacion.Text.Trim, ent.id)
            Dim cuenta As entidad_cuenta = ent.lstEntidadCuenta.FirstOrDefault
            ' An existing first account always gets its CBU overwritten, even with an empty one; a
            ' new account is inserted only when a CBU was typed.
            If cuenta IsNot Nothing Then
                ClsMain.Ejecutar(trn, "UPDATE entidad_cuenta SET cbu = @p0 WHERE id = @p1", cbu, cuenta.id)
            ElseIf cbu <> "" Then
                ClsMain.Ejecutar(trn, "INSERT INTO entidad_cuenta (entidad_id, cbu) VALUES (@p0, @p1)", ent.id, cbu)
            End If
            sesion.TerminarTransaccion(True)
        Catch ex As Exception
            ' On failure the changes are rolled back and the dialog stays open, so the entity is
            ' not reloaded and the user can correct the data and try again.
            sesion.TerminarTransaccion(False)
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        ' The entity is refilled only after the commit, and setting DialogResult closes the dialog
        ' with OK.
        ent.FillByEntidad(ent.id, Nothing)
        DialogResult = DialogResult.OK
    End Sub

End Class
