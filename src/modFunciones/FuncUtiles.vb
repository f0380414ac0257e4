Imports Telerik.WinControls.UI

Namespace Global.modFunciones

    ''' <summary>
    ''' Funciones de uso comun.
    ''' </summary>
    Public Module FuncUtiles

        ''' <summary>
        ''' Ensancha la lista desplegable hasta el texto mas largo de sus items.
        ''' </summary>
        Public Sub cbxAjustaAnchoLista(cbx As RadCheckedDropDownList)
            Dim ancho As Integer = cbx.Width
            For Each item As RadCheckedListDataItem In cbx.Items
                ancho = Math.Max(ancho, TextRenderer.MeasureText(item.Text, cbx.Font).Width + SystemInformation.VerticalScrollBarWidth + 20)
            Next
            cbx.DropDownListElement.DropDownWidth = ancho
        End Sub

        Public Sub SeleccionarTodosRadCombobox(cbx As RadCheckedDropDownList)
            For Each item As RadCheckedListDataItem In cbx.Items
                item.Checked = True
            Next
        End Sub

        Public Sub DataGridView2Excel(titulo As String, dgv As DataGridView, filtros As Object, subtitulo As String, pie As String)
            Throw New NotImplementedException("Issue 5: FrmConvenio, busqueda y grilla")
        End Sub

        Public Sub DataGridView2Excel(dgv As DataGridView)
            Throw New NotImplementedException("Issue 5: FrmConvenio, busqueda y grilla")
        End Sub

        Public Sub CrearArchivoTxt(preguntar As Boolean, titulo As String, directorio As String, contenido As String, nombre As String, extension As String,
                                   codificacion As Object, abrir As Boolean, agregar As Boolean, mensaje As String)
            Throw New NotImplementedException("Issue 4: Rendiciones, asentar las respuestas")
        End Sub

        Public Function CargarBarraDeProgreso() As Form
            Throw New NotImplementedException("Issue 3: Rendiciones, importar las respuestas")
        End Function

        Public Sub CerrarBarraDeProgreso(frm As Form)
            Throw New NotImplementedException("Issue 3: Rendiciones, importar las respuestas")
        End Sub

        Public Function CerosAIzq(valor As String, largo As Integer, relleno As String, quitarGuiones As Boolean) As String
            Throw New NotImplementedException("Issue 3: Rendiciones, importar las respuestas")
        End Function

        Public Function FormularioProgreso(pgb As ProgressBar, lbl As Label) As Form
            Throw New NotImplementedException("Issue 3: Rendiciones, importar las respuestas")
        End Function

    End Module

End Namespace
