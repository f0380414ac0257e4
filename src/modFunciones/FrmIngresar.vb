Namespace Global.modFunciones

    ''' <summary>
    ''' Dialogo para ingresar un texto; al aceptar, el valor queda en Tag y DialogResult es OK. El
    ''' unico llamador pide un texto ("S"c), asi que tipo y minimo no cambian nada.
    ''' </summary>
    Public Class FrmIngresar
        Inherits Form

        ''' <summary>
        ''' Checked only in Aceptar: when set, an empty or all-blank entry keeps the dialog open.
        ''' </summary>
        Private ReadOnly obligatorio As Boolean
        Private ReadOnly txtValor As New TextBox With {.Location = New Point(12, 30), .Width = 300}

        Public Sub New(titulo As String, etiqueta As String, valor As String, tipo As Char, minimo As Decimal, obligatorio As Boolean, mayusculas As Boolean)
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
            ' Only Cancelar carries a DialogResult of its own. Aceptar has none, so pressing it or
            ' Enter closes nothing until the Aceptar handler decides, and that is what lets the
            ' required-value check hold the dialog open.
            Dim btnCancelar As New Button With {.Text = "Cancelar", .Location = New Point(237, 62), .DialogResult = DialogResult.Cancel}
            AddHandler btnAceptar.Click, AddressOf Aceptar
            Controls.AddRange({New Label With {.Text = etiqueta, .Location = New Point(12, 10), .AutoSize = True}, txtValor, btnAceptar, btnCancelar})
            AcceptButton = btnAceptar
            CancelButton = btnCancelar
        End Sub

        Private Sub Aceptar(sender As Object, e As EventArgs)
            ' Trimmed before both the check and Tag, so "  abc " is returned as "abc" and "   "
            ' counts as empty.
            Dim valor As String = txtValor.Text.Trim
            If obligatorio AndAlso valor = "" Then
                MessageBox.Show("Debe ingresar un valor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                Tag = valor
                ' On a modal dialog this closes it after the handler returns; Tag already holds
                ' the trimmed text for the caller to read.
                DialogResult = DialogResult.OK
            End If
        End Sub

    End Class

End Namespace
