Imports SentDepartamento

''' <summary>
''' Tests the insert, lookup, update and delete methods of Departamento against the DEPARTAMENTO and
''' PAIS tables, which are emptied before each test. Insertar returns the new department's code, and
''' FECGRA must hold today's date after both Insertar and Modificar, whatever the thread's culture.
''' </summary>
Public Class DepartamentoTests
    Inherits Db

    Public Sub New()
        MyBase.New("DEPARTAMENTO", "PAIS")
    End Sub

    <Fact>
    Public Sub Insertar_step_through_and_list_by_country()
        Exec("INSERT INTO PAIS (CODPAIS, NUMPAIS) VALUES (1, 'PY')")
        Dim d As New Departamento
        ' On an emptied table Insertar returns code 1 and then code 2.
        Assert.Equal(1, d.Insertar(0, 3, "1", "01", "Central", "1"))
        Assert.Equal(2, d.Insertar(0, 3, "1", "02", "Cordillera", "2"))
        Assert.Equal(2, d.DsRecorrerCodigo(1).Tables(0).Rows.Count)
        Dim fila = d.DsRecorrerDescripcion(1, 1).Tables(0).Rows(0)
        Assert.Equal("PY", fila("NUMPAIS"))
        Assert.Equal("Central", fila("DESDEPARTAMENTO"))
        ' Although two departments exist, the list for these arguments holds only one row.
        Dim lista = d.CargarDepartamento("1", "1").Tables(0)
        Assert.Equal(1, lista.Rows.Count)
        Assert.Equal(Today, CDate(Rows("SELECT FECGRA FROM DEPARTAMENTO WHERE CODDEPARTAMENTO = 2").Rows(0)(0)).Date)
    End Sub

    <Fact>
    Public Sub Modificar_and_Eliminar()
        Dim d As New Departamento
        d.Insertar(0, 3, "1", "01", "Central", "1")
        ' PAIS is seeded after the insert, and the lookup below still shows the country, so the
        ' link is resolved when the query runs.
        Exec("INSERT INTO PAIS (CODPAIS, NUMPAIS) VALUES (1, 'PY')")
        Assert.True(d.Modificar(1, 4, "11", "Dpto. Central", "1"))
        Assert.Equal("Dpto. Central", d.CargarDepartamento("1", "1").Tables(0).Rows(0)("DESDEPARTAMENTO"))
        Assert.Equal("11", d.DsRecorrerDescripcion(1, 1).Tables(0).Rows(0)("NUMDEPARTAMENTO"))
        Assert.True(d.Eliminar("1"))
        Assert.Equal(0, d.DsRecorrerCodigo(1).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub the_date_is_stamped_whatever_the_machines_culture()
        ' Replacing the es-PY culture set by Db checks that the stored date does not depend on
        ' culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Dim d As New Departamento
        d.Insertar(0, 3, "1", "01", "Central", "1")
        Assert.Equal(Today, CDate(Rows("SELECT FECGRA FROM DEPARTAMENTO").Rows(0)(0)).Date)
        ' Clearing FECGRA shows that Modificar stamps the date again rather than keeping the old
        ' one.
        Exec("UPDATE DEPARTAMENTO SET FECGRA = NULL")
        Assert.True(d.Modificar(1, 4, "01", "Central", "1"))
        Assert.Equal(Today, CDate(Rows("SELECT FECGRA FROM DEPARTAMENTO").Rows(0)(0)).Date)
    End Sub

End Class
