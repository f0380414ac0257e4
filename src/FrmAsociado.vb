Imports modEntities

''' <summary>
''' Edita los datos del cliente que la grilla muestra y los generadores usan.
''' </summary>
Public Class FrmAsociado
    Inherits Form

    Public Sub New(c As cliente, sesion As ClsVariablesSesion)
        Throw New NotImplementedException("Issue 5: FrmConvenio, busqueda y grilla")
    End Sub

End Class

''' <summary>
''' Sugiere los items que contienen el texto escrito.
''' </summary>
Public Class CustomAutoCompleteSuggestHelper
    Inherits Telerik.WinControls.UI.AutoCompleteSuggestHelper

    Public Sub New(owner As Telerik.WinControls.UI.RadDropDownListElement)
        MyBase.New(owner)
    End Sub

End Class
