''' <summary>One test a job of FacturaAPagar, each through the real BD, Funcion and SentAuditoria
''' classes on the stand-in, then the rules the jobs rest on.</summary>
Public Class FacturaAPagarTests
    Inherits Prueba

    ' ---- the jobs ----

    <Fact>
    Public Sub Insertar_RegistraCabeceraCuotasOrdenPagosIvaYAuditoria()
        ' Insertar returns the new purchase code, 1 on a fresh server. The header total, the sum
        ' of the two cuota balances (600000 + 500000) and the order's amount all come to 1100000.
        ' The order is written with ESTADO 0.
        Assert.Equal(1L, Insertar())
        Assert.Equal(1100000D, CDec(Valor("SELECT TOTALCOMPRA FROM COMPRAS WHERE CODCOMPRA = 1 AND NROORDEN = 1")))
        Assert.Equal(1100000D, CDec(Valor("SELECT SUM(SALDOCUOTA) FROM FACTURAPAGAR WHERE CODCOMPRA = 1")))
        Assert.Equal(1100000D, CDec(Valor("SELECT IMPORTE FROM ORDENPAGO WHERE NROORDEN = 1 AND CODCOMPRA = 1 AND ESTADO = 0")))
        ' Each of the four lines in pagos becomes one COMPRASFORMAPAGO row.
        Assert.Equal(4, Cuenta("COMPRASFORMAPAGO WHERE CODCOMPRA = 1"))
        ' Only the EFE line writes an outflow, and its payment row points at it.
        Assert.Equal(1, Cuenta("CAJAEGRESOS"))
        ' The join through CODEGRESO shows that the outflow carries the 100000 of the pagos row
        ' with LIN 1, and that the payment row with CODPAGO 1 points at that outflow.
        Assert.Equal(100000D, CDec(Valor("SELECT E.IMPORTE FROM CAJAEGRESOS E INNER JOIN COMPRASFORMAPAGO F ON F.CODEGRESO = E.CODEGRESO WHERE F.CODPAGO = 1")))
        ' The cheque row (linea 2, NUMERO 100) becomes debit 1, marked DEBITADO, with the 200000
        ' of the CHE line. That debit is then linked both to order 1 and to the purchase as
        ' payment code 2.
        Assert.Equal(200000D, CDec(Valor("SELECT IMPORTE FROM DEBITOS WHERE NUMBOLETA = 100 AND DEBITADO = 1")))
        Assert.Equal(1, Cuenta("ORDENPAGOCHEQUE WHERE CODDEBITO = 1 AND NROORDEN = 1"))
        Assert.Equal(1, Cuenta("COMPRASCHEQUESEMITIDOS WHERE CODCOMPRA = 1 AND CODDEBITO = 1 AND CODPAGO = 2"))
        ' The card row keeps the 50000 of the TAR line.
        Assert.Equal(1, Cuenta("COMPRASTARJETAS WHERE CODCOMPRA = 1 AND IMPORTE = 50000"))
        Assert.Equal(2D, CDec(Valor("SELECT CODCOMPROBANTE FROM COMPRASNOTACREDITO WHERE CODCOMPRA = 1")))
        ' One MAGICIVA row is written for each of the two iva input rows.
        Assert.Equal(2, Cuenta("MAGICIVA WHERE CODCOMPRA = 1"))
        ' The audit row is flagged ALTA, and its observation names the order number that the
        ' insert created.
        Assert.Equal("Orden Pago Nro. 1", Valor("SELECT OBSERVACION FROM AUDITORIA WHERE ALTA = 1"))
    End Sub

    <Fact>
    Public Sub Modificar_ReescribeCabeceraOrdenCuotasIvaYConModalidad1QuitaLosPagos()
        ' Cuota 2 drops to 400000, so the cuotas sum to 600000 + 400000 = 1000000, matching the
        ' new total. Removing one iva row leaves one MAGICIVA row. Modalidad "1" clears every
        ' payment table even with modificaFormaPagos 0, as the loop checks.
        Dim codigo = Insertar()
        cuotas.Rows(1)("importe") = "400.000"
        iva.Rows.RemoveAt(1)
        Assert.True(Modificar(codigo, "1", 0, "1000000"))
        Assert.Equal(1000000D, CDec(Valor("SELECT TOTALCOMPRA FROM COMPRAS")))
        Assert.Equal(1000000D, CDec(Valor("SELECT IMPORTE FROM ORDENPAGO")))
        Assert.Equal(1000000D, CDec(Valor("SELECT SUM(SALDOCUOTA) FROM FACTURAPAGAR")))
        Assert.Equal(1, Cuenta("MAGICIVA"))
        Assert.Equal(1, Cuenta("AUDITORIA WHERE MODIFICACION = 1"))
        For Each nombre In {"COMPRASFORMAPAGO", "CAJAEGRESOS", "DEBITOS", "ORDENPAGOCHEQUE", "COMPRASTARJETAS", "COMPRASNOTACREDITO"}
            Assert.Equal(0, Cuenta(nombre))
        Next
    End Sub

    <Fact>
    Public Sub Eliminar_QuitaLaCompraYTodoLoVinculado()
        ' Eliminar removes the purchase and every table linked to it, including its own order. The
        ' only trace left is a BAJA audit row.
        Dim codigo = Insertar()
        Assert.True(Eliminar(codigo))
        For Each nombre In {"COMPRAS", "FACTURAPAGAR", "MAGICIVA", "COMPRASFORMAPAGO", "CAJAEGRESOS", "COMPRASCHEQUESEMITIDOS", "ORDENPAGOCHEQUE", "DEBITOS", "COMPRASTARJETAS", "COMPRASNOTACREDITO", "ORDENPAGO"}
            Assert.Equal(0, Cuenta(nombre))
        Next
        Assert.Equal(1, Cuenta("AUDITORIA WHERE BAJA = 1"))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigo_DaLasComprasConEstado5()
        Insertar()
        ' The second purchase is saved with estado "1". DsRecorrerCodigo(1) returns only the
        ' purchase left at the default estado "5".
        Insertar("001-001-0000002", estado:="1")
        Dim filas = facturas.DsRecorrerCodigo(1).Tables(0).Rows
        Assert.Equal(1, filas.Count)
        Assert.Equal(1D, CDec(filas(0)("codcompra")))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcion_DaLaCabeceraConSusDescripciones()
        Insertar()
        ' The header comes joined with descriptions from the example data. Dates come back as
        ' day-first text rather than DateTime values, and NUMORDENPAGO comes back as the text "1".
        Dim fila = facturas.DsRecorrerDescripcion(1, 1).Tables(0).Rows(0)
        Assert.Equal("15/01/2026", fila("FECHACOMPRA"))
        Assert.Equal("PEREZ, JUAN", fila("NOMBREPROVEEDOR"))
        Assert.Equal("GUARANIES", fila("DESMONEDA"))
        Assert.Equal("CASA CENTRAL", fila("DESSUCURSAL"))
        Assert.Equal("FACTURA CREDITO", fila("DESCOMPROBANTE"))
        Assert.Equal("RESPONSABLE GENERAL", fila("DESRESPONSABLE"))
        Assert.Equal("ADMINISTRACION", fila("DESCENTRO"))
        Assert.Equal("GASTOS GENERALES", fila("DESTIPOGASTODET"))
        Assert.Equal("1", fila("NUMORDENPAGO"))
        Assert.Equal(0D, CDec(fila("CODDEBE")))
        Assert.Equal("15/01/2026", fila("FECHAPROCESO"))
    End Sub

    <Fact>
    Public Sub Drfaccob_LeeLasCuotas()
        Insertar()
        ' drfaccob hands back an open reader. Its first row is cuota 1 with 600000 and its due
        ' date as text, and exactly two rows follow. The caller must close the reader.
        Dim lector = facturas.drfaccob(1)
        Assert.True(lector.Read())
        Assert.Equal(1D, CDec(lector("cuota")))
        Assert.Equal(600000D, CDec(lector("importe")))
        Assert.Equal("15/02/2026", lector("vencimiento"))
        Assert.True(lector.Read())
        Assert.False(lector.Read())
        lector.Close()
    End Sub

    <Fact>
    Public Sub ComparaSaldo_SumaLasCuotasImpagas()
        Insertar()
        ' ComparaSaldo holds while the cuota balances sum to the given 1100000. Lowering cuota 1's
        ' balance to 500000 makes the sum 1000000, so it turns False.
        Assert.True(facturas.ComparaSaldo(1, 1100000D, 1))
        Valor("UPDATE FACTURAPAGAR SET SALDOCUOTA = 500000 WHERE NUMEROCUOTA = 1")
        Assert.False(facturas.ComparaSaldo(1, 1100000D, 1))
    End Sub

    <Fact>
    Public Sub DecimalPredeterminada_SigueLaMonedaDePrioridad1()
        ' This returns False on the example data. It turns True once the currency with PRIORIDAD 1
        ' has 2 decimals.
        Assert.False(facturas.DecimalPredeterminada(1))
        Valor("UPDATE MONEDA SET DECIMALES = 2 WHERE PRIORIDAD = 1")
        Assert.True(facturas.DecimalPredeterminada(1))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionMIVA_DaLasFilasConSusCuentasPorCadaClave()
        Insertar()
        ' Each call passes just one of the three named keys. By purchase, the two rows come back
        ' with the first iva row (impuesto 90909) first. The row inserted by hand is then found by
        ' its CODCONCOMPRA 7 and, separately, by its CODCONVENTAS 8.
        Dim filas = facturas.DsRecorrerDescripcionMIVA(Codigo_Compras:="1").Tables(0).Rows
        Assert.Equal(2, filas.Count)
        Assert.Equal("1.1.5", filas(0)("NUMPLANCUENTAD"))
        Assert.Equal("PROVEEDORES", filas(0)("DESPLANCUENTAH"))
        Assert.Equal(90909D, CDec(filas(0)("IMPUESTO")))
        Valor("INSERT INTO MAGICIVA (CODIVA, IMPORTE, IMPUESTO, CODCONCOMPRA, CODCONVENTAS) VALUES (2, 210000, 10000, 7, 8)")
        Assert.Equal(2D, CDec(facturas.DsRecorrerDescripcionMIVA(Codigo_ConCompras:="7").Tables(0).Rows(0)("codiva")))
        Assert.Equal(10000D, CDec(facturas.DsRecorrerDescripcionMIVA(Codigo_ConVentas:="8").Tables(0).Rows(0)("IMPUESTO")))
    End Sub

    <Fact>
    Public Sub DsRecorrerFormasPago_DaLasLineasConLosNombresQueLeenInsertarYModificar()
        Insertar()
        ' The table comes back with the same column names as pagos, so it can be handed straight
        ' to Modificar. Text such as "100.000" comes back as the decimal 100000.
        Dim formas = facturas.DsRecorrerFormasPago(1)
        Assert.Equal(4, formas.Rows.Count)
        Dim efectivo = formas.Rows(0)
        Assert.Equal({1D, 1D, "EFE", 1D, 100000D, 1D, 1D, 1D, 1D}, {"LIN", "CODTIPOPAGO", "NUMTIPOPAGO", "CODMONEDA", "IMPORTE", "COTIZACION1", "COTIZACION2", "CODCONCEPTO", "NUMCAJA"}.Select(Function(c) efectivo(c)))
        ' The CHE line keeps CODCONCEPTO and NUMCAJA at 0, as it was input.
        Assert.Equal({"CHE", 0D, 0D}, {"NUMTIPOPAGO", "CODCONCEPTO", "NUMCAJA"}.Select(Function(c) formas.Rows(1)(c)))
    End Sub

    <Fact>
    Public Sub DsRecorrerCheque_DaLosChequesDeLaCompra()
        Insertar()
        ' LINEA 2 ties the cheque to the pagos row with LIN 2. NUMERO comes back as text, and
        ' CODDEBITO is the debit that Insertar created.
        Dim cheque = facturas.DsRecorrerCheque(1).Rows(0)
        Assert.Equal({2D, "100", "CTA-100", "BANCO NACIONAL", "CHEQUE EMITIDO", "CHEQUE AL DIA", "JUAN PEREZ", "20/01/2026", 1D},
                     {"LINEA", "NUMERO", "CUENTA", "BANCO", "DESTIPODEBITO", "DESTIPOCHEQUE", "BENEFICIARIO", "VENCIMIENTO", "CODDEBITO"}.Select(Function(c) cheque(c)))
    End Sub

    <Fact>
    Public Sub DsRecorrerTarjeta_DaLasTarjetasDeLaCompra()
        Insertar()
        ' LINEA 3 ties the card to the TAR payment line.
        Dim tarjeta = facturas.DsRecorrerTarjeta(1).Rows(0)
        Assert.Equal({3D, 1D, "VISA", "4111-XXXX"}, {"LINEA", "CODTARJETA", "TIPOTARJETA", "NUMERO"}.Select(Function(c) tarjeta(c)))
    End Sub

    <Fact>
    Public Sub DsRecorrerNotaCredito_DaLasNotasDeLaCompra()
        Insertar()
        ' LINEA 4 ties the note to the NCR payment line.
        Dim nota = facturas.DsRecorrerNotaCredito(1).Rows(0)
        Assert.Equal({4D, "001-001-0000025"}, {"LINEA", "NUMERO"}.Select(Function(c) nota(c)))
    End Sub

    <Fact>
    Public Sub ExisteCierre_MiraElDiaCerradoSalvoEnNivel1()
        ' The day is written in ISO text, so the server reads it the same under any language. A
        ' closed day counts at level 2, a different day does not, and level 1 is False even for
        ' the closed day.
        Valor("INSERT INTO CAJACIERRE VALUES (1, 1, 1, '2026-01-15')")
        Assert.True(facturas.ExisteCierre(1, 1, "15/01/2026", 2))
        Assert.False(facturas.ExisteCierre(1, 1, "16/01/2026", 2))
        Assert.False(facturas.ExisteCierre(1, 1, "15/01/2026", 1))
    End Sub

    ' ---- insertar ----

    <Fact>
    Public Sub Insertar_NumeroExistenteDevuelve0YNoEscribe()
        Insertar()
        ' Saving the same number again returns 0 and writes nothing. There is still one purchase
        ' and one audit row.
        Assert.Equal(0L, Insertar())
        Assert.Equal(1, Cuenta("COMPRAS"))
        Assert.Equal(1, Cuenta("AUDITORIA"))
    End Sub

    <Fact>
    Public Sub Insertar_CuotasSoloConModalidad1YConImportesEnTextoEsPY()
        ' Under es-PY the dot groups thousands and the comma marks decimals, so "1.234.567,50" is
        ' stored as 1234567.5. With modalidad "2" no cuota rows are written.
        cuotas.Rows(0)("importe") = "1.234.567,50"
        Insertar()
        Assert.Equal(1234567.5D, CDec(Valor("SELECT IMPORTECUOTA FROM FACTURAPAGAR WHERE NUMEROCUOTA = 1")))
        Insertar("001-001-0000002", "2")
        Assert.Equal(0, Cuenta("FACTURAPAGAR WHERE CODCOMPRA = 2"))
    End Sub

    <Fact>
    Public Sub OrdenDada_LaUsanLaCompraSusChequesYLaAuditoriaYEliminarQuitaSusEnlaces()
        ' Order 7 already exists with ESTADO 0, so Insertar with ordenPago "7" adds no order and
        ' uses 7 everywhere.
        Valor("INSERT INTO ORDENPAGO (NROORDEN, CODEMPRESA, ESTADO) VALUES (7, 1, 0)")
        Insertar(ordenPago:="7")
        Assert.Equal(7D, CDec(Valor("SELECT NROORDEN FROM COMPRAS")))
        Assert.Equal(1, Cuenta("ORDENPAGO"))
        Assert.Equal(7D, CDec(Valor("SELECT NROORDEN FROM ORDENPAGOCHEQUE")))
        Assert.Equal("Orden Pago Nro. 7", Valor("SELECT OBSERVACION FROM AUDITORIA"))
        ' The order joined is not the purchase's own: it stays, and the cheque's link to it goes.
        Assert.True(Eliminar(1))
        ' Order 7 survives the delete, while its cheque link and the cheque's debit go.
        Assert.Equal({1, 0, 0}, {"ORDENPAGO", "ORDENPAGOCHEQUE", "DEBITOS"}.Select(Function(t) Cuenta(t)))
        Assert.Equal("Orden Pago Nro. 7", Valor("SELECT OBSERVACION FROM AUDITORIA WHERE BAJA = 1"))
    End Sub

    <Fact>
    Public Sub Insertar_ChequeNuevoTomaElNumeroLibreYMueveLaChequeraDeSuTipo()
        ' The debit type 3 prints cheques; its code is not the cheque type's.
        Valor("INSERT INTO TIPODEBITO VALUES (3, 'CHD', 'CHEQUE DIFERIDO', 1, 1)")
        ' Boletas 100 and 101 are already taken on CTA-100. The input cheque still asks for 100,
        ' so the insert moves it to the next free number.
        Valor("INSERT INTO DEBITOS (CODDEBITO, NUMBOLETA, CODTIPOCHEQUE, NUMCUENTA, CODBANCO, CODEMPRESA, IMPORTE) VALUES (1, 100, 1, 'CTA-100', 1, 1, 1)")
        Valor("INSERT INTO DEBITOS (CODDEBITO, NUMBOLETA, CODTIPOCHEQUE, NUMCUENTA, CODBANCO, CODEMPRESA, IMPORTE) VALUES (2, 101, 1, 'CTA-100', 1, 1, 1)")
        cheques.Rows(0)("CODTIPODEBITO") = 3
        Insertar()
        ' The new debit gets code 3 and boleta 102. The chequebook of cheque type 1 advances its
        ' ULTIMONUMERO to 102.
        Assert.Equal(102D, CDec(Valor("SELECT NUMBOLETA FROM DEBITOS WHERE CODDEBITO = 3")))
        Assert.Equal(102D, CDec(Valor("SELECT ULTIMONUMERO FROM CHEQUERA WHERE CODTIPOCHEQUE = 1")))
        ' A debit type that does not print cheques leaves the chequebook alone.
        cheques.Rows(0)("CODTIPODEBITO") = 2
        Insertar("001-001-0000002")
        ' Debit type 2 still takes the next free number, 103, but the chequebook stays at 102.
        Assert.Equal(103D, CDec(Valor("SELECT NUMBOLETA FROM DEBITOS WHERE CODDEBITO = 4")))
        Assert.Equal(102D, CDec(Valor("SELECT ULTIMONUMERO FROM CHEQUERA WHERE CODTIPOCHEQUE = 1")))
    End Sub

    ' ---- insertar and Modificar on a server that reads text dates month first ----

    <Fact>
    Public Sub FechaDeCompra_SeGuardaIgualConUnServidorQueLeeElMesPrimero()
        ' An English login reads 05/01/2026 written as text as 1 May.
        Environment.SetEnvironmentVariable("SENT_CONEXION", Environment.GetEnvironmentVariable("SENT_CONEXION") & ";Current Language=us_english")
        ' Appending to SENT_CONEXION only affects this test, because the constructor rebuilds the
        ' variable for each test. The cheque's due day is set to one that reads the same in either
        ' order.
        cuotas.Rows.Clear()
        cheques.Rows(0)("VENCIMIENTO") = "01/01/2026"
        Dim codigo = Insertar(fecha:="05/01/2026")
        Dim fechas = {"FECHACOMPRA FROM COMPRAS", "FECORDEN FROM ORDENPAGO", "FECHA FROM DEBITOS"}
        ' The purchase, order and debit dates must all hold the day-first reading of the text
        ' date.
        Assert.Equal({#1/5/2026#, #1/5/2026#, #1/5/2026#}, fechas.Select(Function(c) CDate(Valor("SELECT " & c))))
        ' Modificar with modificaFormaPagos 1 rewrites all three dates, still read day first.
        Assert.True(Modificar(codigo, "2", 1, fecha:="06/01/2026"))
        Assert.Equal({#1/6/2026#, #1/6/2026#, #1/6/2026#}, fechas.Select(Function(c) CDate(Valor("SELECT " & c))))
    End Sub

    ' ---- insertar and eliminar with a cheque shared by two purchases ----

    <Fact>
    Public Sub ChequeCompartido_InsertarLoSumaYEliminarDevuelveSoloSuParte()
        Insertar()
        ' CodDebito 1 makes the second purchase reuse debit 1 instead of creating a new one. Its
        ' amount grows by the second purchase's 200000 to 400000.
        cheques.Rows(0)("CodDebito") = 1
        Dim segunda = Insertar("001-001-0000002")
        Assert.Equal(1, Cuenta("DEBITOS"))
        Assert.Equal(400000D, CDec(Valor("SELECT IMPORTE FROM DEBITOS WHERE CODDEBITO = 1")))
        ' Deleting the second purchase subtracts only its 200000. Only its own order 2 loses the
        ' cheque link.
        Assert.True(Eliminar(segunda))
        Assert.Equal(200000D, CDec(Valor("SELECT IMPORTE FROM DEBITOS WHERE CODDEBITO = 1")))
        Assert.Equal(1, Cuenta("ORDENPAGOCHEQUE WHERE NROORDEN = 1"))
        Assert.Equal(0, Cuenta("ORDENPAGOCHEQUE WHERE NROORDEN = 2"))
    End Sub

    ' ---- eliminar ----

    <Fact>
    Public Sub Eliminar_OrdenConEstado1SeConservaDesvinculada()
        Dim codigo = Insertar()
        Valor("UPDATE ORDENPAGO SET ESTADO = 1")
        ' An order at ESTADO 1 is not deleted with the purchase; its CODCOMPRA is set to NULL.
        Assert.True(Eliminar(codigo))
        Assert.Equal(1, Cuenta("ORDENPAGO WHERE NROORDEN = 1 AND CODCOMPRA IS NULL"))
    End Sub

    ' ---- Modificar ----

    <Fact>
    Public Sub Modificar_SinModificaFormaPagosConservaLosPagos()
        Dim codigo = Insertar()
        ' With modificaFormaPagos 0 the payment rows stay untouched. FACTURAPAGAR ends empty
        ' because modalidad "2" writes no cuotas.
        Assert.True(Modificar(codigo, "2", 0))
        Assert.Equal({4, 1, 1, 1, 1}, {"COMPRASFORMAPAGO", "CAJAEGRESOS", "DEBITOS", "COMPRASTARJETAS", "COMPRASNOTACREDITO"}.Select(Function(t) Cuenta(t)))
        Assert.Equal(0, Cuenta("FACTURAPAGAR"))
    End Sub

    <Fact>
    Public Sub Modificar_ConModificaFormaPagosReemplazaLosPagosYTodosSusEgresos()
        Dim codigo = Insertar()
        ' The payment lines come back from DsRecorrerFormasPago, as the ERP's screen reloads them.
        Dim formas = facturas.DsRecorrerFormasPago(codigo)
        formas.PrimaryKey = {formas.Columns("LIN")}
        formas.Rows(0)("IMPORTE") = 150000D
        ' With modificaFormaPagos 1 the payments are rewritten from the reloaded lines. A single
        ' outflow remains, carrying the new 150000, and every other payment table again has one
        ' row.
        Assert.True(Modificar(codigo, "2", 1, formas:=formas))
        Assert.Equal(1, Cuenta("CAJAEGRESOS"))
        Assert.Equal(150000D, CDec(Valor("SELECT IMPORTE FROM CAJAEGRESOS")))
        Assert.Equal({4, 1, 1, 1, 1, 1}, {"COMPRASFORMAPAGO", "DEBITOS", "ORDENPAGOCHEQUE", "COMPRASCHEQUESEMITIDOS", "COMPRASTARJETAS", "COMPRASNOTACREDITO"}.Select(Function(t) Cuenta(t)))
    End Sub
End Class
