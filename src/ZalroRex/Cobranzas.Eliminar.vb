' Deletes one collection record and undoes its effects in a single SQL Server transaction. Each
' payment detail row first adds its amount back to the balance it had paid down. Rows in other
' tables that point to the collection are then cleared or deleted, and the collection row itself
' is removed last. The method commits and returns True on success. On any error it rolls back,
' shows a message box and returns False.
Imports System.Data
Imports System.Data.SqlClient
Imports BD.ABD


Partial Public Class Cobranzas


    Public Function Eliminar(ByVal valor_de_la_clave_primaria As String, ByVal DetFactura As DataTable) As Boolean


        cnn = New SqlClient.SqlConnection
        Dim DAccesoBD As New BD.ABD
        cnn = DAccesoBD.Abrir

        Dim myCommand As SqlCommand = cnn.CreateCommand()
        ' The named ReadCommitted transaction covers every statement on myCommand, so either all
        ' the balance changes and deletes apply or none do.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CobranzasEliminar")

        myCommand.Connection = cnn
        myCommand.Transaction = myTrans

        Try


            If DetFactura.Rows.Count > 0 Then
                Dim i As Integer
                For i = 0 To DetFactura.Rows.Count - 1
                    Dim importe As Decimal
                    importe = CDec(DetFactura.Rows(i)("Importe"))
                    ' The command is reused for every row, so the old parameters must be cleared
                    ' first or AddWithValue would add duplicate names.
                    myCommand.Parameters.Clear()
                    myCommand.Parameters.AddWithValue("@Importe", importe)
                    ' CodPagare 0 marks an invoice installment; any other value marks a promissory
                    ' note. For example, a row with Importe 150 and CodPagare 0 raises that
                    ' installment's SALDOCUOTA by 150.
                    If DetFactura.Rows(i)("CodPagare") = 0 Then
                        sql = "UPDATE FACTURACOBRAR SET SALDOCUOTA = SALDOCUOTA+ @Importe WHERE CODVENTA = @CodVenta AND CODNUMEROCUOTA = @Cuota"
                        myCommand.Parameters.AddWithValue("@CodVenta", DetFactura.Rows(i)("Codventa"))
                        myCommand.Parameters.AddWithValue("@Cuota", DetFactura.Rows(i)("Cuota"))
                        myCommand.CommandText = sql
                        myCommand.ExecuteNonQuery()
                    Else 'Pagare
                        ' For a promissory note, both the installment's SALDO and the note's total
                        ' SALDOPAGARE are raised by the same amount, so the two stay consistent.
                        myCommand.Parameters.AddWithValue("@CodPagare", DetFactura.Rows(i)("CodPagare"))
                        myCommand.Parameters.AddWithValue("@Cuota", DetFactura.Rows(i)("Cuota"))
                        sql = ""
                        sql = "UPDATE PAGARECUOTAS SET SALDO = SALDO+ @Importe WHERE CODPAGARE = @CodPagare AND NUMEROCUOTA = @Cuota"
                        myCommand.CommandText = sql
                        myCommand.ExecuteNonQuery()
                        sql = ""
                        sql = "UPDATE PAGARE SET SALDOPAGARE = SALDOPAGARE+ @Importe WHERE CODPAGARE = @CodPagare"
                        myCommand.CommandText = sql
                        myCommand.ExecuteNonQuery()
                    End If

                Next i
            End If

            ' From here on, every statement uses only the trimmed collection key.
            myCommand.Parameters.Clear()
            myCommand.Parameters.AddWithValue("@CodCobranza", valor_de_la_clave_primaria.Trim)

            sql = ""

            ' Other collections that reference this one have the reference reset to 0, so none
            ' point at the deleted key.
            sql = "UPDATE COBRANZAS SET CODCOBRANZA_REF = 0 " & vbCrLf & _
                  "WHERE CODCOBRANZA_REF = @CodCobranza"

            myCommand.CommandText = sql
            myCommand.ExecuteNonQuery()

            sql = ""
            ' Dependent rows are removed first, and the COBRANZAS row is deleted last.
            sql = "DELETE FROM CHEQUERECIBIDO WHERE CODCOBRANZA = @CodCobranza"
            myCommand.CommandText = sql
            myCommand.ExecuteNonQuery()



            sql = ""
            sql = "DELETE FROM TARJETA WHERE CODCOBRANZA = @CodCobranza"
            myCommand.CommandText = sql
            myCommand.ExecuteNonQuery()


            sql = ""
            sql = "DELETE FROM NOTACREDITO WHERE CODCOBRANZA = @CodCobranza"
            myCommand.CommandText = sql
            myCommand.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM DEFINIDOS WHERE CODCOBRANZA = @CodCobranza"
            myCommand.CommandText = sql
            myCommand.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM FACTURAAFECTADA WHERE CODCOBRANZA = @CodCobranza"
            myCommand.CommandText = sql
            myCommand.ExecuteNonQuery()
            sql = ""
            sql = "DELETE FROM FACTURAAFECTADA2 WHERE CODCOBRANZA = @CodCobranza"
            myCommand.CommandText = sql
            myCommand.ExecuteNonQuery()


            sql = "DELETE FROM CAJAFACTURASCREDITO WHERE CODCOBRANZA = @CodCobranza"
            myCommand.CommandText = sql
            myCommand.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM COBRANZAS WHERE CODCOBRANZA = @CodCobranza"
            myCommand.CommandText = sql
            myCommand.ExecuteNonQuery()

            myTrans.Commit()
            Eliminar = True

        Catch ex As Exception
            Try
                ' Rolls back using the name given to the transaction at BeginTransaction.
                myTrans.Rollback("CobranzasEliminar")
            Catch exc2 As Exception
                If myTrans.Connection IsNot Nothing Then
                    MsgBox("Error" + vbCrLf + exc2.Message)
                    Eliminar = False
                    ' For a Boolean function, Nothing yields False. The Finally block still runs
                    ' after this Return.
                    Return Nothing
                End If
            End Try
            MsgBox("Error" + vbCrLf + ex.Message)
            Eliminar = False
        Finally
            ' This runs on success, on failure and on the early Return, so the connection is
            ' always closed.
            cnn.Close()
            DAccesoBD.Cerrar(cnn)
        End Try

    End Function


End Class
