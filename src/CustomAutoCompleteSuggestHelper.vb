''' <summary>
''' Sugiere los items que contienen el texto escrito.
''' </summary>
Public Class CustomAutoCompleteSuggestHelper
    Inherits Telerik.WinControls.UI.AutoCompleteSuggestHelper

    Public Sub New(owner As Telerik.WinControls.UI.RadDropDownListElement)
        MyBase.New(owner)
    End Sub

End Class
