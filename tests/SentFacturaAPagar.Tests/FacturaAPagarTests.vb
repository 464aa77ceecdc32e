' The public methods of FacturaAPagar against the database that App.config names ("BD"), with the
' sample data of examples/datos.sql for company 1. One class, so the tests run one at a time.
Public Class FacturaAPagarTests
    ''' <summary>
    ''' xUnit makes a new instance of this class for each test, so each test gets a fresh
    ''' FacturaAPagar and the constructor's culture again, even after an earlier test switched its
    ''' thread to en-US.
    ''' </summary>
    Private ReadOnly factura As New FacturaAPagar

    Public Sub New()
        ' The default reaches threads started later; the thread already running keeps its own
        ' culture, so it is set next as well.
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("es-PY")
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
    End Sub

    Private Shared Function Tabla(columnas As String(), ParamArray filas As Object()()) As DataTable
        ' Columns added by name alone hold strings, so every cell is stored as text: the
        ' instalment number 1 becomes "1", and amounts and dates stay in the form they are written
        ' in.
        Dim t As New DataTable
        For Each columna In columnas
            t.Columns.Add(columna)
        Next
        For Each fila In filas
            t.Rows.Add(fila)
        Next
        Return t
    End Function

    Private Shared Function Cuotas(ParamArray filas As Object()()) As DataTable
        Return Tabla({"cuota", "importe", "vencimiento"}, filas)
    End Function

    Private Shared Function Iva(ParamArray filas As Object()()) As DataTable
        Return Tabla({"Codigo", "Importe", "Impuesto"}, filas)
    End Function

    Private Function Insertar(Optional empresa As Int64 = 1, Optional modalidad As String = "1",
                              Optional detpaganza As DataTable = Nothing, Optional estado As String = "5",
                              Optional total As String = "1234567.50") As Int64
        ' The defaults agree with one another: instalments of 1.000.000,50 and 234.567 add up to
        ' the total 1234567.50, and the VAT row's 112.233,41 equals the 112233.41 of the header;
        ' header amounts are plain digits with a point, detail amounts are in es-PY form.
        Return factura.insertar(1, 0, 1, 1, empresa, 1, 1, 1, "001-001-0000001", New Date(2026, 12, 15), "1", "1",
                                "0", total, "112233.41", total, "0", "R01", estado,
                                If(detpaganza, Cuotas({1, "1.000.000,50", "15/01/2027"}, {2, "234.567", "15/02/2027"})),
                                1, modalidad, Iva({1, "1.234.567,50", "112.233,41"}), "Mercaderías")
    End Function

    Private Shared Function Valor(sql As String) As Object
        ' Each query opens its own connection through ABD and closes it on leaving; ExecuteScalar
        ' gives the first column of the first row, or Nothing when no row comes back, and its
        ' result is ignored for UPDATE and DELETE.
        Using cnn = New BD.ABD().Abrir()
            Return New SqlCommand(sql, cnn).ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub InsertarGuardaCabeceraCuotasOrdenEIva()
        Dim codigo = Insertar()
        ' 0 is what a failed insert returns, so a positive code is the first sign that the rows
        ' were written.
        Assert.True(codigo > 0)
        Assert.Equal(1234567.5D, CDec(Valor("SELECT TOTALCOMPRA FROM COMPRAS WHERE CODCOMPRA = " & codigo)))
        Assert.Equal(5L, CLng(Valor("SELECT ESTADO FROM COMPRAS WHERE CODCOMPRA = " & codigo)))
        Assert.Equal(1000000.5D, CDec(Valor("SELECT SALDOCUOTA FROM FACTURAPAGAR WHERE NUMEROCUOTA = 1 AND CODCOMPRA = " & codigo)))
        ' Style 103 prints day/month/year, so the second instalment's "15/02/2027" was stored as
        ' 15 February.
        Assert.Equal("15/02/2027", Valor("SELECT CONVERT(VARCHAR(10), FECHAVCTO, 103) FROM FACTURAPAGAR WHERE NUMEROCUOTA = 2 AND CODCOMPRA = " & codigo))
        ' Every new instalment starts with its balance equal to its amount.
        Assert.Equal(0L, CLng(Valor("SELECT COUNT(*) FROM FACTURAPAGAR WHERE IMPORTECUOTA <> SALDOCUOTA AND CODCOMPRA = " & codigo)))
        Assert.Equal(1234567.5D, CDec(Valor("SELECT IMPORTE FROM ORDENPAGO WHERE CODCOMPRA = " & codigo)))
        Assert.Equal(112233.41D, CDec(Valor("SELECT IMPUESTO FROM MAGICIVA WHERE CODCOMPRA = " & codigo)))
        ' A client whose short dates put the month first stores the same date
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        codigo = Insertar()
        Assert.Equal("15/12/2026", Valor("SELECT CONVERT(VARCHAR(10), FECHACOMPRA, 103) FROM COMPRAS WHERE CODCOMPRA = " & codigo))
        Assert.Equal("15/12/2026", Valor("SELECT CONVERT(VARCHAR(10), FECORDEN, 103) FROM ORDENPAGO WHERE CODCOMPRA = " & codigo))
    End Sub

    <Fact>
    Public Sub InsertarQueFallaDevuelve0YNoGuardaNada()
        ' One number for all four tables: a row left behind in any of them by a failed insert
        ' changes it.
        Dim contar = "SELECT (SELECT COUNT(*) FROM COMPRAS) + (SELECT COUNT(*) FROM FACTURAPAGAR) + " &
                     "(SELECT COUNT(*) FROM ORDENPAGO) + (SELECT COUNT(*) FROM MAGICIVA)"
        Dim antes = Valor(contar)
        ' A header total in es-PY form, which Numero can't read
        Assert.Equal(0L, Insertar(total:="1.234.567,50"))
        ' A due date that the database refuses, after the header row was written
        Assert.Equal(0L, Insertar(detpaganza:=Cuotas({1, "1.234.567,50", "31/02/2027"})))
        ' The second call fails after the header was written, so equal counts show that its header
        ' row was undone too; this holds only because the tests of this class don't run in
        ' parallel.
        Assert.Equal(antes, Valor(contar))
    End Sub

    <Fact>
    Public Sub SoloLaModalidad1GuardaCuotas()
        Dim codigo = Insertar(modalidad:="2")
        ' No instalments at all, though the default table holds two.
        Assert.Equal(0L, CLng(Valor("SELECT COUNT(*) FROM FACTURAPAGAR WHERE CODCOMPRA = " & codigo)))
        Assert.Equal(2L, CLng(Valor("SELECT MODALIDADPAGO FROM COMPRAS WHERE CODCOMPRA = " & codigo)))
    End Sub

    <Fact>
    Public Sub LasOrdenesSeNumeranPorEmpresaDesde1()
        ' Removing company 3's orders first lets the expected numbers 1 and 2 hold on every run of
        ' the test.
        Valor("DELETE FROM ORDENPAGO WHERE CODEMPRESA = 3")
        Dim primera = Insertar(empresa:=3)
        Dim segunda = Insertar(empresa:=3)
        Assert.Equal(1L, CLng(Valor("SELECT NROORDEN FROM ORDENPAGO WHERE CODCOMPRA = " & primera)))
        Assert.Equal(2L, CLng(Valor("SELECT NROORDEN FROM ORDENPAGO WHERE CODCOMPRA = " & segunda)))
    End Sub

    <Fact>
    Public Sub ModificarReemplazaCabeceraCuotasEIvaYConservaLaOrden()
        Dim codigo = Insertar()
        Dim orden = Valor("SELECT NROORDEN FROM ORDENPAGO WHERE CODCOMPRA = " & codigo)
        ' Only the date varies between the two calls; everything else sets the currency to 2, the
        ' total to 500.25 and the VAT code to 2, and puts one instalment and the concept Servicios
        ' in place of two instalments and Mercaderías.
        Dim modificar = Function(fecha As Date) factura.Modificar(1, codigo, 2, 1, 1, 1, 1, 1, "001-001-0000002", fecha, "7300", "1",
                                                                  "0", "500.25", "45.48", "500.25", "0", "R01",
                                                                  Cuotas({1, "500,25", "20/01/2027"}), 1, "1", Iva({2, "500,25", "23,82"}), "Servicios")
        Assert.True(modificar(New Date(2026, 12, 20)))
        Assert.Equal(2L, CLng(Valor("SELECT CODMONEDA FROM COMPRAS WHERE CODCOMPRA = " & codigo)))
        Assert.Equal(500.25D, CDec(Valor("SELECT TOTALCOMPRA FROM COMPRAS WHERE CODCOMPRA = " & codigo)))
        Assert.Equal(orden, Valor("SELECT NROORDEN FROM ORDENPAGO WHERE CODCOMPRA = " & codigo))
        Assert.Equal("Servicios", Valor("SELECT CONCEPTO FROM ORDENPAGO WHERE CODCOMPRA = " & codigo))
        ' The old instalments of 1.234.567,50 are gone: what remains is one instalment whose
        ' balance is the new total.
        Assert.Equal(500.25D, CDec(Valor("SELECT SUM(SALDOCUOTA) FROM FACTURAPAGAR WHERE CODCOMPRA = " & codigo)))
        Assert.Equal(1L, CLng(Valor("SELECT COUNT(*) FROM FACTURAPAGAR WHERE CODCOMPRA = " & codigo)))
        Assert.Equal(1L, CLng(Valor("SELECT COUNT(*) FROM MAGICIVA WHERE CODCOMPRA = " & codigo)))
        Assert.Equal(2L, CLng(Valor("SELECT CODIVA FROM MAGICIVA WHERE CODCOMPRA = " & codigo)))
        ' A client whose short dates put the month first stores the day it means
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        ' Day 5 is picked because 5/12 is valid either way round: read month first it would be 12
        ' May and the swap would show, while day 20 has no such twin.
        Assert.True(modificar(New Date(2026, 12, 5)))
        Assert.Equal("05/12/2026", Valor("SELECT CONVERT(VARCHAR(10), FECHACOMPRA, 103) FROM COMPRAS WHERE CODCOMPRA = " & codigo))
        Assert.Equal("05/12/2026", Valor("SELECT CONVERT(VARCHAR(10), FECORDEN, 103) FROM ORDENPAGO WHERE CODCOMPRA = " & codigo))
    End Sub

    <Fact>
    Public Sub EliminarBorraLaFacturaYLoQueDependeDeElla()
        Dim codigo = Insertar()
        ' The instalment table passed holds one row of amount "1", unlike the two stored, and yet
        ' the rows in all four tables go.
        Assert.True(factura.eliminar(codigo, 1, Cuotas({1, "1", "15/01/2027"})))
        Assert.Equal(0L, CLng(Valor("SELECT (SELECT COUNT(*) FROM COMPRAS WHERE CODCOMPRA = " & codigo & ") + " &
                                    "(SELECT COUNT(*) FROM FACTURAPAGAR WHERE CODCOMPRA = " & codigo & ") + " &
                                    "(SELECT COUNT(*) FROM ORDENPAGO WHERE CODCOMPRA = " & codigo & ") + " &
                                    "(SELECT COUNT(*) FROM MAGICIVA WHERE CODCOMPRA = " & codigo & ")")))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigoListaLasFacturasEnEstado5()
        Dim aProcesar = Insertar()
        ' The same invoice with state 1 instead of the default 5, so it must be left out of the
        ' list.
        Dim otra = Insertar(estado:="1")
        Dim codigos = factura.DsRecorrerCodigo(1).Tables(0).Rows.Cast(Of DataRow)().Select(Function(f) CLng(f("codcompra"))).ToList()
        Assert.Contains(aProcesar, codigos)
        Assert.DoesNotContain(otra, codigos)
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionDevuelveLaFacturaConSusDescripciones()
        Dim codigo = Insertar()
        Dim fila = factura.DsRecorrerDescripcion(codigo, 1).Tables(0).Rows(0)
        ' FECHACOMPRA comes back as day/month/year text, not a date, so it is compared with a
        ' string.
        Assert.Equal("15/12/2026", fila("FECHACOMPRA"))
        Assert.Equal("Benítez, Ramón", fila("nombreproveedor"))
        Assert.Equal("Guaraníes", fila("desmoneda"))
        Assert.Equal("Compras", fila("DESRESPONSABLE"))
        Assert.Equal("Administración", fila("DESCENTRO"))
        Assert.Equal("Mercaderías", fila("DESTIPOGASTODET"))
        Assert.Equal(1234567.5D, CDec(fila("totalcompra")))
        ' Without a cost centre or expense type of the company, their texts are empty.
        Valor("UPDATE COMPRAS SET CODCENTRO = NULL, CODTIPOGASTODET = 99 WHERE CODCOMPRA = " & codigo)
        fila = factura.DsRecorrerDescripcion(codigo, 1).Tables(0).Rows(0)
        Assert.Equal("", fila("NUMCENTRO"))
        Assert.Equal("", fila("DESTIPOGASTODET"))
    End Sub

    <Fact>
    Public Sub DrfaccobDevuelveLasCuotasQueModificarVuelveAAceptar()
        Dim codigo = Insertar()
        Dim leidas As New DataTable
        Dim dr = factura.drfaccob(codigo)
        leidas.Load(dr)
        dr.Close()
        Assert.Equal(2, leidas.Rows.Count)
        ' Due dates come back as day/month/year text and amounts as numbers; the table is then
        ' passed unchanged to Modificar, which accepts it as its instalment table.
        Assert.Equal("15/01/2027", leidas.Select("cuota = 1")(0)("vencimiento"))
        Assert.Equal(234567D, CDec(leidas.Select("cuota = 2")(0)("importe")))
        Assert.True(factura.Modificar(1, codigo, 1, 1, 1, 1, 1, 1, "001-001-0000001", New Date(2026, 12, 15), "1", "1",
                                      "0", "1234567.50", "112233.41", "1234567.50", "0", "R01",
                                      leidas, 1, "1", Iva({1, "1.234.567,50", "112.233,41"}), "Mercaderías"))
        ' Rewriting the same instalments leaves the balances summing to the total.
        Assert.True(factura.ComparaSaldo(codigo, 1234567.5D, 1))
        ' Closing the reader closes the connection that drfaccob opened
        factura.drfaccob(codigo).Close()
        ' Reads the private field cnn by reflection, so renaming that field breaks this test.
        Dim cnn = GetType(FacturaAPagar).GetField("cnn", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Assert.Equal(ConnectionState.Closed, CType(cnn.GetValue(factura), SqlConnection).State)
    End Sub

    <Fact>
    Public Sub ComparaSaldoComparaLaSumaDeSaldosConElTotal()
        Dim codigo = Insertar()
        Assert.True(factura.ComparaSaldo(codigo, 1234567.5D, 1))
        ' Half a unit short of the balances is enough for False.
        Assert.False(factura.ComparaSaldo(codigo, 1234567D, 1))
        Dim sinCuotas = Insertar(modalidad:="2")
        ' With no instalments the balances count as 0, so only a total of 0 matches.
        Assert.True(factura.ComparaSaldo(sinCuotas, 0D, 1))
        Assert.False(factura.ComparaSaldo(sinCuotas, 1234567.5D, 1))
    End Sub

    <Fact>
    Public Sub DecimalPredeterminadaMiraLaMonedaDePrioridad1()
        Assert.False(factura.DecimalPredeterminada(1))
        ' Deleting code 20 first keeps a second run from meeting the row this test inserted the
        ' time before.
        Valor("DELETE FROM MONEDA WHERE CODMONEDA = 20")
        Valor("INSERT INTO MONEDA VALUES (20, 2, 'USD', 'Dólares', 2, 1)")
        Assert.True(factura.DecimalPredeterminada(2))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionMIVADevuelveElIvaConSusCuentas()
        Dim codigo = Insertar()
        Dim fila = factura.DsRecorrerDescripcionMIVA("", "", codigo).Tables(0).Rows(0)
        Assert.Equal(112233.41D, CDec(fila("IMPUESTO")))
        Assert.Equal("IVA 10%", fila("DESIVA"))
        Assert.Equal("1.1.4.01", fila("NUMPLANCUENTAD"))
        Assert.Equal("2.1.3.01", fila("NUMPLANCUENTAH"))
        Assert.Equal(codigo, CLng(fila("codcompra")))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionMIVAUsaElUltimoCodigoNoVacio()
        Assert.Equal(1, CInt(factura.DsRecorrerDescripcionMIVA("1").Tables(0).Rows(0)("codiva")))
        Assert.Equal(2, CInt(factura.DsRecorrerDescripcionMIVA("1", "1").Tables(0).Rows(0)("codiva")))
    End Sub

End Class
