Imports System.ComponentModel

Namespace Global.modFunciones

    ''' <summary>
    ''' Lista que la grilla puede ordenar por columna. Envuelve la lista dada: ordenar reordena esa
    ''' misma lista.
    ''' </summary>
    Public Class SortList(Of T)
        Inherits BindingList(Of T)

        Private _ordenada As Boolean
        Private _propiedad As PropertyDescriptor
        Private _direccion As ListSortDirection

        Public Sub New(lst As List(Of T))
            ' BindingList wraps lst instead of copying it, so the reordering done by ApplySortCore
            ' shows in the caller's list too.
            MyBase.New(lst)
        End Sub

        Protected Overrides ReadOnly Property SupportsSortingCore As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides ReadOnly Property IsSortedCore As Boolean
            Get
                Return _ordenada
            End Get
        End Property

        Protected Overrides ReadOnly Property SortPropertyCore As PropertyDescriptor
            Get
                Return _propiedad
            End Get
        End Property

        Protected Overrides ReadOnly Property SortDirectionCore As ListSortDirection
            Get
                Return _direccion
            End Get
        End Property

        Protected Overrides Sub ApplySortCore(prop As PropertyDescriptor, direction As ListSortDirection)
            ' Comparer(Of Object).Default needs property values that implement IComparable.
            ' OrderBy is stable, so rows with equal values keep their relative order. ToList
            ' materialises the result before anything is written back, because Items is the
            ' sequence being enumerated.
            Dim orden = If(direction = ListSortDirection.Ascending,
                           Items.OrderBy(Function(x) prop.GetValue(x), Comparer(Of Object).Default),
                           Items.OrderByDescending(Function(x) prop.GetValue(x), Comparer(Of Object).Default)).ToList
            For i As Integer = 0 To orden.Count - 1
                ' Writing through Items goes straight to the wrapped list and bypasses SetItem, so
                ' no per-row events fire. The single Reset afterwards makes the grid rebind.
                Items(i) = orden(i)
            Next
            _ordenada = True
            _propiedad = prop
            _direccion = direction
            OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
        End Sub

        Protected Overrides Sub RemoveSortCore()
            ' Only the flags are cleared; the list keeps its last sorted order, because the
            ' earlier order is not stored.
            _ordenada = False
            _propiedad = Nothing
        End Sub

    End Class

End Namespace
