Namespace Global.modFunciones

    ''' <summary>
    ''' Lista que la grilla puede ordenar por columna.
    ''' </summary>
    Public Class SortList(Of T)
        Inherits System.ComponentModel.BindingList(Of T)

        Public Sub New(lst As List(Of T))
            MyBase.New(lst)
        End Sub

    End Class

End Namespace
