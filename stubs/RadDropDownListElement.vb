' Stand-in for Telerik's commercial UI controls, written for this project (no registry serves them).
Namespace Telerik.WinControls.UI

    ''' <summary>Drop-down settings of a RadCheckedDropDownList.</summary>
    Public Class RadDropDownListElement

        Public Sub New(owner As RadCheckedDropDownList)
            Me.Owner = owner
            AutoCompleteSuggest = New AutoCompleteSuggestHelper(Me)
        End Sub

        Public ReadOnly Property Owner As RadCheckedDropDownList
        ''' <summary>Filters the drop-down rows while the user types.</summary>
        Public Property AutoCompleteSuggest As AutoCompleteSuggestHelper
        Public Property DropDownHeight As Integer = 106
        ''' <summary>The drop-down is max(control Width, DropDownWidth) wide.</summary>
        Public Property DropDownWidth As Integer
    End Class

    ''' <summary>Decides which rows stay visible for the typed text.</summary>
    Public Class AutoCompleteSuggestHelper

        Public Sub New(owner As RadDropDownListElement)
            Me.Owner = owner
        End Sub

        Public ReadOnly Property Owner As RadDropDownListElement
        Public Property SuggestMode As SuggestMode = SuggestMode.StartsWith

        ''' <summary>Items whose Text contains / starts with texto (case-insensitive), in order.</summary>
        Public Overridable Function Filtrar(items As IEnumerable(Of RadCheckedListDataItem), texto As String) As List(Of RadCheckedListDataItem)
            If String.IsNullOrEmpty(texto) Then Return items.ToList()
            Const cmp = StringComparison.CurrentCultureIgnoreCase
            Return items.Where(Function(i)
                                   Dim t = If(i.Text, "")
                                   If SuggestMode = SuggestMode.Contains Then Return t.IndexOf(texto, cmp) >= 0
                                   Return t.StartsWith(texto, cmp)
                               End Function).ToList()
        End Function
    End Class

End Namespace
