' Stand-in for Telerik's commercial UI controls, written for this project (no registry serves them).
Imports System.Collections.ObjectModel

Namespace Telerik.WinControls.UI

    ''' <summary>One row of a RadCheckedDropDownList.</summary>
    Public Class RadCheckedListDataItem
        Private _checked As Boolean
        Friend Owner As RadCheckedDropDownList

        Public Sub New()
        End Sub

        Public Sub New(text As String, Optional value As Object = Nothing)
            Me.Text = text
            Me.Value = value
        End Sub

        Public Property Text As String
        Public Property Value As Object
        Public Property DataBoundItem As Object

        ''' <summary>Changing it updates the owner's text area and drop-down rows.</summary>
        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                If _checked = value Then Return
                _checked = value
                If Owner IsNot Nothing Then Owner.OnItemCheckedChanged(Me)
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>The Items of a RadCheckedDropDownList; keeps each item's owner.</summary>
    Public Class RadCheckedListDataItemCollection
        Inherits Collection(Of RadCheckedListDataItem)

        Private ReadOnly _owner As RadCheckedDropDownList

        Friend Sub New(owner As RadCheckedDropDownList)
            _owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As RadCheckedListDataItem)
            item.Owner = _owner
            MyBase.InsertItem(index, item)
            _owner.OnItemsChanged()
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As RadCheckedListDataItem)
            Me(index).Owner = Nothing
            item.Owner = _owner
            MyBase.SetItem(index, item)
            _owner.OnItemsChanged()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).Owner = Nothing
            MyBase.RemoveItem(index)
            _owner.OnItemsChanged()
        End Sub

        Protected Overrides Sub ClearItems()
            For Each it In Me
                it.Owner = Nothing
            Next
            MyBase.ClearItems()
            _owner.OnItemsChanged()
        End Sub
    End Class

End Namespace
