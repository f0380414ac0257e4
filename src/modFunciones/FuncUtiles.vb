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

        ''' <summary>
        ''' Exporta las columnas y filas visibles de la grilla a un archivo .csv (separado por ";",
        ''' como lo abre Excel en castellano) en el Escritorio, con el titulo en las primeras lineas, y
        ''' avisa donde quedo. Devuelve la ruta.
        ''' </summary>
        Public Function DataGridView2Excel(titulo As String, dgv As DataGridView, filtros As Object, subtitulo As String, pie As String) As String
            Dim texto As New System.Text.StringBuilder
            For Each linea As String In {titulo, subtitulo}
                If Not String.IsNullOrEmpty(linea) Then texto.AppendLine(CampoCsv(linea))
            Next
            Dim columnas = dgv.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).ToList
            texto.AppendLine(String.Join(";", columnas.Select(Function(c) CampoCsv(c.HeaderText))))
            For Each fila As DataGridViewRow In dgv.Rows
                If Not fila.IsNewRow AndAlso fila.Visible Then
                    texto.AppendLine(String.Join(";", columnas.Select(Function(c) CampoCsv(CStr(If(fila.Cells(c.Index).FormattedValue, ""))))))
                End If
            Next
            If Not String.IsNullOrEmpty(pie) Then texto.AppendLine(CampoCsv(pie))
            Dim nombre As String = If(String.IsNullOrEmpty(titulo), dgv.Name, titulo.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)(0))
            For Each c As Char In IO.Path.GetInvalidFileNameChars
                nombre = nombre.Replace(c, "_"c)
            Next
            Dim ruta As String = IO.Path.Combine(FileIO.SpecialDirectories.Desktop, nombre.Trim(" "c, "."c) & "_" & Now.ToString("yyyyMMdd_HHmmss") & ".csv")
            IO.File.WriteAllText(ruta, texto.ToString, New System.Text.UTF8Encoding(True))
            MessageBox.Show("Se exporto el archivo " & ruta, "Exportar a Excel", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return ruta
        End Function

        Public Function DataGridView2Excel(dgv As DataGridView) As String
            Return DataGridView2Excel("", dgv, Nothing, "", "")
        End Function

        Private Function CampoCsv(valor As String) As String
            If valor.IndexOfAny({";"c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return valor
            Return """" & valor.Replace("""", """""") & """"
        End Function

        ''' <summary>
        ''' Escribe el contenido en el archivo nombre + extension de la carpeta (la extension no se
        ''' repite si el nombre ya la trae); con agregar, lo suma al final del archivo existente. Sin
        ''' codificacion, UTF-8. preguntar, titulo, abrir y mensaje no los usa ningun llamador (pasan
        ''' False y ""), y no hacen nada.
        ''' </summary>
        Public Sub CrearArchivoTxt(preguntar As Boolean, titulo As String, directorio As String, contenido As String, nombre As String, extension As String,
                                   codificacion As System.Text.Encoding, abrir As Boolean, agregar As Boolean, mensaje As String)
            If Not nombre.EndsWith(extension, StringComparison.OrdinalIgnoreCase) Then nombre &= extension
            Dim ruta As String = IO.Path.Combine(directorio, nombre)
            If agregar Then
                IO.File.AppendAllText(ruta, contenido, If(codificacion, System.Text.Encoding.UTF8))
            Else
                IO.File.WriteAllText(ruta, contenido, If(codificacion, System.Text.Encoding.UTF8))
            End If
        End Sub

        ''' <summary>
        ''' Muestra una ventana de espera con una barra continua, para los procesos que no informan
        ''' avance; se cierra con CerrarBarraDeProgreso.
        ''' </summary>
        Public Function CargarBarraDeProgreso() As Form
            Dim frm As Form = FormularioProgreso(New ProgressBar With {.Style = ProgressBarStyle.Marquee}, New Label With {.Text = "Procesando, espere por favor..."})
            frm.Show()
            Return frm
        End Function

        Public Sub CerrarBarraDeProgreso(frm As Form)
            frm.Close()
        End Sub

        ''' <summary>
        ''' Completa el valor a la izquierda con el relleno hasta el largo dado; con quitarGuiones saca
        ''' antes los guiones, asi el CUIT "30-71234567-9" da "30712345679".
        ''' </summary>
        Public Function CerosAIzq(valor As String, largo As Integer, relleno As String, quitarGuiones As Boolean) As String
            If quitarGuiones Then valor = valor.Replace("-", "")
            Return valor.Trim.PadLeft(largo, relleno(0))
        End Function

        ''' <summary>
        ''' Una ventana chica de avance con la barra y la etiqueta dadas, que el que llama muestra y
        ''' actualiza. La barra vuelve a cero. Al cerrarse, la ventana suelta la barra y la etiqueta antes
        ''' de descartarse, para que sirvan para la ventana del archivo siguiente.
        ''' </summary>
        Public Function FormularioProgreso(pgb As ProgressBar, lbl As Label) As Form
            Dim frm As New Form With {.Text = "Procesando", .FormBorderStyle = FormBorderStyle.FixedDialog, .ControlBox = False,
                                      .ShowInTaskbar = False, .StartPosition = FormStartPosition.CenterScreen, .ClientSize = New Size(400, 70)}
            pgb.Minimum = 0
            pgb.Value = 0
            pgb.SetBounds(12, 12, 376, 23)
            lbl.SetBounds(12, 42, 376, 20)
            frm.Controls.AddRange({pgb, lbl})
            AddHandler frm.FormClosed, Sub() frm.Controls.Clear()
            Return frm
        End Function

    End Module

End Namespace
