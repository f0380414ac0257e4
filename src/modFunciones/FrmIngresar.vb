Namespace Global.modFunciones

    ''' <summary>
    ''' Dialogo para ingresar un valor; al aceptar, el valor queda en Tag.
    ''' </summary>
    Public Class FrmIngresar
        Inherits Form

        Public Sub New(titulo As String, etiqueta As String, valor As String, tipo As Char, minimo As Decimal, obligatorio As Boolean, mayusculas As Boolean)
            Throw New NotImplementedException("Issue 5: FrmConvenio, busqueda y grilla")
        End Sub

    End Class

End Namespace
