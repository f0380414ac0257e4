' Stand-in for Telerik's commercial UI controls, written for this project (no registry serves them).
Imports System.Collections
Imports System.ComponentModel

Namespace Telerik.WinControls.UI

    ''' <summary>
    ''' Checked drop-down: a read-only text area with the checked items' texts joined by "; " and an
    ''' arrow button that opens a list of check boxes. With AutoCompleteMode Suggest, typing filters
    ''' the rows through DropDownListElement.AutoCompleteSuggest.
    ''' </summary>
    Public Class RadCheckedDropDownList
        Inherits UserControl

        Private Const TextoTodos As String = "Seleccionar todo"

        Private WithEvents txt As New TextBox With {.ReadOnly = True, .BackColor = SystemColors.Window, .Dock = DockStyle.Fill}
        Private WithEvents btn As New Button With {.Dock = DockStyle.Right, .Width = 20, .TabStop = False}
        Private WithEvents lst As New CheckedListBox With {.CheckOnClick = True, .IntegralHeight = False, .BorderStyle = BorderStyle.None}
        Private WithEvents popup As New ToolStripDropDown With {.Padding = Padding.Empty}
        Private ReadOnly host As ToolStripControlHost
        Private ReadOnly _items As RadCheckedListDataItemCollection
        Private ReadOnly _element As RadDropDownListElement
        Private _dataSource As Object
        Private _displayMember As String = ""
        Private _valueMember As String = ""
        Private _showCheckAll As Boolean

        Private visibles As New List(Of RadCheckedListDataItem) ' rows shown after filtering
        Private conTodos As Boolean                             ' row 0 is "Seleccionar todo"
        Private filtro As String                                ' Nothing when not filtering
        Private sincronizando As Boolean
        Private cargando As Boolean
        Private cerradoEn As DateTime

        Public Sub New()
            _items = New RadCheckedListDataItemCollection(Me)
            _element = New RadDropDownListElement(Me)
            Controls.Add(txt)
            Controls.Add(btn)
            host = New ToolStripControlHost(lst) With {.AutoSize = False, .Margin = Padding.Empty, .Padding = Padding.Empty}
            popup.Items.Add(host)
            Size = New Size(150, txt.PreferredHeight)
        End Sub

        Public Property FormattingEnabled As Boolean
        ''' <summary>
        ''' Stored and never read in this stub, so the user cannot resize the drop-down. In Telerik,
        ''' this setting shows a sizing grip on the popup.
        ''' </summary>
        Public Property DropDownSizingMode As SizingMode
        Public Property AutoCompleteMode As AutoCompleteMode

        Public Property ShowCheckAllItems As Boolean
            Get
                Return _showCheckAll
            End Get
            Set(value As Boolean)
                _showCheckAll = value
                OnItemsChanged()
            End Set
        End Property

        Public Property DisplayMember As String
            Get
                Return _displayMember
            End Get
            Set(value As String)
                _displayMember = If(value, "")
                Enlazar()
            End Set
        End Property

        Public Property ValueMember As String
            Get
                Return _valueMember
            End Get
            Set(value As String)
                _valueMember = If(value, "")
                Enlazar()
            End Set
        End Property

        ''' <summary>An IEnumerable or IListSource; setting it rebuilds Items, all unchecked.</summary>
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                _dataSource = value
                Enlazar()
            End Set
        End Property

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property DropDownListElement As RadDropDownListElement
            Get
                Return _element
            End Get
        End Property

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property Items As RadCheckedListDataItemCollection
            Get
                Return _items
            End Get
        End Property

        ''' <summary>The checked items, in order.</summary>
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property CheckedItems As List(Of RadCheckedListDataItem)
            Get
                Return _items.Where(Function(i) i.Checked).ToList()
            End Get
        End Property

        ' ---- data binding ----

        Private Sub Enlazar()
            If _dataSource Is Nothing AndAlso _items.Count = 0 Then Return
            cargando = True
            Try
                _items.Clear()
                Dim lista As IEnumerable = If(TypeOf _dataSource Is IListSource, DirectCast(_dataSource, IListSource).GetList(), TryCast(_dataSource, IEnumerable))
                If lista IsNot Nothing AndAlso Not TypeOf lista Is String Then
                    For Each o In lista
                        _items.Add(New RadCheckedListDataItem(Convert.ToString(Leer(o, _displayMember)), Leer(o, _valueMember)) With {.DataBoundItem = o})
                    Next
                End If
            Finally
                cargando = False
            End Try
            OnItemsChanged()
        End Sub

        Private Shared Function Leer(o As Object, miembro As String) As Object
            If o Is Nothing OrElse miembro = "" Then Return o
            Dim p = TypeDescriptor.GetProperties(o).Find(miembro, True)
            Return If(p Is Nothing, o, p.GetValue(o))
        End Function

        ' ---- notifications from the items ----

        Friend Sub OnItemsChanged()
            If cargando Then Return
            AplicarFiltro()
            CargarFilas()
            ActualizarTexto()
        End Sub

        Friend Sub OnItemCheckedChanged(item As RadCheckedListDataItem)
            If cargando OrElse sincronizando Then Return
            ActualizarTexto()
            SincronizarFilas()
        End Sub

        ' ---- text area and rows ----

        Private Sub ActualizarTexto()
            If filtro Is Nothing Then txt.Text = String.Join("; ", CheckedItems.Select(Function(i) i.Text))
        End Sub

        Private Function TodosMarcados() As Boolean
            Return _items.Count > 0 AndAlso _items.All(Function(i) i.Checked)
        End Function

        Private Sub AplicarFiltro()
            Dim ayuda = If(_element.AutoCompleteSuggest, New AutoCompleteSuggestHelper(_element))
            visibles = If(String.IsNullOrEmpty(filtro), _items.ToList(), ayuda.Filtrar(_items, filtro))
            conTodos = _showCheckAll AndAlso String.IsNullOrEmpty(filtro)
        End Sub

        Private Sub CargarFilas()
            sincronizando = True
            lst.BeginUpdate()
            lst.Items.Clear()
            If conTodos Then lst.Items.Add(TextoTodos, TodosMarcados())
            For Each it In visibles
                lst.Items.Add(it.Text, it.Checked)
            Next
            lst.EndUpdate()
            sincronizando = False
        End Sub

        Private Sub SincronizarFilas()
            Dim desde = If(conTodos, 1, 0)
            If lst.Items.Count <> visibles.Count + desde Then CargarFilas() : Return
            sincronizando = True
            If conTodos AndAlso lst.GetItemChecked(0) <> TodosMarcados() Then lst.SetItemChecked(0, TodosMarcados())
            For i = 0 To visibles.Count - 1
                If lst.GetItemChecked(i + desde) <> visibles(i).Checked Then lst.SetItemChecked(i + desde, visibles(i).Checked)
            Next
            sincronizando = False
        End Sub

        ' ---- drop-down ----

        Private Sub AbrirLista()
            lst.Font = Font
            host.Size = New Size(Math.Max(Width, _element.DropDownWidth), Math.Max(20, _element.DropDownHeight))
            If Not popup.Visible Then popup.Show(Me, New Point(0, Height))
            lst.Focus()
        End Sub

        Private Sub btn_Click(sender As Object, e As EventArgs) Handles btn.Click
            ' A click on the button while open already closed it (AutoClose): do not reopen.
            If popup.Visible OrElse (DateTime.Now - cerradoEn).TotalMilliseconds < 250 Then popup.Close() : Return
            AbrirLista()
        End Sub

        Private Sub popup_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs) Handles popup.Closed
            cerradoEn = DateTime.Now
            If filtro IsNot Nothing Then
                filtro = Nothing
                AplicarFiltro()
                CargarFilas()
            End If
            ActualizarTexto()
        End Sub

        Private Sub lst_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles lst.ItemCheck
            If sincronizando Then Return
            Dim marcar = (e.NewValue = CheckState.Checked)
            sincronizando = True
            Try
                If conTodos AndAlso e.Index = 0 Then
                    For Each it In _items
                        it.Checked = marcar
                    Next
                Else
                    visibles(e.Index - If(conTodos, 1, 0)).Checked = marcar
                End If
            Finally
                sincronizando = False
            End Try
            ActualizarTexto()
            ' The other rows ("Seleccionar todo" or the items) follow once this check has settled.
            If lst.IsHandleCreated Then lst.BeginInvoke(New MethodInvoker(AddressOf SincronizarFilas))
        End Sub

        Private Sub Teclas_KeyDown(sender As Object, e As KeyEventArgs) Handles txt.KeyDown, lst.KeyDown
            If sender Is txt AndAlso (e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.F4) Then AbrirLista() : e.Handled = True
            If sender Is lst AndAlso e.KeyCode = Keys.Enter Then popup.Close() : e.Handled = True
        End Sub

        ''' <summary>Typing (in the text area or the open list) edits the filter text.</summary>
        Private Sub Teclas_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txt.KeyPress, lst.KeyPress
            If AutoCompleteMode <> AutoCompleteMode.Suggest AndAlso AutoCompleteMode <> AutoCompleteMode.SuggestAppend Then Return
            Dim f = If(filtro, "")
            If e.KeyChar = ChrW(8) Then
                If f.Length > 0 Then f = f.Substring(0, f.Length - 1)
            ElseIf Not Char.IsControl(e.KeyChar) AndAlso Not (sender Is lst AndAlso e.KeyChar = " "c) Then
                f &= e.KeyChar ' a space in the list toggles the row instead
            Else
                Return
            End If
            e.Handled = True
            filtro = f
            txt.Text = f
            AplicarFiltro()
            CargarFilas()
            AbrirLista()
        End Sub

        Private Sub btn_Paint(sender As Object, e As PaintEventArgs) Handles btn.Paint
            Dim cx = btn.Width \ 2, cy = btn.Height \ 2
            e.Graphics.FillPolygon(SystemBrushes.ControlText, {New Point(cx - 4, cy - 2), New Point(cx + 4, cy - 2), New Point(cx, cy + 2)})
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then popup.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
