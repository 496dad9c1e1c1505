Imports System.Data.SqlClient
Public Class Departamento
    Dim sql As String
    Dim ser As New BD.ABD
    Dim max As New Funcion.Funcion
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    Dim strFecha As String
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha As Date
    Dim b As Date

    Public Function Insertar(ByVal codDepartamento As Integer, _
                             ByVal codUsuario As Integer, _
                             ByVal codEmpresa As String, _
                             ByVal numDepartamento As String, _
                             ByVal desDepartamento As String, _
                             ByVal codPais As String) As Integer

        cnn = New SqlConnection
        cnn = ser.Abrir
        ' Both the code lookup and the INSERT run on this transaction, so they commit together or
        ' not at all.
        Dim tran As SqlTransaction = cnn.BeginTransaction
        Try
            ' The caller's codDepartamento is always replaced here; the stored and returned code comes
            ' from max.MaximoMas1, read in the insert's transaction, which keeps the table locked.
            codDepartamento = max.MaximoMas1("CODDEPARTAMENTO", "DEPARTAMENTO", cnn, tran)
            ' A zero from MaximoMas1 is stored as 1 rather than 0.
            If codDepartamento = 0 Then
                codDepartamento = 1
            End If

            ' strFecha is the day-first text that the server reads, whatever the thread's culture.
            strFecha = max.fechahora()

            ' There is no Catch, so insert errors reach the caller after Finally closes the
            ' connection, which rolls the transaction back.
            sql = ""
            ' codDepartamento and codUsuario are Integers, so splicing them into the text adds
            ' only digits and a possible minus sign. The text fields go through parameters.
            sql = "INSERT INTO DEPARTAMENTO(CODDEPARTAMENTO, " & _
                                            "CODUSUARIO, " & _
                                            "CODEMPRESA, " & _
                                            "NUMDEPARTAMENTO, " & _
                                            "DESDEPARTAMENTO, " & _
                                            "FECGRA, " & _
                                            "CODPAIS) " & _
                          "VALUES( '" & codDepartamento & "', '" & _
                                     codUsuario & _
                                    "', @CODEMPRESA" & _
                                    ", @NUMDEPARTAMENTO" & _
                                    ",@DESDEPARTAMENTO" & _
                                    ",'" & strFecha & _
                                    "',@CODPAIS)"
            cmd = New SqlCommand(sql, cnn, tran)
            ' Appending "" turns a Nothing argument into an empty string, so the column receives
            ' '' instead of the command failing for a parameter with no value.
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa & "")
            cmd.Parameters.AddWithValue("@NUMDEPARTAMENTO", numDepartamento & "")
            cmd.Parameters.AddWithValue("@DESDEPARTAMENTO", desDepartamento & "")
            cmd.Parameters.AddWithValue("@CODPAIS", codPais & "")
            cmd.ExecuteNonQuery()
            ' If ExecuteNonQuery throws, Commit is skipped and the exception propagates.
            tran.Commit()
        Finally
            ser.Cerrar(cnn)
        End Try
        ' The caller must use this returned code, not the value it passed in.
        Return codDepartamento
    End Function

    ''' <summary>
    ''' Returns True whenever the DELETE runs, even if no row matched, because the affected-row
    ''' count is ignored. Any database error yields False.
    ''' </summary>
    Public Function Eliminar(ByVal valor_de_la_clave_primaria As String) As Boolean
        ' Abrir is outside the Try, so a failure to connect propagates instead of returning False.
        cnn = ser.Abrir
        sql = ""
        Try
            sql = ("DELETE FROM " & "DEPARTAMENTO" & " WHERE CODDEPARTAMENTO = @CODDEPARTAMENTO")
            cmd = New SqlCommand(sql, cnn)
            ' A Nothing key makes Trim throw inside the Try, which also ends in False.
            cmd.Parameters.AddWithValue("@CODDEPARTAMENTO", valor_de_la_clave_primaria.Trim)
            cmd.ExecuteNonQuery()
        Catch
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
        Return True
    End Function

    Public Function Modificar(ByVal codDepartamento As Integer, _
                            ByVal codUsuario As Integer, _
                            ByVal numDepartamento As String, _
                            ByVal desDepartamento As String, _
                            ByVal codPais As String) As Boolean

        cnn = New SqlConnection
        cnn = ser.Abrir()

        ' fechahora is called before the Try, so its failure propagates while the connection
        ' opened above stays open.
        strFecha = max.fechahora()

        Try
            sql = ""
            ' The row is chosen by CODDEPARTAMENTO alone, and CODEMPRESA is never changed. If no
            ' row matches, the method still returns True.
            sql = "UPDATE DEPARTAMENTO SET " & _
                  "CODUSUARIO = '" & codUsuario & "', " & _
                  "NUMDEPARTAMENTO = @NUMDEPARTAMENTO, " & _
                  "DESDEPARTAMENTO = @DESDEPARTAMENTO, " & _
                  "FECGRA = '" & strFecha & "', " & _
                  "CODPAIS = @CODPAIS" & _
                " WHERE CODDEPARTAMENTO='" & codDepartamento & "'"
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@NUMDEPARTAMENTO", numDepartamento & "")
            cmd.Parameters.AddWithValue("@DESDEPARTAMENTO", desDepartamento & "")
            cmd.Parameters.AddWithValue("@CODPAIS", codPais & "")
            cmd.ExecuteNonQuery()
        Catch
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns one table of codes for the company in no set order, because there is no ORDER BY.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal cod_empresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        da = New SqlDataAdapter("SELECT CODDEPARTAMENTO FROM DEPARTAMENTO WHERE CODEMPRESA = " & cod_empresa & "" & "", cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            ' The connection is closed even when Fill throws, and the exception still reaches the
            ' caller.
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, ByVal codigo_empresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        ' The comma join keeps only departments whose CODPAIS has a matching PAIS row. For
        ' example, a department pointing at a missing country returns an empty table.
        sql = "SELECT " & _
              "RTRIM(P.NUMPAIS) AS NUMPAIS, " & _
              "RTRIM(D.NUMDEPARTAMENTO) AS NUMDEPARTAMENTO, " & _
              "RTRIM(D.DESDEPARTAMENTO) AS DESDEPARTAMENTO, " & _
              "D.CODDEPARTAMENTO FROM PAIS P, DEPARTAMENTO D WHERE D.CODDEPARTAMENTO = " & codigo_de_busqueda & _
              " AND D.CODEMPRESA = " & codigo_empresa & _
              " AND D.CODPAIS = P.CODPAIS "
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    Public Function CargarDepartamento(ByVal codigo_empresa As String, ByVal codpais As String) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT CODDEPARTAMENTO," & _
              "RTRIM(DESDEPARTAMENTO) AS DESDEPARTAMENTO " & _
              "FROM DEPARTAMENTO " & _
              "WHERE CODEMPRESA = @CODEMPRESA and CODpais = @CODPAIS "
        da = New SqlDataAdapter(sql, cnn)
        ' Both values are sent as strings and matched against CODEMPRESA and CODPAIS. Nothing
        ' becomes an empty string, as in Insertar.
        da.SelectCommand.Parameters.AddWithValue("@CODEMPRESA", codigo_empresa & "")
        da.SelectCommand.Parameters.AddWithValue("@CODPAIS", codpais & "")
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

End Class
