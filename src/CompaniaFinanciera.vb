''' <summary>
''' Plain container of ten string properties for a single debit row, with amounts and flags kept as
''' unparsed text.
''' </summary>
Public Class CompaniaFinanciera
    Property IDENTIFICADOR_DEBITO As String
    Property CUIL As String
    Property NOMBRE_APELLIDO As String
    Property NUMERO_DOCUMENTO As String
    Property MONTO As String
    Property PERIODO_ABONADO As String
    Property DEBITADO As String
    Property COMENTARIO As String
    Property DATO_OPCIONAL As String
    Property DATO_OPCIONAL_2 As String

End Class
