Namespace Global.modFunciones

    ''' <summary>
    ''' Dialogo para ingresar un valor; al aceptar, el valor queda en Tag y DialogResult es OK.
    ''' tipo "S"c pide un texto y "N"c un numero no menor que minimo.
    ''' </summary>
    Public Class FrmIngresar
        Inherits Form

        Private ReadOnly tipo As Char
        Private ReadOnly minimo As Decimal
        Private ReadOnly obligatorio As Boolean
        Private ReadOnly txtValor As New TextBox With {.Location = New Point(12, 30), .Width = 300}

        Public Sub New(titulo As String, etiqueta As String, valor As String, tipo As Char, minimo As Decimal, obligatorio As Boolean, mayusculas As Boolean)
            Me.tipo = tipo
            Me.minimo = minimo
            Me.obligatorio = obligatorio
            Text = titulo
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(324, 96)
            txtValor.Text = valor
            If mayusculas Then txtValor.CharacterCasing = CharacterCasing.Upper
            Dim btnAceptar As New Button With {.Text = "Aceptar", .Location = New Point(156, 62)}
            Dim btnCancelar As New Button With {.Text = "Cancelar", .Location = New Point(237, 62), .DialogResult = DialogResult.Cancel}
            AddHandler btnAceptar.Click, AddressOf Aceptar
            Controls.AddRange({New Label With {.Text = etiqueta, .Location = New Point(12, 10), .AutoSize = True}, txtValor, btnAceptar, btnCancelar})
            AcceptButton = btnAceptar
            CancelButton = btnCancelar
        End Sub

        Private Sub Aceptar(sender As Object, e As EventArgs)
            Dim valor As String = txtValor.Text.Trim
            Dim numero As Decimal
            If obligatorio AndAlso valor = "" Then
                MessageBox.Show("Debe ingresar un valor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ElseIf tipo = "N"c AndAlso Not (Decimal.TryParse(valor, numero) AndAlso numero >= minimo) Then
                MessageBox.Show("Ingrese un numero mayor o igual a " & minimo & ".", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                Tag = If(tipo = "N"c, CObj(numero), valor)
                DialogResult = DialogResult.OK
            End If
        End Sub

    End Class

End Namespace
