' Stand-in for Telerik's commercial Reporting controls, written for this project (no registry serves them).
Imports System.Collections
Imports System.ComponentModel

Namespace Telerik.ReportViewer.WinForms

    ''' <summary>Plain renderer: the report's title on top and its rows in a read-only grid.</summary>
    Public Class ReportViewer
        Inherits UserControl

        Private ReadOnly titulo As New Label With {.Dock = DockStyle.Top, .Height = 28, .TextAlign = ContentAlignment.MiddleLeft}
        Private ReadOnly grilla As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AutoGenerateColumns = True,
                                                          .AllowUserToAddRows = False, .AllowUserToDeleteRows = False}

        Public Sub New()
            Controls.Add(grilla)
            Controls.Add(titulo)
        End Sub

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property Report As Global.Telerik.Reporting.Report

        Public Sub RefreshReport()
            If Report Is Nothing Then
                titulo.Text = ""
                grilla.DataSource = Nothing
                Return
            End If
            titulo.Text = If(String.IsNullOrEmpty(Report.DocumentName), Report.Name, Report.DocumentName)
            grilla.DataSource = ComoLista(Report.DataSource)
        End Sub

        ''' <summary>The grid binds IList/IListSource; other sequences are copied to a typed List.</summary>
        Private Shared Function ComoLista(ds As Object) As Object
            If ds Is Nothing OrElse TypeOf ds Is IList OrElse TypeOf ds Is IListSource OrElse Not TypeOf ds Is IEnumerable Then Return ds
            Dim filas = DirectCast(ds, IEnumerable).Cast(Of Object)().ToList()
            If filas.Count = 0 Then Return Nothing
            Dim lista = DirectCast(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(filas(0).GetType())), IList)
            For Each f In filas
                lista.Add(f)
            Next
            Return lista
        End Function
    End Class

End Namespace
