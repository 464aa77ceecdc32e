' Records an invoice of company 1 with two instalments and two VAT rows, reads it back, prints what
' came back and deletes it. The connection string "BD" of App.config names the database.
Module Program

    Sub Main()
        ' The tables below hold es-PY text: "485.000" is 485000 and dates run day first, while the
        ' header amounts in the call are plain digits.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PY")
        Dim factura As New FacturaAPagar

        Dim cuotas As New DataTable
        cuotas.Columns.Add("cuota")
        cuotas.Columns.Add("importe")
        cuotas.Columns.Add("vencimiento")
        ' Two instalments of 485000 make the total 970000, which is why the balance check further
        ' down compares with 970000.
        cuotas.Rows.Add(1, "485.000", "15/01/2027")
        cuotas.Rows.Add(2, "485.000", "15/02/2027")

        Dim iva As New DataTable
        iva.Columns.Add("Codigo")
        iva.Columns.Add("Importe")
        iva.Columns.Add("Impuesto")
        ' The two taxes, 50000 and 20000, add up to the 70000 passed in the call.
        iva.Rows.Add(1, "550.000", "50.000")
        iva.Rows.Add(2, "420.000", "20.000")

        Dim codigo = factura.insertar(1, 0, 1, 1, 1, 1, 1, 1, "001-001-0001234", Date.Today, "1", "1",
                                      "0", "970000", "70000", "970000", "0", "R01", "5",
                                      cuotas, 1, "1", iva, "Mercaderías")
        Console.WriteLine("Factura registrada: " & codigo)
        ' 0 means the insert failed and nothing was stored, so there is nothing to read or delete.
        If codigo = 0 Then Return

        Dim fila = factura.DsRecorrerDescripcion(codigo, 1).Tables(0).Rows(0)
        Console.WriteLine("Número {0} del {1}, proveedor {2}, {3} {4}", fila("numcompra"), fila("fechacompra"),
                          fila("nombreproveedor"), fila("desmoneda"), fila("totalcompra"))

        Dim dr = factura.drfaccob(codigo)
        While dr.Read()
            Console.WriteLine("Cuota {0}: {1} vence el {2}", dr("cuota"), dr("importe"), dr("vencimiento"))
        End While
        ' Closing the reader also closes the connection that drfaccob opened.
        dr.Close()

        Console.WriteLine("Saldo igual al total: " & factura.ComparaSaldo(codigo, 970000, 1))
        Console.WriteLine("Factura eliminada: " & factura.eliminar(codigo, 1, cuotas))
    End Sub

End Module
