Imports System.Globalization
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Test rows and checks go through the same setting and SqlClient as the parts.</summary>
Public MustInherit Class Db

    ''' <summary>The parts show a MsgBox on their error paths; a thread closes each one, as a user would.</summary>
    Shared Sub New()
        Dim closer As New Thread(Sub()
                                     While True
                                         For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                             If f.GetType().Name = "MessageBoxForm" Then f.Invoke(Sub() f.Close())
                                         Next
                                         Thread.Sleep(50)
                                     End While
                                 End Sub)
        closer.IsBackground = True
        closer.Start()
    End Sub

    Protected Sub New(ParamArray tablas() As String)
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PY")
        For Each t In tablas
            Exec("DELETE FROM " & t)
        Next
    End Sub

    Protected Shared Function Exec(sql As String, ParamArray valores() As Object) As Integer
        Using cnn = New BD.ABD().Abrir(), cmd As New SqlCommand(sql, cnn)
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>A table of text columns with the given rows, as the parts' callers build them.</summary>
    Protected Shared Function Tabla(columnas As String, ParamArray filas()() As Object) As DataTable
        Dim t As New DataTable
        For Each c In columnas.Split(","c)
            t.Columns.Add(c)
        Next
        For Each f In filas
            t.Rows.Add(f)
        Next
        Return t
    End Function

    ''' <summary>The connection that a part's last call left in its cnn field.</summary>
    Protected Shared Function Conexion(parte As Object) As SqlConnection
        Return CType(parte.GetType().GetField("cnn", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(parte), SqlConnection)
    End Function

    Protected Shared Function Rows(sql As String, ParamArray valores() As Object) As DataTable
        Using cnn = New BD.ABD().Abrir(), da As New SqlDataAdapter(sql, cnn)
            For i = 0 To valores.Length - 1
                da.SelectCommand.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            Dim t As New DataTable
            da.Fill(t)
            Return t
        End Using
    End Function

End Class
