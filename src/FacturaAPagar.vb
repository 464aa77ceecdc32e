' Records purchase invoices in SQL Server together with their payment installments (FACTURAPAGAR),
' one payment order (ORDENPAGO) and an IVA detail (MAGICIVA), and reads them back for display.
' insertar, Modificar and eliminar each open a connection from ser, send every statement through
' one command bound to a single transaction, and commit only when every step succeeds, including
' the IVA rows written by InsertardetalleMIVA. Any failure rolls the transaction back, and the
' method returns 0 or False. Amounts arrive as strings: installment and IVA amounts are first
' rewritten from text that uses "." for thousands and "," for decimals, and then every amount is
' parsed by Numero with the invariant culture. The class fields for the connection, reader,
' adapter, dataset and SQL text are shared, and each call overwrites them.
Imports System.Data.SqlClient
Imports System.Globalization
Public Class FacturaAPagar
#Region "Variables/Objetos"
    ''' <summary>
    ''' Shared SQL text. Each method reassigns it before use, so its value between calls means
    ''' nothing.
    ''' </summary>
    Dim sql As String
    Dim cmd As SqlCommand
    ''' <summary>
    ''' Shared reader. insertar, ComparaSaldo and DecimalPredeterminada close the reader they open
    ''' here, but drfaccob hands its reader to the caller without closing it.
    ''' </summary>
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    ''' <summary>
    ''' Shared connection. Every public method replaces it with a fresh one from ser.Abrir, so two
    ''' overlapping calls on one instance would close each other's connection.
    ''' </summary>
    Dim cnn As SqlConnection
    ''' <summary>
    ''' Source of connections through Abrir. drfaccob, ComparaSaldo and DecimalPredeterminada
    ''' replace it with a new instance before opening.
    ''' </summary>
    Dim ser As New BD.ABD
    ''' <summary>
    ''' Used only by insertar, through MaximoMas1, to produce the code of the new COMPRAS row.
    ''' </summary>
    Dim max As New Funcion.Funcion
    Dim ds As DataSet
#End Region

#Region "Métodos"

    '///////////////////////////////////////////// Insertar //////////////////////////////////////////
    Public Function insertar _
            (ByVal codcentrocosto As Int64, ByVal codcompras As Int64, ByVal codigo_moneda As Int64, _
            ByVal codigo_usuario As Int64, ByVal codigo_empresa As Int64, _
             ByVal codigo_sucursal As Integer, ByVal codigo_proveedor As Int64, _
            ByVal codigo_comprobante As Integer, ByVal numero_compra As String, ByVal fecha_compra As Date, _
            ByVal cotizacion1 As String, ByVal cotizacion2 As String, _
            ByVal total_exenta As String, ByVal total_gravada As String, _
            ByVal total_iva As String, ByVal total_compra As String, _
            ByVal total_descuento As String, ByVal numresponsable As String, ByVal Estado As String, _
            ByVal detpaganza As DataTable, ByVal tipoGasto As Int64, ByVal ModalidadPago As String, ByVal detalle_tabla_iva As DataTable, ByVal DescripcionTipoGasto As String) As Int64

        ' Writes, in order, the COMPRAS header, the installments (only when ModalidadPago is 1),
        ' one ORDENPAGO row and the MAGICIVA rows, all in one transaction. It returns the new
        ' purchase code on commit and 0 on any failure. The codcompras argument is overwritten, so
        ' the caller's value has no effect.
        cnn = ser.Abrir()
        Dim cmd As SqlCommand = cnn.CreateCommand
        ' The code is computed on the connection before BeginTransaction, so this read is not part
        ' of the transaction that later inserts the row. A result of 0 is turned into 1.
        codcompras = max.MaximoMas1("CODCOMPRA", "COMPRAS", cnn)
        If codcompras = 0 Then
            codcompras = 1
        End If
        ' The transaction name is reused in every Rollback call below. cmd carries this
        ' transaction, so each statement run through cmd belongs to it.
        Dim myTrans As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ComprobanteCompras")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try
            sql = ""
            sql = "INSERT INTO COMPRAS(CODCOMPRA, CODMONEDA, CODUSUARIO, CODEMPRESA, " & _
            "CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMCOMPRA, " & _
            "FECHACOMPRA, NUMRESPONSABLE, RES_CODEMPRESA, COTIZACION1, COTIZACION2, " & _
            "TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALCOMPRA,TOTALDESCUENTO, FECGRA, " & _
            "ESTADO, CODTIPOGASTODET, MODALIDADPAGO,CODCENTRO) " & _
            " VALUES (" & codcompras & ", " & _
            codigo_moneda & ", " & _
            codigo_usuario & ", " & _
            codigo_empresa & ", " & _
            codigo_sucursal & ", " & _
            codigo_proveedor & ", " & _
            codigo_comprobante & ", " & _
            "@numero_compra, " & _
            "@fecha_compra, " & _
            "@numresponsable, " & _
            codigo_empresa & ", " & _
            "@cotizacion1, " & _
            "@cotizacion2, " & _
            "@total_exenta, " & _
            "@total_gravada, " & _
            "@total_iva, " & _
            "@total_compra, " & _
            "@total_descuento, " & _
            "GETDATE(), " & _
            "@estado, " & tipoGasto & ", " & _
            "@modalidadpago," & codcentrocosto & ")"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            ' If() turns a Nothing string into an empty one, so these text columns receive ""
            ' rather than a missing parameter value.
            cmd.Parameters.AddWithValue("@numero_compra", If(numero_compra, ""))
            cmd.Parameters.AddWithValue("@numresponsable", If(numresponsable, ""))
            cmd.Parameters.AddWithValue("@fecha_compra", fecha_compra)
            ' The header amounts go straight to Numero with no comma rewriting. They must already
            ' be invariant text such as "1234.56". A Nothing or malformed value throws, which
            ' sends control to the rollback path.
            cmd.Parameters.AddWithValue("@cotizacion1", Numero(cotizacion1))
            cmd.Parameters.AddWithValue("@cotizacion2", Numero(cotizacion2))
            cmd.Parameters.AddWithValue("@total_exenta", Numero(total_exenta))
            cmd.Parameters.AddWithValue("@total_gravada", Numero(total_gravada))
            cmd.Parameters.AddWithValue("@total_iva", Numero(total_iva))
            cmd.Parameters.AddWithValue("@total_compra", Numero(total_compra))
            cmd.Parameters.AddWithValue("@total_descuento", Numero(total_descuento))
            cmd.Parameters.AddWithValue("@estado", If(Estado, ""))
            cmd.Parameters.AddWithValue("@modalidadpago", Numero(ModalidadPago))
            cmd.ExecuteNonQuery()

            ' ModalidadPago is a String compared with an Integer, so VB converts it to a number:
            ' "1" matches and "0" does not. Any other modality writes no installment rows at all.
            If ModalidadPago = 1 Then
                Dim i As Integer
                For i = 0 To detpaganza.Rows.Count - 1

                    Dim importe As String = detpaganza.Rows(i).Item("importe")
                    ' This turns "1.500,75" into "1500,75" and then into "1500.75", which Numero
                    ' reads as 1500.75. The order matters: replacing "," first would leave two
                    ' dots.
                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")

                    sql = ""
                    ' The same @importe fills both IMPORTECUOTA and SALDOCUOTA, so each new
                    ' installment starts with its balance equal to its amount.
                    sql = "INSERT INTO FACTURAPAGAR(CODCOMPRA, NUMEROCUOTA, CODUSUARIO, CODEMPRESA, " & _
                        "FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) VALUES (" & codcompras & ", @cuota, " & codigo_usuario & ", " & "" & codigo_empresa & ", @vencimiento, " & "@importe, @importe, " & "GETDATE())"
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@cuota", detpaganza.Rows(i).Item("cuota"))
                    cmd.Parameters.AddWithValue("@vencimiento", detpaganza.Rows(i).Item("vencimiento"))
                    cmd.Parameters.AddWithValue("@importe", Numero(importe))
                    cmd.ExecuteNonQuery()
                Next
            End If

            Dim estadoOP As Int64 = 0
            Dim NumOrdenPago As Int64

            ' The payment order number is the highest NROORDEN of this company plus one. Numbering
            ' is per company, not global.
            sql = "SELECT MAX(NROORDEN) AS MAXORDEN FROM ORDENPAGO WHERE CODEMPRESA = " & codigo_empresa & ""
            cmd.CommandText = sql

            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                ' When the company has no orders yet, MAX returns NULL. Adding 1 to DBNull then
                ' throws, the empty Catch swallows the exception, and NumOrdenPago stays 0.
                NumOrdenPago = dr("MAXORDEN") + 1
            Catch ex As Exception
            Finally
                dr.Close()
                ' Maps both the "no previous order" case and any read failure to order number 1.
                If NumOrdenPago = 0 Then
                    NumOrdenPago = 1
                End If
            End Try


            sql = ""
            ' One payment order is written per purchase. Its amount is total_compra, its ESTADO is
            ' the constant 0 held in estadoOP, and CODCOMPRA links it back so Modificar and
            ' eliminar can find it.
            sql = "INSERT INTO ORDENPAGO (NROORDEN, CODMONEDA, CODPROVEEDOR, " & _
                    "CODSUCURSAL, FECORDEN, CONCEPTO, " & _
                    " IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA, COTIZACION1, COTIZACION2, ESTADO, CODCOMPRA) " & _
                    " VALUES (" & NumOrdenPago & ", " & _
                    codigo_moneda & ", " & _
                    codigo_proveedor & ", " & _
                    codigo_sucursal & ",  " & _
                    "@fecha_compra, " & _
                    "@concepto, " & _
                    "@importe, " & _
                    codigo_usuario & "," & codigo_empresa & ", getdate (), " & _
                    "@cotizacion1, " & _
                    "@cotizacion2, " & _
                    estadoOP & ", " & _
                    codcompras & ")"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@concepto", If(DescripcionTipoGasto, ""))
            cmd.Parameters.AddWithValue("@fecha_compra", fecha_compra)
            cmd.Parameters.AddWithValue("@importe", Numero(total_compra))
            cmd.Parameters.AddWithValue("@cotizacion1", Numero(cotizacion1))
            cmd.Parameters.AddWithValue("@cotizacion2", Numero(cotizacion2))
            cmd.ExecuteNonQuery()

            Dim ivaGuardado As Boolean
            ' Only the third key is passed, converted to text, so InsertardetalleMIVA takes its
            ' CODCOMPRA branch. It runs on the same cmd, so these rows share the transaction.
            ivaGuardado = InsertardetalleMIVA(detalle_tabla_iva, myTrans, cnn, cmd, "", "", codcompras)

            ' A False result from the IVA step undoes the header, installments and payment order
            ' already written. The method then returns 0 rather than the new code.
            If ivaGuardado = True Then
                myTrans.Commit()
            Else
                myTrans.Rollback("ComprobanteCompras")
                Return 0
            End If
            Return codcompras
        Catch ex As Exception
            ' If the rollback itself raises a SqlException, the method still returns 0. The
            ' Finally block closes the connection on every path.
            Try
                myTrans.Rollback("ComprobanteCompras")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If

            End Try
            Return 0
        Finally
            cnn.Close()
        End Try
    End Function


    '///////////////////////////////////////////// Eliminar //////////////////////////////////////////

    Public Function eliminar(ByVal cod_compra As Int64, _
                             ByVal codigo_sucursal As Int64, ByVal detpaganza As DataTable) As Boolean

        ' Removes one purchase and its dependent rows in one transaction. Rows in FACTURAPAGAR,
        ' ORDENPAGO and MAGICIVA go before the COMPRAS row. The method returns True on commit and
        ' False after any exception, including a Nothing detpaganza.
        cnn = ser.Abrir()
        Dim cmd As SqlCommand = cnn.CreateCommand
        Dim myTrans As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ComprobanteCompras")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try
            ' Installments are deleted only when the caller's detail table has rows. The table's
            ' content is not otherwise used; it only decides whether this statement runs.
            If detpaganza.Rows.Count > 0 Then
                sql = ""
                sql = "DELETE FROM FACTURAPAGAR WHERE CODCOMPRA = " & cod_compra & ""
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If

            sql = ""
            sql = "DELETE FROM ORDENPAGO WHERE CODCOMPRA = " & cod_compra & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM MAGICIVA WHERE CODCOMPRA = " & cod_compra & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' The header is deleted last, after every table that refers to it by CODCOMPRA.
            sql = "DELETE FROM COMPRAS WHERE CODCOMPRA = " & cod_compra & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            myTrans.Commit()
            Return True

        Catch ex As Exception
            Try
                myTrans.Rollback("ComprobanteCompras")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            cnn.Close()
        End Try
    End Function

    '/////////////////////////////////////////// Modificar ///////////////////////////////////////////
    Public Function Modificar(ByVal codcentrocosto As Int64, ByVal cod_compra As Int64, ByVal codigo_moneda As Int64, _
    ByVal codigo_usuario As Int64, ByVal codigo_empresa As Int64, ByVal codigo_sucursal As Integer, _
    ByVal codigo_proveedor As Int64, ByVal codigo_comprobante As Integer, _
    ByVal numero_compra As String, ByVal fecha_compra As Date, _
    ByVal cotizacion1 As String, ByVal cotizacion2 As String, _
    ByVal total_exenta As String, ByVal total_gravada As String, _
    ByVal total_iva As String, ByVal total_compra As String, ByVal total_descuento As String, ByVal numresponsable As String, _
    ByVal detpaganza As DataTable, ByVal TipoGasto As Int64, ByVal ModalidadPago As String, ByVal detalle_tabla_iva As DataTable, ByVal DescripcionTipoGasto As String) As Boolean

        ' Rewrites an existing purchase in one transaction. It updates the header and its payment
        ' order, replaces the installments and IVA rows by deleting and reinserting them, and
        ' returns True only if the IVA step succeeds and the commit runs.
        cnn = ser.Abrir()
        Dim cmd As SqlCommand = cnn.CreateCommand

        Dim myTrans As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ComprobanteCompras")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try
            'updatear la MODIFICACION
            sql = ""
            ' ESTADO, NUMRESPONSABLE, CODEMPRESA and RES_CODEMPRESA are not in this SET list, so
            ' they keep the values insertar stored.
            sql = "UPDATE COMPRAS SET CODMONEDA = " & codigo_moneda & ", " & _
            "CODUSUARIO = " & codigo_usuario & ", " & _
            "CODSUCURSAL = " & codigo_sucursal & ", " & _
            "CODPROVEEDOR = " & codigo_proveedor & ", " & _
                   "CODCOMPROBANTE = " & codigo_comprobante & ", " & _
            "NUMCOMPRA = @numero_compra, " & _
                   "FECHACOMPRA = @fecha_compra, " & _
                   "COTIZACION1 = @cotizacion1, " & _
                   "COTIZACION2 = @cotizacion2, " & _
                   "TOTALEXENTA = @total_exenta, " & _
                   "TOTALGRAVADA = @total_gravada, " & _
                   "TOTALIVA = @total_iva, " & _
                   "TOTALCOMPRA = @total_compra, " & _
                   " MODALIDADPAGO = @modalidadpago, " & _
                   "TOTALDESCUENTO = @total_descuento, " & _
                   "CODCENTRO = " & codcentrocosto & ", " & _
                   "FECGRA = GETDATE(), CODTIPOGASTODET = " & TipoGasto & " WHERE CODCOMPRA = " & cod_compra & ""
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@numero_compra", If(numero_compra, ""))
            cmd.Parameters.AddWithValue("@fecha_compra", fecha_compra)
            cmd.Parameters.AddWithValue("@cotizacion1", Numero(cotizacion1))
            cmd.Parameters.AddWithValue("@cotizacion2", Numero(cotizacion2))
            cmd.Parameters.AddWithValue("@total_exenta", Numero(total_exenta))
            cmd.Parameters.AddWithValue("@total_gravada", Numero(total_gravada))
            cmd.Parameters.AddWithValue("@total_iva", Numero(total_iva))
            cmd.Parameters.AddWithValue("@total_compra", Numero(total_compra))
            cmd.Parameters.AddWithValue("@modalidadpago", Numero(ModalidadPago))
            cmd.Parameters.AddWithValue("@total_descuento", Numero(total_descuento))
            cmd.ExecuteNonQuery()

            sql = ""
            ' Every ORDENPAGO row with this CODCOMPRA is updated, and its IMPORTE follows the new
            ' total_compra. NROORDEN and ESTADO stay unchanged.
            sql = "UPDATE ORDENPAGO SET CODSUCURSAL = " & codigo_sucursal & ", CODPROVEEDOR = " & codigo_proveedor & ", " & _
                  " FECORDEN = @fecha_compra, CODMONEDA = " & codigo_moneda & ", COTIZACION1 = @cotizacion1, COTIZACION2 = @cotizacion2, " & _
                  " IMPORTE = @importe, FECGRA = GETDATE(), Concepto = @concepto WHERE CODCOMPRA = " & cod_compra & ""
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@cotizacion1", Numero(cotizacion1))
            cmd.Parameters.AddWithValue("@cotizacion2", Numero(cotizacion2))
            cmd.Parameters.AddWithValue("@importe", Numero(total_compra))
            cmd.Parameters.AddWithValue("@concepto", If(DescripcionTipoGasto, ""))
            cmd.Parameters.AddWithValue("@fecha_compra", fecha_compra)
            cmd.ExecuteNonQuery()

            sql = ""
            ' Installments are always deleted. When ModalidadPago is no longer 1, the purchase
            ' ends up with none, and reinserted rows get SALDOCUOTA equal to their amount again.
            sql = "DELETE FROM FACTURAPAGAR WHERE CODCOMPRA = " & cod_compra & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            If ModalidadPago = 1 Then
                Dim i As Integer
                For i = 0 To detpaganza.Rows.Count - 1

                    Dim importe As String = detpaganza.Rows(i).Item("importe")
                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")

                    sql = ""
                    sql = "INSERT INTO FACTURAPAGAR(CODCOMPRA, NUMEROCUOTA, CODUSUARIO, CODEMPRESA, " & _
                        "FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) VALUES (" & cod_compra & ", @cuota, " & codigo_usuario & ", " & "" & codigo_empresa & ", @vencimiento, " & "@importe, @importe, " & "GETDATE())"
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@cuota", detpaganza.Rows(i).Item("cuota"))
                    cmd.Parameters.AddWithValue("@vencimiento", detpaganza.Rows(i).Item("vencimiento"))
                    cmd.Parameters.AddWithValue("@importe", Numero(importe))
                    cmd.ExecuteNonQuery()
                Next
            End If

            sql = ""
            ' The IVA rows are replaced, not merged. An empty detalle_tabla_iva leaves the
            ' purchase with no MAGICIVA rows, because the insert loop then runs zero times.
            sql = "DELETE FROM MAGICIVA WHERE CODCOMPRA = " & cod_compra & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            Dim ivaGuardado As Boolean
            ivaGuardado = Me.InsertardetalleMIVA(detalle_tabla_iva, myTrans, cnn, cmd, "", "", cod_compra)

            If ivaGuardado = True Then
                myTrans.Commit()
            Else
                myTrans.Rollback("ComprobanteCompras")
                Return False
            End If
            Return True

        Catch ex As Exception
            ' Unlike insertar and eliminar, this method shows the error text to the user before
            ' rolling back.
            MsgBox(ex.Message)
            Try
                myTrans.Rollback("ComprobanteCompras")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If

            End Try
            Return False
        Finally
            cnn.Close()
        End Try

    End Function

#Region "Funciones Descripción"

    '/////////////////////////////////////////////////////Recorrer los systemcodigo_de_busqueda///////////////////////////
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Int64) As DataSet
        ' Returns a DataSet whose first table lists the CODCOMPRA values of the company's
        ' purchases with estado 5. The connection is closed before returning.
        cnn = ser.Abrir()
        sql = ""
        sql = "select codcompra from compras where codempresa = " & codigo_empresa & " and estado = 5"
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        Return ds
    End Function

    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Int64, ByVal codigo_empresa As Int64) As DataSet
        cnn = ser.Abrir()
        sql = ""
        ' Provider, currency, branch, voucher type and responsible are inner-joined through WHERE,
        ' so a purchase missing any of them yields no row. Cost centre and expense type come from
        ' correlated subqueries wrapped in ISNULL, so a missing one gives '' instead. Style 103
        ' formats the dates as dd/mm/yyyy.
        sql = "select c.codcompra, c.codproveedor, c.codmoneda, c.codcomprobante, c.codsucursal, " & _
        "CONVERT(VARCHAR(10), c.fechacompra,103) AS FECHACOMPRA, " & _
        "c.totalexenta, c.totalgravada, c.totaliva, c.totaldescuento, c.totalcompra, c.cotizacion1, " & _
        "c.cotizacion2, c.numcompra,isnull(c.codcentro,0) as CODCENTRO, " & _
        "ISNULL((SELECT  RTRIM(cc.numcentro) as NUMCENTRO FROM CENTROCOSTO CC WHERE CC.CODCENTRO=C.CODCENTRO AND CC.CODEMPRESA= " & codigo_empresa & "),'') AS NUMCENTRO, " & _
        "ISNULL((SELECT rtrim(cc.descentro) as DESCENTRO FROM CENTROCOSTO CC WHERE CC.CODCENTRO=C.CODCENTRO AND CC.CODEMPRESA= " & codigo_empresa & "), '') AS DESCENTRO, " & _
        " CONVERT(VARCHAR(10),c.fecgra,103) AS FECGRA, isnull(c.estado,0) as ESTADO, " & _
        "rtrim(R.NUMRESPONSABLE) as NUMRESPONSABLE, " & _
        "rtrim(R.DESRESPONSABLE) AS DESRESPONSABLE, " & _
        "ISNULL(C.CODTIPOGASTODET,0) AS CODTIPOGASTODET, " & _
        "rtrim(p.numproveedor) as numproveedor, " & _
        "(rtrim(p.apellido)+', ' + rtrim(p.nombre)) as nombreproveedor, " & _
        "rtrim(m.nummoneda) as nummoneda, rtrim(m.desmoneda) as desmoneda, " & _
        "rtrim(s.numsucursal) as numsucursal, " & _
        "isnull(rtrim(cast((SELECT RTRIM(TG.NUMTIPOGASTODET) AS NUMTIPOGASTODET FROM TIPOGASTODET TG WHERE C.CODTIPOGASTODET = TG.CODTIPOGASTODET AND TG.CODEMPRESA = " & codigo_empresa & ") AS VARCHAR(40))),'') AS NUMTIPOGASTODET, " & _
        " isnull(rtrim(cast((SELECT RTRIM(TG.DESTIPOGASTODET) AS DESTIPOGASTODET FROM TIPOGASTODET TG WHERE C.CODTIPOGASTODET = TG.CODTIPOGASTODET AND TG.CODEMPRESA = " & codigo_empresa & ") AS VARCHAR(40))),'') AS DESTIPOGASTODET, " & _
         " rtrim(s.dessucursal) as dessucursal, " & _
         "rtrim(tc.numtipocompro) as numtipocompro, " & _
        "isnull(c.MODALIDADPAGO,0) AS MODALIDADPAGO, " & _
         " rtrim(tc.descomprobante)as descomprobante " & _
         "from compras c, proveedor p, moneda m, sucursal s, tipocomprobante tc, responsable r " & _
         "where c.codcompra = " & codigo_de_busqueda & " And c.codempresa = " & codigo_empresa & " And c.codproveedor = p.codproveedor " & _
         "and c.codmoneda = m.codmoneda " & _
         "and c.codcomprobante = tc.codcomprobante and c.numresponsable = r.numresponsable and c.res_codempresa = r.codempresa and c.codsucursal = s.codsucursal"
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        Return ds
    End Function

    ''' <summary>
    ''' The reader is returned still open. The caller owns it and must close it. It was opened
    ''' with CommandBehavior.CloseConnection, so closing it closes cnn too.
    ''' </summary>
    Public Function drfaccob(ByVal codigo_compra As Int64) As SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        ' The aliases cuota, importe and vencimiento match the column names that insertar and
        ' Modificar read from detpaganza.
        sql = "select f.codcompra, f.numerocuota as cuota, f.importecuota as importe, " & _
              "CONVERT(VARCHAR(10), f.fechavcto,103) as vencimiento from facturapagar f " & _
              "where f.codcompra = " & codigo_compra & " "
        cmd = New SqlCommand(sql, cnn)
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr

    End Function

    '/////////////////////////////////////////////////////Compara el Total de la factura con el factura a pagar///////////////////////////

    Public Function ComparaSaldo(ByVal CodCompra As Int64, ByVal factotal As Decimal, ByVal codempresa As Int64) As Boolean

        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        ' ISNULL makes a purchase with no installments sum to 0. Such a purchase therefore matches
        ' only when factotal is 0.
        sql = "SELECT ISNULL(SUM(SALDOCUOTA), 0) AS SALDO " & _
              "FROM FACTURAPAGAR WHERE CODEMPRESA = " & codempresa & " AND CODCOMPRA = " & CodCompra & ""
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            Dim saldo As Decimal

            ' An aggregate query returns exactly one row, so this loop returns on its first pass.
            ' Example: balances 1000 and 500.75 give 1500.75, which equals a factotal of 1500.75
            ' (True) but not one of 1500.7 (False).
            While dr.Read = True
                saldo = dr("SALDO")
                If saldo = factotal Then
                    Return True
                Else
                    Return False
                End If
            End While
            ' Reached only if the reader yields no row at all.
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            dr.Close()
            cnn.Close()
        End Try

    End Function

    Public Function DecimalPredeterminada(ByVal Codigo_Empresa As Int64) As Boolean

        ' Returns True when the currency marked PRIORIDAD = 1 for the company has a non-zero
        ' DECIMALES, and False when it has 0. When several currencies match, only the first row
        ' read counts.
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DECIMALES AS DECIMALES FROM MONEDA WHERE PRIORIDAD = 1 AND CODEMPRESA = " & Codigo_Empresa & ""
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            dr.Read()
            ' If no currency matches, reading DECIMALES throws. The Catch shows the message, and
            ' the function ends without a Return, so it yields the Boolean default, False.
            If dr("DECIMALES") = 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            dr.Close()
            cnn.Close()
        End Try

    End Function


#End Region

    '///////////////////////////////////////////// Insertar Detalle MagicIVA //////////////////////////////////////////
    Private Function InsertardetalleMIVA(ByVal detalleMIVA As DataTable, ByVal myTrans As SqlTransaction, ByVal cnn As SqlConnection, _
                                  ByVal cmd As SqlCommand, Optional ByVal Codigo_ConCompras As String = "", _
                                  Optional ByVal Codigo_ConVentas As String = "", Optional ByVal Codigo_Compras As String = "") As Boolean
        ' Inserts one MAGICIVA row per row of detalleMIVA through the caller's cmd, and so inside
        ' the caller's transaction. An empty table inserts nothing and returns True. Any error is
        ' shown in a message box and returns False, leaving the rollback to the caller.
        Try


            For i As Integer = 0 To detalleMIVA.Rows.Count - 1
                ' Uses the same thousands and decimal rewriting as the installment amounts, so
                ' "21.000,50" becomes "21000.50".
                Dim importe As String = detalleMIVA.Rows(i).Item("Importe")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")

                Dim IMPUESTO As String = detalleMIVA.Rows(i).Item("Impuesto")
                IMPUESTO = IMPUESTO.Replace(".", "")
                IMPUESTO = IMPUESTO.Replace(",", ".")

                sql = ""
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@codiva", detalleMIVA.Rows(i).Item("Codigo"))
                cmd.Parameters.AddWithValue("@importe", Numero(importe))
                cmd.Parameters.AddWithValue("@impuesto", Numero(IMPUESTO))
                ' When more than one key is filled, the later branch overwrites sql, so
                ' Codigo_Compras wins over Codigo_ConVentas, which wins over Codigo_ConCompras.
                ' The parameter for each filled key is still added.
                If Codigo_ConCompras <> "" Then
                    sql = "INSERT INTO MAGICIVA (codiva, importe, impuesto, codconcompra) VALUES (  @codiva, @importe, @impuesto, @codconcompra)"
                    cmd.Parameters.AddWithValue("@codconcompra", Codigo_ConCompras)
                End If

                If Codigo_ConVentas <> "" Then
                    sql = "INSERT INTO MAGICIVA ( codiva, importe, impuesto, codconventas) VALUES (  @codiva, @importe, @impuesto, @codconventas)"
                    cmd.Parameters.AddWithValue("@codconventas", Codigo_ConVentas)
                End If

                If Codigo_Compras <> "" Then
                    sql = "INSERT INTO MAGICIVA ( codiva, importe, impuesto, codcompra) VALUES (  @codiva, @importe, @impuesto, @codcompra)"
                    cmd.Parameters.AddWithValue("@codcompra", Codigo_Compras)
                End If

                ' If all three keys are empty, sql stays empty here, ExecuteNonQuery throws, and
                ' the Catch returns False.
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
        Return True
    End Function


    '///////////////////////////////////////////// Recorrer DescripcionDetalleMIVA //////////////////////////////////////////

    Public Function DsRecorrerDescripcionMIVA(Optional ByVal Codigo_ConCompras As String = "", Optional ByVal Codigo_ConVentas As String = "", Optional ByVal Codigo_Compras As String = "") As DataSet
        ' Reads the IVA detail for one of three owner keys. It picks the query the same way
        ' InsertardetalleMIVA picks its insert: the last non-empty key wins. At least one key must
        ' be non-empty, or no query text is set.
        cnn = ser.Abrir()
        sql = ""
        If Codigo_ConCompras <> "" Then
            ' Columns ending in D describe the IVA's CUENTADEBE account and those ending in H its
            ' CUENTAHABER, each read with a correlated subquery on PLANCUENTAS. A MAGICIVA row
            ' whose codiva has no IVA match is dropped by the join.
            sql = " SELECT MagicIVA.codmagiciva, MagicIVA.codiva, RTRIM(IVA.NUMIVA) AS NUMIVA, RTRIM(IVA.DESIVA) AS DESIVA, IVA.PORCENTAJEIVA, IVA.COHEFICIENTE, " & _
                                    "IVA.CUENTADEBE, " & _
                                    " (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS CODPLANCUENTAD, " & _
                                    " (SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS NUMPLANCUENTAD, " & _
                                    " (SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESPLANCUENTAD, " & _
                                    " (SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS SUBCUENTAD, " & _
                                    " (SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESSUBCUENTAD, " & _
                                    " IVA.CUENTAHABER, " & _
                                    " (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS CODPLANCUENTAH, " & _
                                    "(SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS NUMPLANCUENTAH, " & _
                                    "(SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESPLANCUENTAH, " & _
                                    "(SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS SUBCUENTAH, " & _
                                    "(SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESSUBCUENTAH, " & _
                                     " MagicIVA.importe, " & _
                                     " MagicIVA.codconcompra, MagicIVA.codconventas, MagicIVA.IMPUESTO " & _
                                     " FROM MagicIVA, IVA " & _
                                     " WHERE MagicIVA.codiva = IVA.CODIVA AND " & _
                                     " MagicIVA.CODCONCOMPRA = @codconcompra "
        End If


        If Codigo_ConVentas <> "" Then
            sql = " SELECT MagicIVA.codmagiciva, MagicIVA.codiva, RTRIM(IVA.NUMIVA) AS NUMIVA, RTRIM(IVA.DESIVA) AS DESIVA, IVA.PORCENTAJEIVA, IVA.COHEFICIENTE, " & _
                                    "IVA.CUENTADEBE, " & _
                                    " (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS CODPLANCUENTAD, " & _
                                    " (SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS NUMPLANCUENTAD, " & _
                                    " (SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESPLANCUENTAD, " & _
                                    " (SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS SUBCUENTAD, " & _
                                    " (SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESSUBCUENTAD, " & _
                                    " IVA.CUENTAHABER, " & _
                                    " (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS CODPLANCUENTAH, " & _
                                    "(SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS NUMPLANCUENTAH, " & _
                                    "(SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESPLANCUENTAH, " & _
                                    "(SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS SUBCUENTAH, " & _
                                    "(SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESSUBCUENTAH, " & _
                                     " MagicIVA.importe, " & _
                                     " MagicIVA.codconcompra, MagicIVA.codconventas, MagicIVA.IMPUESTO " & _
                                     " FROM MagicIVA, IVA " & _
                                     " WHERE MagicIVA.codiva = IVA.CODIVA AND " & _
                                     " MagicIVA.CODCONVENTAS = @codconventas "
        End If

        If Codigo_Compras <> "" Then
            ' Only this variant also returns MagicIVA.codcompra, so that column exists in the
            ' result only when Codigo_Compras is used.
            sql = " SELECT MagicIVA.codmagiciva, MagicIVA.codiva, RTRIM(IVA.NUMIVA) AS NUMIVA, RTRIM(IVA.DESIVA) AS DESIVA, IVA.PORCENTAJEIVA, IVA.COHEFICIENTE, " & _
                                   "IVA.CUENTADEBE, " & _
                                   " (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS CODPLANCUENTAD, " & _
                                   " (SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS NUMPLANCUENTAD, " & _
                                   " (SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESPLANCUENTAD, " & _
                                   " (SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS SUBCUENTAD, " & _
                                   " (SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESSUBCUENTAD, " & _
                                   " IVA.CUENTAHABER, " & _
                                   " (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS CODPLANCUENTAH, " & _
                                   "(SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS NUMPLANCUENTAH, " & _
                                   "(SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESPLANCUENTAH, " & _
                                   "(SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS SUBCUENTAH, " & _
                                   "(SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESSUBCUENTAH, " & _
                                    " MagicIVA.importe, " & _
                                    " MagicIVA.codconcompra, MagicIVA.codconventas, MagicIVA.codcompra, MagicIVA.IMPUESTO " & _
                                    " FROM MagicIVA, IVA " & _
                                    " WHERE MagicIVA.codiva = IVA.CODIVA AND " & _
                                    " MagicIVA.CODCOMPRA = @codcompra "
        End If

        da = New SqlDataAdapter(sql, cnn)
        ' Parameters are added for each non-empty key, matching whichever placeholder the chosen
        ' query contains.
        If Codigo_ConCompras <> "" Then da.SelectCommand.Parameters.AddWithValue("@codconcompra", Codigo_ConCompras)
        If Codigo_ConVentas <> "" Then da.SelectCommand.Parameters.AddWithValue("@codconventas", Codigo_ConVentas)
        If Codigo_Compras <> "" Then da.SelectCommand.Parameters.AddWithValue("@codcompra", Codigo_Compras)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        Return ds
    End Function

    Private Function Numero(ByVal valor As String) As Decimal
        ' NumberStyles.Number with the invariant culture accepts "." as the decimal point, "," as
        ' a group separator, surrounding spaces and a sign. So "1,234.5" and "-12" both parse.
        ' Nothing throws ArgumentNullException and other text throws FormatException, which the
        ' callers' Catch blocks turn into a rollback.
        Return Decimal.Parse(valor, NumberStyles.Number, CultureInfo.InvariantCulture)
    End Function

#End Region

End Class
