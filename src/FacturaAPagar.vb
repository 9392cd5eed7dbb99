''' <summary>
''' Records supplier purchase invoices in the database together with their instalments, payment
''' order, payment lines, cheques, cards, credit notes and IVA breakdown: insertar writes them,
''' Modificar rewrites them and eliminar unwinds them, each inside one named transaction that also
''' carries the audit record. The DsRecorrer methods and drfaccob read the same rows back under the
''' column names the write methods read from their DataTable arguments, so a purchase can be loaded,
''' edited and passed back. Payment lines are keyed by their line number, and the cheque, card and
''' note tables point at them through it. A cheque's debit can be shared by several purchases: its
''' IMPORTE is the sum of their shares, and removing a purchase subtracts its share before the link
''' rows go. Amounts arrive as text in "1.234,56" form and are bound as "1234.56".
''' </summary>
Public Class FacturaAPagar
    ''' <summary>
    ''' Used by all the methods: each statement is built into this field and then assigned to a
    ''' command's CommandText, so after a call it only holds the last statement that method ran.
    ''' </summary>
    Private sql As String
    Private cmd As SqlClient.SqlCommand
    Private dr As SqlClient.SqlDataReader
    Private da As SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Each method stores its connection from Abrir here and closes it on its way out, apart from
    ''' drfaccob, whose returned reader still needs it open. Because the field is shared, calls on
    ''' one instance must not overlap, or one call would replace the connection another is still
    ''' using.
    ''' </summary>
    Private cnn As SqlClient.SqlConnection
    ''' <summary>
    ''' Abrir on this object supplies the connection each method works on; drfaccob, ComparaSaldo
    ''' and DecimalPredeterminada replace it with a new instance before opening.
    ''' </summary>
    Private ser As New BD.ABD
    ''' <summary>
    ''' Only insertar uses this instance, to obtain the next purchase code through MaximoMas1.
    ''' </summary>
    Private max As New Funcion.Funcion
    ''' <summary>
    ''' Supplies the lookup helpers used for the duplicate check, code lookups by their short
    ''' number, the descriptions that make up the audit text and the stored order number.
    ''' </summary>
    Private sentFuncion As New Funcion.Funcion
    Private sentFuncion2 As New Funcion.Cadenas
    ''' <summary>
    ''' Writes the audit record at the end of insertar, Modificar and eliminar, through their
    ''' command and so inside their transactions.
    ''' </summary>
    Private auditoria As New SentAuditoria.Auditoria
    Private codA As Long
    Private costo_promedio As Decimal
    Private ds As DataSet
    Private myTrans As SqlClient.SqlTransaction
    Private formato As New Globalization.CultureInfo("es-PY", True)
    Private fecha, b As Date
    ''' <summary>
    ''' These four tables are filled by the DsRecorrer readers. Each call clears and refills the
    ''' same instance and returns it, so a table a caller received earlier changes on the next call
    ''' of its reader. The first fill of each creates its columns from the query.
    ''' </summary>
    Dim dtFormaPago As New DataTable("FORMAPAGO")
    Dim dtCheque As New DataTable("CHEQUE")
    Dim dtTarjeta As New DataTable("TARJETA")
    Dim dtNotaCredito As New DataTable("NOTACREDITO")
    ''' <summary>
    ''' Holds the payment line found for the current cheque, card or note row in insertar and
    ''' Modificar; its CODMONEDA is bound after the rates and amount were taken from it.
    ''' </summary>
    Dim row As DataRow

    ''' <summary>
    ''' Writes a new purchase and everything hung on it, and returns its CODCOMPRA, or 0 when a
    ''' purchase with the same number, comprobante and provider exists for the company or when a
    ''' step inside the transaction fails. detFormaPago lists the payment lines by LIN; detCheque,
    ''' detTarjeta and detNotaCredito refer to those lines through their linea column, so
    ''' detFormaPago needs a primary key on that column for Rows.Find. The codcompras argument is
    ''' not kept: a fresh code replaces it.
    ''' </summary>
    Public Function insertar(ByVal codcentrocosto As Long, ByVal codcompras As Long, ByVal codigo_moneda As Long, ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Integer, ByVal codigo_proveedor As Long, ByVal codigo_comprobante As Integer, ByVal numero_compra As String, ByVal fecha_compra As Date, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal total_exenta As String, ByVal total_gravada As String, ByVal total_iva As String, ByVal total_compra As String, ByVal total_descuento As String, ByVal numresponsable As String, ByVal Estado As String, ByVal detpaganza As DataTable, ByVal tipoGasto As Long, ByVal ModalidadPago As String, ByVal detalle_tabla_iva As DataTable, ByVal DescripcionTipoGasto As String, ByVal debe As String, ByVal haber As String, ByVal ordenPago As String, ByVal detFormaPago As DataTable, ByVal detTarjeta As DataTable, ByVal detCheque As DataTable, ByVal detNotaCredito As DataTable, ByVal fechaProceso As String, ByVal timbrado As String) As Long
        cnn = ser.Abrir
        ' This local command shadows the cmd field. Every statement of the method runs on it, and
        ' it is handed to InsertardetalleMIVA and to the audit call so their writes join the same
        ' transaction.
        Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand
        ' The next code is taken before the transaction begins, from max.MaximoMas1 on CODCOMPRA
        ' in COMPRAS; a result of 0 is turned into 1 just below, so 0 keeps meaning "nothing
        ' written" to callers.
        codcompras = max.MaximoMas1("CODCOMPRA", "COMPRAS", cnn)
        costo_promedio = 0
        If codcompras = 0 Then
            codcompras = 1
        End If
        ' A "0" account code becomes the marker "NULL", which the parameter binding further down
        ' sends as DBNull, so CODPLANCUENTADEBE and CODPLANCUENTAHABER stay empty instead of
        ' pointing at account 0. The same rule is applied to haber.
        If debe = "0" Then
            debe = "NULL"
        End If
        If haber = "0" Then
            haber = "NULL"
        End If

        ' The company code is passed with the comprobante and provider conditions appended to it,
        ' narrowing the NUMCOMPRA check to the same company, comprobante and provider. A positive
        ' result means the invoice is already recorded: the connection is closed and 0 is returned
        ' before any transaction exists.
        If sentFuncion.Validar_Tabla("CODCOMPRA", "COMPRAS", "NUMCOMPRA", numero_compra, codigo_empresa.ToString + " AND CODCOMPROBANTE = " & codigo_comprobante & " AND CODPROVEEDOR = " & codigo_proveedor & "") > 0 Then
            cnn.Close()
            Return 0
        Else
            Dim myTrans As SqlClient.SqlTransaction
            ' The transaction is named so each Rollback further down can name it too;
            ' ReadCommitted is the level every later read of the method runs under.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ComprobanteCompras")
            cmd.Connection = cnn
            ' Every statement of the method must carry this transaction, since SqlClient rejects a
            ' command on a connection with a pending local transaction unless the command is
            ' enlisted in it.
            cmd.Transaction = myTrans
            Try
                sql = ""
                ' Codes are concatenated into the text while strings, dates and amounts come in as
                ' parameters. NROORDEN starts as NULL and is set once the payment order is settled
                ' further down, either to a new order or to the one joined.
                Me.sql = "INSERT INTO COMPRAS(CODCOMPRA, CODMONEDA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMCOMPRA, FECHACOMPRA, NUMRESPONSABLE, RES_CODEMPRESA, COTIZACION1, COTIZACION2, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALCOMPRA,TOTALDESCUENTO, FECGRA, ESTADO, CODTIPOGASTODET, MODALIDADPAGO,CODCENTRO, CODPLANCUENTADEBE, CODPLANCUENTAHABER, FECHAPROCESO,NROTIMBRADO, NROORDEN)  VALUES (" & codcompras & ", " & codigo_moneda & ", " & codigo_usuario & ", " & codigo_empresa & ", " & codigo_sucursal & ", " & codigo_proveedor & ", " & codigo_comprobante & ", @NUMCOMPRA, @FECHACOMPRA, @NUMRESPONSABLE, " & codigo_empresa & ", @COTIZACION1, @COTIZACION2, @TOTALEXENTA, @TOTALGRAVADA, @TOTALIVA, @TOTALCOMPRA, @TOTALDESCUENTO, GETDATE(), @ESTADO, " & tipoGasto & ", @MODALIDADPAGO," & codcentrocosto & ", @DEBE, @HABER, @FECHAPROCESO, @TIMBRADO, NULL )"
                cmd.Parameters.AddWithValue("@NUMCOMPRA", If(numero_compra, ""))
                cmd.Parameters.AddWithValue("@FECHACOMPRA", fecha_compra)
                cmd.Parameters.AddWithValue("@NUMRESPONSABLE", If(numresponsable, ""))
                cmd.Parameters.AddWithValue("@ESTADO", If(Estado, ""))
                cmd.Parameters.AddWithValue("@FECHAPROCESO", If(fechaProceso, ""))
                cmd.Parameters.AddWithValue("@TIMBRADO", If(timbrado, ""))
                cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
                cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
                cmd.Parameters.AddWithValue("@TOTALEXENTA", total_exenta)
                cmd.Parameters.AddWithValue("@TOTALGRAVADA", total_gravada)
                cmd.Parameters.AddWithValue("@TOTALIVA", total_iva)
                cmd.Parameters.AddWithValue("@TOTALCOMPRA", total_compra)
                cmd.Parameters.AddWithValue("@TOTALDESCUENTO", total_descuento)
                cmd.Parameters.AddWithValue("@MODALIDADPAGO", ModalidadPago)
                ' DBNull has to be boxed with CObj so both branches of If share the Object type.
                cmd.Parameters.AddWithValue("@DEBE", If(debe = "NULL", CObj(DBNull.Value), debe))
                cmd.Parameters.AddWithValue("@HABER", If(haber = "NULL", CObj(DBNull.Value), haber))
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                ' The command is reused for every statement, so its parameters are cleared after
                ' each one; leftovers would otherwise go out again with the next statement's text.
                cmd.Parameters.Clear()
                ' When ModalidadPago is 1, one FACTURAPAGAR row is written per detpaganza row.
                ' ModalidadPago is a string, and the comparison converts it to a number, so a
                ' value that is not numeric throws here and the outer handler rolls the whole
                ' purchase back.
                If ModalidadPago = 1 Then
                    For a As Integer = 0 To detpaganza.Rows.Count - 1
                        ' Amounts come formatted with "." for thousands and "," for decimals:
                        ' "1.500.000,50" first loses its dots to "1500000,50" and then becomes
                        ' "1500000.50", the form the parameter is bound with.
                        Dim importecuota As String = detpaganza.Rows(a).Item("importe")
                        importecuota = importecuota.Replace(".", "")
                        importecuota = importecuota.Replace(",", ".")
                        sql = ""
                        ' The single @IMPORTECUOTA parameter fills both IMPORTECUOTA and
                        ' SALDOCUOTA, so a new instalment starts with its whole amount
                        ' outstanding, and ComparaSaldo finds the summed balance equal to the
                        ' invoice total until a balance is lowered.
                        sql = "INSERT INTO FACTURAPAGAR(CODCOMPRA, NUMEROCUOTA, CODUSUARIO, CODEMPRESA, FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) " & _
                        "VALUES (" & codcompras & ", @CUOTA, " & codigo_usuario & ", " & "" & codigo_empresa & ", @VENCIMIENTO, @IMPORTECUOTA, @IMPORTECUOTA, " & "GETDATE())"
                        cmd.Parameters.AddWithValue("@CUOTA", detpaganza.Rows(a).Item("cuota"))
                        cmd.Parameters.AddWithValue("@VENCIMIENTO", detpaganza.Rows(a).Item("vencimiento"))
                        cmd.Parameters.AddWithValue("@IMPORTECUOTA", importecuota)
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                    Next
                End If
                Dim estadoOrdenPago As Long = 0
                Dim NumOrdenPago As Long = 0
                ' NumOrdenPago is the next free order number. When ordenPago is supplied it becomes
                ' that order below, so the cheque links and the audit text name the order joined.
                sql = "SELECT MAX(NROORDEN) AS MAXORDEN FROM ORDENPAGO WHERE CODEMPRESA = " & codigo_empresa & ""
                cmd.CommandText = sql
                ' When ORDENPAGO has no rows for the company, MAX yields DBNull, adding 1 to it
                ' throws, the empty Catch swallows that and NumOrdenPago stays 0, which the
                ' Finally turns into 1. With orders up to 41 it becomes 42.
                dr = cmd.ExecuteReader
                Try
                    dr.Read()
                    NumOrdenPago = dr.Item("MAXORDEN") + 1
                Catch ex As Exception
                Finally
                    ' The reader has to be closed before the command runs anything else on this
                    ' connection.
                    dr.Close()
                    If NumOrdenPago = 0 Then
                        NumOrdenPago = 1
                    End If
                End Try
                sql = ""
                ' A non-blank ordenPago joins this purchase to an order that already exists: only
                ' COMPRAS.NROORDEN is set and no ORDENPAGO row is added. Otherwise a new order
                ' numbered NumOrdenPago is inserted with ESTADO 0, this purchase's CODCOMPRA and
                ' the purchase total, and COMPRAS is pointed at it in the same batch.
                If Not ordenPago.Trim = "" Then
                    sql = "UPDATE COMPRAS SET NROORDEN = @NROORDEN WHERE CODCOMPRA = " & codcompras & "  AND CODEMPRESA = " & codigo_empresa & " "
                    cmd.Parameters.AddWithValue("@NROORDEN", ordenPago)
                    ' The string is converted to Long here, so a non-numeric order number throws
                    ' and the purchase is rolled back.
                    NumOrdenPago = ordenPago
                Else
                    sql = "INSERT INTO ORDENPAGO (NROORDEN, CODMONEDA, CODPROVEEDOR, CODSUCURSAL, FECORDEN, CONCEPTO, " & _
                    " IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA, COTIZACION1, COTIZACION2, ESTADO, CODCOMPRA) " & _
                    " VALUES (" & NumOrdenPago & ", " & codigo_moneda & ", " & codigo_proveedor & ", " & codigo_sucursal & ",  @FECHACOMPRA, @CONCEPTO, @TOTALCOMPRA, " & codigo_usuario & ",  " & codigo_empresa & ", getdate (), @COTIZACION1, @COTIZACION2, " & estadoOrdenPago & ", " & codcompras & ") " & _
                    " UPDATE COMPRAS SET NROORDEN = " & NumOrdenPago & " WHERE CODCOMPRA = " & codcompras & "  AND CODEMPRESA = " & codigo_empresa & " "
                    cmd.Parameters.AddWithValue("@CONCEPTO", If(DescripcionTipoGasto, ""))
                    cmd.Parameters.AddWithValue("@FECHACOMPRA", fecha_compra)
                    cmd.Parameters.AddWithValue("@TOTALCOMPRA", total_compra)
                    cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
                    cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
                End If
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

                ' CodFormaCobro is looked up once, by the NUMFORCOBRO "EFE", and stamped on each
                ' CAJAEGRESOS row the loop writes.
                Dim CodFormaCobro As Long = sentFuncion.Validar_Tabla("CODFORCOBRO", "TIPOFORMACOBRO", "NUMFORCOBRO", "EFE", codigo_empresa)
                'efectivo
                sql = ""
                ' One COMPRASFORMAPAGO row is written per payment line, its CODPAGO taken from
                ' LIN. Rows whose NUMTIPOPAGO is "EFE" first get a CAJAEGRESOS row whose code
                ' lands in CODEGRESO, which eliminar and Modificar later follow to delete that
                ' outflow; other rows store NULL there.
                For i As Integer = 0 To detFormaPago.Rows.Count - 1
                    Dim cotiz1 As String = detFormaPago.Rows(i).Item("cotizacion1")
                    Dim cotiz2 As String = detFormaPago.Rows(i).Item("cotizacion2")
                    Dim mont As String = detFormaPago.Rows(i).Item("importe")
                    cotiz1 = cotiz1.Replace(".", "") : cotiz1 = cotiz1.Replace(",", ".")
                    cotiz2 = cotiz2.Replace(".", "") : cotiz2 = cotiz2.Replace(",", ".")
                    mont = mont.Replace(".", "") : mont = mont.Replace(",", ".")

                    Dim CodigoEgreso As String
                    If detFormaPago.Rows(i).Item("NUMTIPOPAGO") = "EFE" Then
                        Dim dscGasto As String = "PAGO DE FACTURA Nº: " + numero_compra
                        sql = ""
                        ' The new CODEGRESO is computed, inserted and returned by one batch, so
                        ' the code read back is the one just written; with an empty CAJAEGRESOS
                        ' the first code is 1. The observation text carries the invoice number.
                        sql = "DECLARE @NUMERO AS NUMERIC(18) " & _
                        " SET @NUMERO = (SELECT ISNULL(MAX(CODEGRESO), 0) + 1 FROM CAJAEGRESOS ) " & _
                        "INSERT INTO CAJAEGRESOS(CODEGRESO, CODTIPOEGRESO, NUMCAJA, IMPORTE, CODMONEDA, COTIZACION1, COTIZACION2, " & _
                        " FECHAMOVIMIENTO, OBSERVACION, CODFORCOBRO, FECGRA, CODUSUARIO, CODEMPRESA) VALUES(@NUMERO, @CODCONCEPTO, @NUMCAJA, @IMPORTE, " & " @CODMONEDA, @COTIZ1, @COTIZ2, @FECHAMOV, " & " @OBSERVACION, " & CodFormaCobro & ", GETDATE(), " & codigo_usuario & ", " & codigo_empresa & "  ) " & "SELECT @NUMERO AS NUMERO "
                        cmd.Parameters.AddWithValue("@CODCONCEPTO", detFormaPago.Rows(i).Item("CODCONCEPTO"))
                        cmd.Parameters.AddWithValue("@NUMCAJA", detFormaPago.Rows(i).Item("NUMCAJA"))
                        cmd.Parameters.AddWithValue("@IMPORTE", mont)
                        cmd.Parameters.AddWithValue("@CODMONEDA", detFormaPago.Rows(i).Item("CODMONEDA"))
                        cmd.Parameters.AddWithValue("@COTIZ1", cotiz1)
                        cmd.Parameters.AddWithValue("@COTIZ2", cotiz2)
                        cmd.Parameters.AddWithValue("@FECHAMOV", If(fechaProceso, ""))
                        cmd.Parameters.AddWithValue("@OBSERVACION", dscGasto)
                        cmd.CommandText = sql
                        ' If reading the new code fails, the message is shown and CodigoEgreso
                        ' keeps no value, so the COMPRASFORMAPAGO text below ends up incomplete,
                        ' its execution throws and the outer handler rolls the purchase back.
                        dr = cmd.ExecuteReader
                        Try
                            dr.Read()
                            CodigoEgreso = dr.Item("NUMERO")
                        Catch ex As Exception
                            MsgBox(ex.ToString)
                        Finally
                            dr.Close()
                        End Try
                        cmd.Parameters.Clear()
                    Else
                        ' The literal NULL is concatenated into the VALUES list rather than bound,
                        ' so lines of other payment types carry no outflow code.
                        CodigoEgreso = "NULL"
                    End If

                    sql = ""
                    sql = "INSERT INTO COMPRASFORMAPAGO(CODPAGO, CODCOMPRA, CODTIPOPAGO, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, CODEGRESO) " & _
                    "VALUES(@LIN, " & codcompras & ", @CODTIPOPAGO, @CODMONEDA, @COTIZ1, @COTIZ2, @IMPORTE, " & CodigoEgreso & ") "
                    cmd.Parameters.AddWithValue("@LIN", detFormaPago.Rows(i).Item("LIN"))
                    cmd.Parameters.AddWithValue("@CODTIPOPAGO", detFormaPago.Rows(i).Item("CODTIPOPAGO"))
                    cmd.Parameters.AddWithValue("@CODMONEDA", detFormaPago.Rows(i).Item("CODMONEDA"))
                    cmd.Parameters.AddWithValue("@COTIZ1", cotiz1)
                    cmd.Parameters.AddWithValue("@COTIZ2", cotiz2)
                    cmd.Parameters.AddWithValue("@IMPORTE", mont)
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next
                sql = ""
                Dim LineaPago As Integer
                Dim cotizPago1, cotizPago2, Monto As String
                Dim FechaCheque As Date
                Dim CodigoDebito As Long
                Dim Debitado As Integer
                Dim confImprimeCheque As Integer
                Dim codDebitoEmitido As Long
                ' Each cheque row takes its currency, rates and amount from the payment line it
                ' names through linea. If Find returns Nothing, reading from row throws and the
                ' purchase is rolled back.
                For i As Integer = 0 To detCheque.Rows.Count - 1
                    LineaPago = detCheque.Rows(i).Item("linea")
                    row = detFormaPago.Rows.Find(LineaPago)
                    cotizPago1 = row.Item("cotizacion1")
                    cotizPago2 = row.Item("cotizacion2")
                    Monto = row.Item("importe")
                    cotizPago1 = cotizPago1.Replace(".", "") : cotizPago1 = cotizPago1.Replace(",", ".")
                    cotizPago2 = cotizPago2.Replace(".", "") : cotizPago2 = cotizPago2.Replace(",", ".")
                    Monto = Monto.Replace(".", "") : Monto = Monto.Replace(",", ".")
                    FechaCheque = detCheque.Rows(i).Item("VENCIMIENTO")
                    ' A CodDebito of 0 asks for a new cheque; any other value names an existing
                    ' DEBITOS row that this purchase shares, which is what a row read back by
                    ' DsRecorrerCheque carries.
                    CodigoDebito = detCheque.Rows(i).Item("CodDebito")

                    ' Debitado is 1 only when the cheque's due date is later than the purchase
                    ' date: a cheque due 15 days after the purchase gets 1, one dated the same day
                    ' or earlier gets 0.
                    If FechaCheque > fecha_compra Then
                        Debitado = 1
                    Else
                        Debitado = 0
                    End If
                    ' IMPRIMECHEQUE of the cheque's debit type decides below whether the
                    ' chequebook's last number moves to the number this cheque takes.
                    confImprimeCheque = sentFuncion.Descripcion_Tabla("IMPRIMECHEQUE", "TIPODEBITO", "CODTIPODEBITO", detCheque.Rows(i).Item("CODTIPODEBITO"), codigo_empresa)
                    If CodigoDebito = 0 Then ' SI EL DEBITO SEA UN CHEQUE NUEVO
                        ' The batch picks the first free cheque number from the requested one
                        ' upward: the loop keeps @CONDICION at 10 while a DEBITOS row with that
                        ' NUMBOLETA exists for the same cheque type, account, bank and company,
                        ' and sets it to 20 once a number is free. Asking for 100 when 100 and 101
                        ' exist gives 102. The debit is inserted under that number with a new
                        ' CODDEBITO, and the closing SELECT returns the code.
                        sql = " DECLARE @CODIGODEBITO AS NUMERIC(25), @CONDICION INTEGER, @NUMEROCOMPROBANTE INTEGER, @NUMORDEN INTEGER, @EXISTE NUMERIC(18) " & _
                        "SET @CODIGODEBITO = (SELECT ISNULL(MAX(CODDEBITO), 0) + 1 FROM DEBITOS) " & _
                        "SET @CONDICION = 10 " & _
                        "SET @NUMORDEN = @NUMEROCHEQUE " & _
                        "WHILE @CONDICION = 10 " & _
                        "	BEGIN " & _
                        "		SELECT @EXISTE=ISNULL(MAX(CODDEBITO),0) FROM DEBITOS " & _
                        "       WHERE NUMBOLETA = @NUMORDEN " & _
                        "       AND CODTIPOCHEQUE = @CODTIPOCHEQUE  AND NUMCUENTA = @CUENTA " & _
                        "       AND CODBANCO = @CODBANCO  AND CODEMPRESA = " & codigo_empresa & " " & _
                        "		IF @EXISTE = 0 " & _
                        "			BEGIN " & _
                        "				SET @NUMEROCOMPROBANTE = @NUMORDEN " & _
                        "				SET @CONDICION=20 " & _
                        "			END " & _
                        "		ELSE " & _
                        "			BEGIN " & _
                        "				SET @NUMORDEN=@NUMORDEN + 1 " & _
                        "			END " & _
                        "		END " & _
                        "INSERT INTO DEBITOS (CODDEBITO, NUMCUENTA, CODBANCO, CODTIPODEBITO, NUMBOLETA, FECHA, IMPORTE, NUMCEDULA, NOMBRE, APELLIDO, AUTORIZADO, CIAUTORIZADO, " & _
                        " NOMBREBENE, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, FECGRA, CODTIPOCHEQUE, FECHAVENCIMIENTO, DEBITADO, ANULADO) " & _
                        " VALUES ( @CODIGODEBITO, @CUENTA, @CODBANCO , @CODTIPODEBITO , @NUMEROCOMPROBANTE, @FECHACOMPRA, @IMPORTE, '', " & "'', '', '', '', @BENEFICIARIO, " & " @COTIZ1, @COTIZ2, " & codigo_usuario & ", " & codigo_empresa & ", GETDATE (), @CODTIPOCHEQUE,  " & " @VENCIMIENTO, " & Debitado & ", 0)"
                        ' CHEQUERA.ULTIMONUMERO moves to the number actually used, which is above
                        ' the requested one whenever the loop skipped taken numbers.
                        If confImprimeCheque = 1 Then
                            sql = sql & "UPDATE CHEQUERA SET ULTIMONUMERO =  @NUMEROCOMPROBANTE " & _
                            "WHERE CODTIPOCHEQUE = @CODTIPOCHEQUE AND CODEMPRESA = " & codigo_empresa & " " & _
                            "AND NUMCUENTA = @CUENTA AND CODBANCO = @CODBANCO"
                        End If
                        sql = sql & " SELECT @CODIGODEBITO AS CODIGODEBITO "
                        cmd.Parameters.AddWithValue("@CUENTA", detCheque.Rows(i).Item("CUENTA").ToString)
                        cmd.Parameters.AddWithValue("@BENEFICIARIO", detCheque.Rows(i).Item("BENEFICIARIO").ToString)
                        cmd.Parameters.AddWithValue("@NUMEROCHEQUE", detCheque.Rows(i).Item("NUMERO"))
                        cmd.Parameters.AddWithValue("@CODTIPOCHEQUE", detCheque.Rows(i).Item("CODTIPOCHEQUE"))
                        cmd.Parameters.AddWithValue("@CODBANCO", detCheque.Rows(i).Item("CODBANCO"))
                        cmd.Parameters.AddWithValue("@CODTIPODEBITO", detCheque.Rows(i).Item("CODTIPODEBITO"))
                        cmd.Parameters.AddWithValue("@IMPORTE", Monto)
                        cmd.Parameters.AddWithValue("@COTIZ1", cotizPago1)
                        cmd.Parameters.AddWithValue("@COTIZ2", cotizPago2)
                        cmd.Parameters.AddWithValue("@VENCIMIENTO", detCheque.Rows(i).Item("VENCIMIENTO"))
                        cmd.Parameters.AddWithValue("@FECHACOMPRA", fecha_compra)
                        cmd.CommandText = sql
                        dr = cmd.ExecuteReader
                        ' The INSERT and UPDATE return no rows, so the only result set is the
                        ' closing SELECT, and the loop leaves codDebitoEmitido holding the new
                        ' CODDEBITO.
                        While dr.Read()
                            codDebitoEmitido = dr.Item("CODIGODEBITO")
                        End While
                        dr.Close()
                        cmd.Parameters.Clear()
                    Else
                        ' For a shared cheque this purchase's amount is added to the debit's
                        ' IMPORTE: a 300000 debit receiving a 200000 line becomes 500000, and
                        ' eliminar later takes the 200000 back out.
                        Me.sql = " UPDATE DEBITOS SET IMPORTE = IMPORTE + @IMPORTE WHERE CODDEBITO = " & CodigoDebito & "  "
                        codDebitoEmitido = CodigoDebito
                        cmd.Parameters.AddWithValue("@IMPORTE", Monto)
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                    End If

                    sql = ""
                    ' Links the debit to the payment order with this purchase's amount as both
                    ' IMPORTE and IMPORTEPAGO; the unwinding in eliminar and Modificar finds this
                    ' row by debit and order number to learn how much to take back. NumOrdenPago
                    ' here is the new order or the one joined.
                    sql = "DECLARE @CODAFECTADA NUMERIC(18) " & _
                    "SET @CODAFECTADA = (SELECT ISNULL(MAX(CODAFECTADA),0) + 1 FROM ORDENPAGOCHEQUE) " & _
                    "INSERT INTO ORDENPAGOCHEQUE(CODAFECTADA, CODDEBITO, NROORDEN, CODEMPRESA, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, IMPORTEPAGO) " & _
                    "VALUES (@CODAFECTADA, " & codDebitoEmitido & ", " & NumOrdenPago & ", " & codigo_empresa & ", @CODMONEDA, @COTIZ1, @COTIZ2, @IMPORTE, @IMPORTE)"
                    cmd.Parameters.AddWithValue("@CODMONEDA", row.Item("CODMONEDA"))
                    cmd.Parameters.AddWithValue("@COTIZ1", cotizPago1)
                    cmd.Parameters.AddWithValue("@COTIZ2", cotizPago2)
                    cmd.Parameters.AddWithValue("@IMPORTE", Monto)
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                    sql = ""
                    ' CODPAGO stores the payment line; these rows are what eliminar and Modificar
                    ' read to find which cheques the purchase touched.
                    sql = "INSERT INTO COMPRASCHEQUESEMITIDOS(CODPAGO, CODCOMPRA, CODDEBITO, CODMONEDA, IMPORTE, COTIZACION1, COTIZACION2) " & _
                    "VALUES(" & LineaPago & ", " & codcompras & ", " & codDebitoEmitido & ", @CODMONEDA, @IMPORTE, @COTIZ1, @COTIZ2) "
                    cmd.Parameters.AddWithValue("@CODMONEDA", row.Item("CODMONEDA"))
                    cmd.Parameters.AddWithValue("@IMPORTE", Monto)
                    cmd.Parameters.AddWithValue("@COTIZ1", cotizPago1)
                    cmd.Parameters.AddWithValue("@COTIZ2", cotizPago2)
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                Next

                'tarjetas
                sql = ""
                ' Card payments are recorded only in COMPRASTARJETAS, with currency, rates and
                ' amount taken from the matching payment line as for cheques.
                For i As Integer = 0 To detTarjeta.Rows.Count - 1
                    LineaPago = detTarjeta.Rows(i).Item("linea")
                    row = detFormaPago.Rows.Find(LineaPago)
                    cotizPago1 = row.Item("cotizacion1")
                    cotizPago2 = row.Item("cotizacion2")
                    Monto = row.Item("importe")
                    cotizPago1 = cotizPago1.Replace(".", "") : cotizPago1 = cotizPago1.Replace(",", ".")
                    cotizPago2 = cotizPago2.Replace(".", "") : cotizPago2 = cotizPago2.Replace(",", ".")
                    Monto = Monto.Replace(".", "") : Monto = Monto.Replace(",", ".")
                    sql = " "
                    sql = "INSERT COMPRASTARJETAS(CODPAGO, CODCOMPRA, CODTARJETA, NUMTARJETA, IMPORTE, " & _
                    "CODMONEDA, COTIZACION1, COTIZACION2) VALUES(" & LineaPago & ", " & codcompras & ", @CODTARJETA, @NUMTARJETA, @IMPORTE, " & _
                    "@CODMONEDA, @COTIZ1, @COTIZ2) "
                    cmd.Parameters.AddWithValue("@CODTARJETA", detTarjeta.Rows(i).Item("CODTARJETA"))
                    cmd.Parameters.AddWithValue("@NUMTARJETA", detTarjeta.Rows(i).Item("NUMERO"))
                    cmd.Parameters.AddWithValue("@IMPORTE", Monto)
                    cmd.Parameters.AddWithValue("@CODMONEDA", row.Item("CODMONEDA"))
                    cmd.Parameters.AddWithValue("@COTIZ1", cotizPago1)
                    cmd.Parameters.AddWithValue("@COTIZ2", cotizPago2)
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next

                ' The lookup's compared-column argument carries an extra "PAGOS = 1 AND"
                ' condition, and the single code it yields is stored on each credit-note row of
                ' this purchase.
                Dim codigoNotaCredito As Long = sentFuncion.Validar_Tabla("CODCOMPROBANTE", "TIPOCOMPROBANTE", "PAGOS = 1 AND NCREDITO", 1, codigo_empresa)
                sql = ""
                'notascredito
                For i As Integer = 0 To detNotaCredito.Rows.Count - 1
                    ' Credit-note rows store the note number from the row and the currency, rates
                    ' and amount of their payment line.
                    LineaPago = detNotaCredito.Rows(i).Item("linea")
                    row = detFormaPago.Rows.Find(LineaPago)
                    cotizPago1 = row.Item("cotizacion1")
                    cotizPago2 = row.Item("cotizacion2")
                    Monto = row.Item("importe")
                    cotizPago1 = cotizPago1.Replace(".", "") : cotizPago1 = cotizPago1.Replace(",", ".")
                    cotizPago2 = cotizPago2.Replace(".", "") : cotizPago2 = cotizPago2.Replace(",", ".")
                    Monto = Monto.Replace(".", "") : Monto = Monto.Replace(",", ".")
                    sql = ""
                    sql = "INSERT COMPRASNOTACREDITO(CODPAGO, CODCOMPRA, CODCOMPROBANTE, NUMNOTACREDITO, IMPORTE, CODMONEDA, COTIZACION1, COTIZACION2) " & _
                    "VALUES(" & LineaPago & ", " & codcompras & ", " & codigoNotaCredito & ", @NUMNOTACREDITO, @IMPORTE, @CODMONEDA, @COTIZ1, @COTIZ2) "
                    cmd.Parameters.AddWithValue("@NUMNOTACREDITO", detNotaCredito.Rows(i).Item("NUMERO"))
                    cmd.Parameters.AddWithValue("@IMPORTE", Monto)
                    cmd.Parameters.AddWithValue("@CODMONEDA", row.Item("CODMONEDA"))
                    cmd.Parameters.AddWithValue("@COTIZ1", cotizPago1)
                    cmd.Parameters.AddWithValue("@COTIZ2", cotizPago2)
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next

                ' The IVA rows are written on the same command and transaction; when
                ' InsertardetalleMIVA reports failure the transaction is rolled back and 0
                ' returned. The audit record goes in before the commit, through the same command,
                ' so it is committed or undone along with the purchase. Its 1, 0, 0 flags differ
                ' from Modificar's 0, 1, 0 and eliminar's 0, 0, 1.
                If Me.InsertardetalleMIVA(detalle_tabla_iva, myTrans, cnn, cmd, Codigo_Compras:=codcompras) Then
                    auditoria.InsertarMovimiento("Factura a Pagar a Proveedores", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codigo_empresa), sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigo_comprobante, codigo_empresa) & " Proveedor= " & sentFuncion.Descripcion_Tabla("RTRIM(NOMBRE)+' '+RTRIM(APELLIDO)", "PROVEEDOR", "CODPROVEEDOR", codigo_proveedor, codigo_empresa) & " Modalidad Pago = " & ModalidadPago, numero_compra, sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codigo_moneda, codigo_empresa), cotizacion1, cotizacion2, fecha_compra, fecha_compra, "Orden Pago Nro. " & NumOrdenPago, total_compra, detpaganza.Rows.Count, 1, 0, 0, codigo_usuario, codigo_empresa, cmd)
                    myTrans.Commit()
                Else
                    myTrans.Rollback("ComprobanteCompras")
                    Return 0
                End If

                Return codcompras
            Catch ex As Exception
                MsgBox(ex.ToString)
                Try
                    myTrans.Rollback("ComprobanteCompras")
                Catch ex2 As SqlClient.SqlException
                    If Not myTrans.Connection Is Nothing Then
                        Return 0
                    End If
                End Try
                Return 0
            Finally
                cnn.Close()
            End Try
        End If

    End Function

    ''' <summary>
    ''' Deletes a purchase and unwinds what insertar wrote, in one transaction, returning True on
    ''' commit. The order matters: cheque and outflow codes are read from the link tables before
    ''' those are cleared, and the cheque unwinding and the order-number read need the COMPRAS row,
    ''' which is deleted last. Most other arguments only feed the audit text; detpaganza's row count
    ''' also decides whether instalments are deleted.
    ''' </summary>
    Public Function eliminar(ByVal cod_compra As Long, ByVal codigo_sucursal As Long, ByVal detpaganza As DataTable, ByVal codcomprobante As Long, ByVal codproveedor As Long, ByVal modalidadpago As String, ByVal numerocompra As String, ByVal codmoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fechacompra As String, ByVal fechaproceso As String, ByVal totalcompra As String, ByVal codusuario As Long, ByVal codigo_empresa As Long) As Boolean

        Dim myTrans As SqlClient.SqlTransaction
        Dim cmd As SqlClient.SqlCommand
        ' Holds the CODDEBITO of each cheque linked to the purchase in indexes 0 to 9999;
        ' cantCheque counts how many were filled.
        Dim codigoDebito(9999) As Long
        Dim numeroOrdenPago As Long
        Dim cantCheque As Long = 0
        cnn = ser.Abrir
        cmd = cnn.CreateCommand
        ' Everything below, the audit record included, runs inside this named transaction.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ComprobanteCompras")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            sql = ""
            '...........ASIENTOS..............
            sql = "UPDATE POLIZAS SET CODCOMPRA = NULL WHERE CODCOMPRA = " & cod_compra & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' FACTURAPAGAR rows are deleted only when the caller's detpaganza has rows.
            If detpaganza.Rows.Count > 0 Then
                sql = ""
                sql = "DELETE FROM FACTURAPAGAR WHERE CODCOMPRA = " & cod_compra & ""
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If

            sql = ""
            ' IVA detail, credit-note and card rows are removed outright, unlike cheques, whose
            ' debits are adjusted further down.
            sql = "DELETE FROM MAGICIVA WHERE CODCOMPRA = " & cod_compra & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "DELETE FROM COMPRASNOTACREDITO WHERE CODCOMPRA = " & cod_compra & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "DELETE FROM COMPRASTARJETAS WHERE CODCOMPRA = " & cod_compra & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            ' The debit codes are collected before COMPRASCHEQUESEMITIDOS is cleared, because
            ' these rows are where this purchase's cheque codes come from.
            sql = "SELECT CODDEBITO AS CODDEBITO FROM COMPRASCHEQUESEMITIDOS WHERE CODCOMPRA = " & cod_compra & ""
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()
            While dr.Read
                codigoDebito(cantCheque) = dr.Item("CODDEBITO")
                cantCheque = cantCheque + 1
            End While
            dr.Close()

            sql = ""
            sql = "DELETE FROM COMPRASCHEQUESEMITIDOS WHERE CODCOMPRA = " & cod_compra & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' Runs once per collected cheque; with none collected no debit is touched.
            If cantCheque >= 1 Then
                For filadebito As Long = 0 To cantCheque - 1
                    sql = ""
                    ' Takes back this purchase's share of each cheque. If the debit still holds
                    ' more than the amount linked to this purchase's order, the debit is reduced
                    ' and only the link is removed. Otherwise both the link and the debit go. For
                    ' example, a 500000 debit with a 200000 share becomes 300000, and with a
                    ' 500000 share it is deleted. The subqueries find the order through
                    ' COMPRAS.NROORDEN, its own or the one it joined, so this must run while the
                    ' COMPRAS row still exists.
                    sql = " DECLARE @DIFERENCIA NUMERIC(18,5) " & _
                    " IF ((SELECT IMPORTE FROM DEBITOS WHERE CODDEBITO = " & codigoDebito(filadebito) & ") - (SELECT IMPORTE FROM ORDENPAGOCHEQUE WHERE CODDEBITO = " & codigoDebito(filadebito) & " AND NROORDEN = (SELECT NROORDEN FROM COMPRAS WHERE CODCOMPRA = " & cod_compra & ")))  > 0 " & _
                    " BEGIN " & _
                    " SET @DIFERENCIA = (SELECT IMPORTE FROM DEBITOS WHERE CODDEBITO = " & codigoDebito(filadebito) & ") - (SELECT IMPORTE FROM ORDENPAGOCHEQUE WHERE CODDEBITO = " & codigoDebito(filadebito) & " AND NROORDEN = (SELECT NROORDEN FROM COMPRAS WHERE CODCOMPRA = " & cod_compra & ")) " & _
                    " UPDATE DEBITOS SET IMPORTE = @DIFERENCIA WHERE CODDEBITO = " & codigoDebito(filadebito) & "  DELETE FROM ORDENPAGOCHEQUE WHERE CODDEBITO =  " & codigoDebito(filadebito) & " AND NROORDEN = (SELECT NROORDEN FROM COMPRAS WHERE CODCOMPRA = " & cod_compra & ") " & _
                    " END " & _
                    " ELSE " & _
                    " BEGIN " & _
                    " DELETE FROM ORDENPAGOCHEQUE WHERE CODDEBITO =  " & codigoDebito(filadebito) & " AND NROORDEN = (SELECT NROORDEN FROM COMPRAS WHERE CODCOMPRA = " & cod_compra & ") " & _
                    " DELETE FROM DEBITOS WHERE CODDEBITO = " & codigoDebito(filadebito) & "  END "
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                Next
            End If

            sql = ""
            ' Cash outflows are found through COMPRASFORMAPAGO.CODEGRESO, so they are deleted
            ' before the payment lines that point at them; the NULL codes of other payment lines
            ' match nothing in the IN list.
            sql = "DELETE FROM CAJAEGRESOS WHERE CODEGRESO IN(SELECT CODEGRESO FROM COMPRASFORMAPAGO WHERE CODCOMPRA = " & cod_compra & ") "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM COMPRASFORMAPAGO WHERE CODCOMPRA = " & cod_compra & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' This is read before COMPRAS is deleted below, so the audit text can still name the
            ' order, its own or the one it joined.
            numeroOrdenPago = sentFuncion.Maximo("NROORDEN", "COMPRAS WHERE CODCOMPRA = " & cod_compra & " AND CODEMPRESA = " & codigo_empresa & "")
            sql = ""
            ' When sentFuncion.Maximo gives 1 for the ESTADO of the order created for this
            ' purchase, the order is kept and only detached; otherwise it is deleted. An order
            ' this purchase merely joined has another CODCOMPRA, so neither statement reaches it.
            If sentFuncion.Maximo("ESTADO", "ORDENPAGO WHERE CODCOMPRA = " & cod_compra & " ") = 1 Then
                sql = "UPDATE ORDENPAGO SET CODCOMPRA = NULL WHERE CODCOMPRA = " & cod_compra & " "
            Else
                sql = "DELETE FROM ORDENPAGO WHERE CODCOMPRA = " & cod_compra & ""
            End If
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' COMPRAS goes last because the steps above still read its NROORDEN.
            sql = "DELETE FROM COMPRAS WHERE CODCOMPRA = " & cod_compra & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The audit text names the order read before COMPRAS was deleted, with flags 0, 0, 1.
            auditoria.InsertarMovimiento("Factura a Pagar a Proveedores", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codigo_empresa), sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codigo_empresa) & " Proveedor= " & sentFuncion.Descripcion_Tabla("RTRIM(NOMBRE)+' '+RTRIM(APELLIDO)", "PROVEEDOR", "CODPROVEEDOR", codproveedor, codigo_empresa) & " Modalidad Pago = " & modalidadpago, numerocompra, sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codigo_empresa), cotizacion1, cotizacion2, fechacompra, fechacompra, "Orden Pago Nro. " & numeroOrdenPago, totalcompra, detpaganza.Rows.Count, 0, 0, 1, codusuario, codigo_empresa, cmd)

            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("ComprobanteCompras")
            Catch ex2 As SqlClient.SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
        Finally
            cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites an existing purchase in one transaction, returning True on commit and False
    ''' otherwise. COMPRAS and the order it created are updated in place, instalments and IVA rows
    ''' are replaced, and the payment records are either cleared when ModalidadPago is 1 or, when
    ''' modificaFormaPagos is 1, unwound and written again from the tables passed in; with neither,
    ''' the stored payment records stay as they are. numeroOrdenPago is the order that new cheque
    ''' links are attached to.
    ''' </summary>
    Public Function Modificar(ByVal codcentrocosto As Long, ByVal cod_compra As Long, ByVal codigo_moneda As Long, ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Integer, ByVal codigo_proveedor As Long, ByVal codigo_comprobante As Integer, ByVal numero_compra As String, ByVal fecha_compra As Date, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal total_exenta As String, ByVal total_gravada As String, ByVal total_iva As String, ByVal total_compra As String, ByVal total_descuento As String, ByVal numresponsable As String, ByVal detpaganza As DataTable, ByVal TipoGasto As Long, ByVal ModalidadPago As String, ByVal detalle_tabla_iva As DataTable, ByVal DescripcionTipoGasto As String, ByVal debe As String, ByVal haber As String, ByVal detFormaPago As DataTable, ByVal detTarjeta As DataTable, ByVal detCheque As DataTable, ByVal detNotaCredito As DataTable, ByVal modificaFormaPagos As Integer, ByVal numeroOrdenPago As String, ByVal FechaProceso As String, ByVal timbrado As String) As Boolean
        ' Up to 10000 linked debit codes, indexes 0 to 9999, as in eliminar.
        Dim codigoDebito(9999) As Long

        Dim cantCheque As Long = 0
        cnn = ser.Abrir
        Dim Cmd As SqlClient.SqlCommand
        Cmd = cnn.CreateCommand
        ' Same "0" to DBNull rule as insertar for the two account codes.
        If debe = "0" Then
            debe = "NULL"
        End If
        If haber = "0" Then
            haber = "NULL"
        End If
        Dim myTrans As SqlClient.SqlTransaction
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ComprobanteCompras")
        Cmd.Connection = cnn
        Cmd.Transaction = myTrans
        ' The stored order number is read through sentFuncion rather than Cmd, before the updates,
        ' and only goes into the audit text.
        Dim NumOrdenPago As Long = sentFuncion.Maximo("NROORDEN", "COMPRAS WHERE CODCOMPRA = " & cod_compra & " AND CODEMPRESA = " & codigo_empresa & "")
        Try
            sql = ""
            ' NROORDEN, NUMRESPONSABLE and ESTADO are not in the SET list, so the purchase keeps
            ' its order and the unwinding subqueries further down still resolve it.
            sql = "UPDATE COMPRAS SET CODMONEDA = " & codigo_moneda & ", CODUSUARIO = " & codigo_usuario & ", CODSUCURSAL = " & codigo_sucursal & ", " & _
            "CODPROVEEDOR = " & codigo_proveedor & ", CODCOMPROBANTE = " & codigo_comprobante & ", " & _
            "NUMCOMPRA = @NUMCOMPRA, FECHACOMPRA = @FECHACOMPRA, COTIZACION1 = @COTIZACION1, " & _
            "COTIZACION2 = @COTIZACION2, TOTALEXENTA = @TOTALEXENTA, TOTALGRAVADA = @TOTALGRAVADA, TOTALIVA = @TOTALIVA, TOTALCOMPRA = @TOTALCOMPRA,  MODALIDADPAGO = @MODALIDADPAGO, TOTALDESCUENTO = @TOTALDESCUENTO, CODCENTRO = " & codcentrocosto & ", FECGRA = GETDATE(), " & _
            "CODTIPOGASTODET = " & TipoGasto & ", CODPLANCUENTADEBE = @DEBE, CODPLANCUENTAHABER = @HABER, FECHAPROCESO = @FECHAPROCESO, NROTIMBRADO = @TIMBRADO WHERE CODCOMPRA = " & cod_compra & ""
            Cmd.Parameters.AddWithValue("@NUMCOMPRA", If(numero_compra, ""))
            Cmd.Parameters.AddWithValue("@FECHACOMPRA", fecha_compra)
            Cmd.Parameters.AddWithValue("@FECHAPROCESO", If(FechaProceso, ""))
            Cmd.Parameters.AddWithValue("@TIMBRADO", If(timbrado, ""))
            Cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
            Cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
            Cmd.Parameters.AddWithValue("@TOTALEXENTA", total_exenta)
            Cmd.Parameters.AddWithValue("@TOTALGRAVADA", total_gravada)
            Cmd.Parameters.AddWithValue("@TOTALIVA", total_iva)
            Cmd.Parameters.AddWithValue("@TOTALCOMPRA", total_compra)
            Cmd.Parameters.AddWithValue("@MODALIDADPAGO", ModalidadPago)
            Cmd.Parameters.AddWithValue("@TOTALDESCUENTO", total_descuento)
            Cmd.Parameters.AddWithValue("@DEBE", If(debe = "NULL", CObj(DBNull.Value), debe))
            Cmd.Parameters.AddWithValue("@HABER", If(haber = "NULL", CObj(DBNull.Value), haber))
            Cmd.CommandText = sql
            Cmd.ExecuteNonQuery()
            Cmd.Parameters.Clear()

            sql = ""
            ' Only an order whose CODCOMPRA is this purchase is updated; when the purchase joined
            ' another purchase's order, no row matches and that order keeps its own amount and
            ' date.
            sql = "UPDATE ORDENPAGO SET CODSUCURSAL = " & codigo_sucursal & ", CODPROVEEDOR = " & codigo_proveedor & ",  FECORDEN = @FECHACOMPRA, CODMONEDA = " & codigo_moneda & ", " & _
            "COTIZACION1 = @COTIZACION1, COTIZACION2 = @COTIZACION2,  IMPORTE = @TOTALCOMPRA, FECGRA = GETDATE(), Concepto = @CONCEPTO WHERE CODCOMPRA = " & cod_compra & ""
            Cmd.Parameters.AddWithValue("@CONCEPTO", If(DescripcionTipoGasto, ""))
            Cmd.Parameters.AddWithValue("@FECHACOMPRA", fecha_compra)
            Cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
            Cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
            Cmd.Parameters.AddWithValue("@TOTALCOMPRA", total_compra)
            Cmd.CommandText = sql
            Cmd.ExecuteNonQuery()
            Cmd.Parameters.Clear()

            sql = ""
            ' Instalments are deleted whatever the modality and written again only when
            ' ModalidadPago is 1, so a purchase saved with another modality ends up with none.
            sql = "DELETE FROM FACTURAPAGAR WHERE CODCOMPRA = " & cod_compra & ""
            Cmd.CommandText = sql
            Cmd.ExecuteNonQuery()
            ' Besides rewriting the instalments, this branch clears every payment record of the
            ' purchase, unwinding its cheques as eliminar does, and writes none of detFormaPago,
            ' detCheque, detTarjeta or detNotaCredito.
            If ModalidadPago = 1 Then
                For a As Integer = 0 To detpaganza.Rows.Count - 1
                    Dim importecuota As String = detpaganza.Rows(a).Item("importe")
                    importecuota = importecuota.Replace(".", "")
                    importecuota = importecuota.Replace(",", ".")
                    sql = ""
                    sql = "INSERT INTO FACTURAPAGAR(CODCOMPRA, NUMEROCUOTA, CODUSUARIO, CODEMPRESA, FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) " & _
                    "VALUES (" & cod_compra & ", @CUOTA, " & codigo_usuario & ", " & "" & codigo_empresa & ", @VENCIMIENTO, @IMPORTECUOTA, @IMPORTECUOTA, " & "GETDATE())"
                    Cmd.Parameters.AddWithValue("@CUOTA", detpaganza.Rows(a).Item("cuota"))
                    Cmd.Parameters.AddWithValue("@VENCIMIENTO", detpaganza.Rows(a).Item("vencimiento"))
                    Cmd.Parameters.AddWithValue("@IMPORTECUOTA", importecuota)
                    Cmd.CommandText = sql
                    Cmd.ExecuteNonQuery()
                    Cmd.Parameters.Clear()
                Next

                sql = ""
                sql = "DELETE FROM COMPRASNOTACREDITO WHERE CODCOMPRA = " & cod_compra & ""
                Cmd.CommandText = sql
                Cmd.ExecuteNonQuery()

                sql = ""
                sql = "DELETE FROM COMPRASTARJETAS WHERE CODCOMPRA = " & cod_compra & ""
                Cmd.CommandText = sql
                Cmd.ExecuteNonQuery()

                sql = ""
                ' Debit codes are collected before their link rows go, as in eliminar.
                sql = "SELECT CODDEBITO AS CODDEBITO FROM COMPRASCHEQUESEMITIDOS WHERE CODCOMPRA = " & cod_compra & ""
                Cmd.CommandText = sql
                dr = Cmd.ExecuteReader()
                While dr.Read
                    codigoDebito(cantCheque) = dr.Item("CODDEBITO")
                    cantCheque = cantCheque + 1
                End While
                dr.Close()

                sql = ""
                sql = "DELETE FROM COMPRASCHEQUESEMITIDOS WHERE CODCOMPRA = " & cod_compra & ""
                Cmd.CommandText = sql
                Cmd.ExecuteNonQuery()

                If cantCheque >= 1 Then
                    For filadebito As Long = 0 To cantCheque - 1
                        sql = ""
                        ' Takes back this purchase's share of each cheque exactly as eliminar
                        ' does; COMPRAS.NROORDEN was left alone by the update above, so the
                        ' subqueries still find the order.
                        sql = " DECLARE @DIFERENCIA NUMERIC(18,5) " & _
                        " IF ((SELECT IMPORTE FROM DEBITOS WHERE CODDEBITO = " & codigoDebito(filadebito) & ") - (SELECT IMPORTE FROM ORDENPAGOCHEQUE WHERE CODDEBITO = " & codigoDebito(filadebito) & " AND NROORDEN = (SELECT NROORDEN FROM COMPRAS WHERE CODCOMPRA = " & cod_compra & ")))  > 0 " & _
                        " BEGIN " & _
                        " SET @DIFERENCIA = (SELECT IMPORTE FROM DEBITOS WHERE CODDEBITO = " & codigoDebito(filadebito) & ") - (SELECT IMPORTE FROM ORDENPAGOCHEQUE WHERE CODDEBITO = " & codigoDebito(filadebito) & " AND NROORDEN = (SELECT NROORDEN FROM COMPRAS WHERE CODCOMPRA = " & cod_compra & ")) " & _
                        " UPDATE DEBITOS SET IMPORTE = @DIFERENCIA WHERE CODDEBITO = " & codigoDebito(filadebito) & "  DELETE FROM ORDENPAGOCHEQUE WHERE CODDEBITO =  " & codigoDebito(filadebito) & " AND NROORDEN = (SELECT NROORDEN FROM COMPRAS WHERE CODCOMPRA = " & cod_compra & ") " & _
                        " END " & _
                        " ELSE " & _
                        " BEGIN " & _
                        " DELETE FROM ORDENPAGOCHEQUE WHERE CODDEBITO =  " & codigoDebito(filadebito) & " AND NROORDEN = (SELECT NROORDEN FROM COMPRAS WHERE CODCOMPRA = " & cod_compra & ") " & _
                        " DELETE FROM DEBITOS WHERE CODDEBITO = " & codigoDebito(filadebito) & "  END "
                        Cmd.CommandText = sql
                        Cmd.ExecuteNonQuery()
                    Next
                End If

                ' Every cash outflow of the old payment lines goes, found before COMPRASFORMAPAGO is
                ' cleared, as in eliminar.
                sql = ""
                sql = "DELETE FROM CAJAEGRESOS WHERE CODEGRESO IN(SELECT CODEGRESO FROM COMPRASFORMAPAGO WHERE CODCOMPRA = @CODCOMPRA) "
                Cmd.Parameters.AddWithValue("@CODCOMPRA", cod_compra)
                Cmd.CommandText = sql
                Cmd.ExecuteNonQuery()
                Cmd.Parameters.Clear()

                sql = ""
                sql = "DELETE FROM COMPRASFORMAPAGO WHERE CODCOMPRA = " & cod_compra & ""
                Cmd.CommandText = sql
                Cmd.ExecuteNonQuery()
            Else
                ' With modificaFormaPagos 1 the payment records are rebuilt: the same unwinding
                ' and clearing as the branch above, then the same writes as insertar from the
                ' tables passed in, keyed by cod_compra instead of a new code.
                If modificaFormaPagos = 1 Then
                    sql = ""
                    sql = "SELECT CODDEBITO AS CODDEBITO FROM COMPRASCHEQUESEMITIDOS WHERE CODCOMPRA = " & cod_compra & ""
                    Cmd.CommandText = sql
                    dr = Cmd.ExecuteReader()
                    While dr.Read
                        codigoDebito(cantCheque) = dr.Item("CODDEBITO")
                        cantCheque = cantCheque + 1
                    End While
                    dr.Close()

                    sql = ""
                    sql = "DELETE FROM COMPRASCHEQUESEMITIDOS WHERE CODCOMPRA = " & cod_compra & ""
                    Cmd.CommandText = sql
                    Cmd.ExecuteNonQuery()

                    If cantCheque >= 1 Then
                        For filadebito As Long = 0 To cantCheque - 1
                            sql = ""
                            ' Same cheque unwinding as eliminar, run before any new cheque is
                            ' attached, so a shared debit first drops the old share and later
                            ' receives the new one.
                            sql = " DECLARE @DIFERENCIA NUMERIC(18,5) " & _
                            " IF ((SELECT IMPORTE FROM DEBITOS WHERE CODDEBITO = " & codigoDebito(filadebito) & ") - (SELECT IMPORTE FROM ORDENPAGOCHEQUE WHERE CODDEBITO = " & codigoDebito(filadebito) & " AND NROORDEN = (SELECT NROORDEN FROM COMPRAS WHERE CODCOMPRA = " & cod_compra & ")))  > 0 " & _
                            " BEGIN " & _
                            " SET @DIFERENCIA = (SELECT IMPORTE FROM DEBITOS WHERE CODDEBITO = " & codigoDebito(filadebito) & ") - (SELECT IMPORTE FROM ORDENPAGOCHEQUE WHERE CODDEBITO = " & codigoDebito(filadebito) & " AND NROORDEN = (SELECT NROORDEN FROM COMPRAS WHERE CODCOMPRA = " & cod_compra & ")) " & _
                            " UPDATE DEBITOS SET IMPORTE = @DIFERENCIA WHERE CODDEBITO = " & codigoDebito(filadebito) & "  DELETE FROM ORDENPAGOCHEQUE WHERE CODDEBITO =  " & codigoDebito(filadebito) & " AND NROORDEN = (SELECT NROORDEN FROM COMPRAS WHERE CODCOMPRA = " & cod_compra & ") " & _
                            " END " & _
                            " ELSE " & _
                            " BEGIN " & _
                            " DELETE FROM ORDENPAGOCHEQUE WHERE CODDEBITO =  " & codigoDebito(filadebito) & " AND NROORDEN = (SELECT NROORDEN FROM COMPRAS WHERE CODCOMPRA = " & cod_compra & ") " & _
                            " DELETE FROM DEBITOS WHERE CODDEBITO = " & codigoDebito(filadebito) & "  END "
                            Cmd.CommandText = sql
                            Cmd.ExecuteNonQuery()
                        Next
                    End If

                    sql = ""
                    sql = "DELETE FROM COMPRASNOTACREDITO WHERE CODCOMPRA = " & cod_compra & ""
                    Cmd.CommandText = sql
                    Cmd.ExecuteNonQuery()

                    sql = ""
                    sql = "DELETE FROM COMPRASTARJETAS WHERE CODCOMPRA = " & cod_compra & ""
                    Cmd.CommandText = sql
                    Cmd.ExecuteNonQuery()

                    ' Every cash outflow of the old payment lines goes, found before COMPRASFORMAPAGO is
                    ' cleared, as in eliminar.
                    sql = ""
                    sql = "DELETE FROM CAJAEGRESOS WHERE CODEGRESO IN(SELECT CODEGRESO FROM COMPRASFORMAPAGO WHERE CODCOMPRA = @CODCOMPRA) "
                    Cmd.Parameters.AddWithValue("@CODCOMPRA", cod_compra)
                    Cmd.CommandText = sql
                    Cmd.ExecuteNonQuery()
                    Cmd.Parameters.Clear()

                    sql = ""
                    sql = "DELETE FROM COMPRASFORMAPAGO WHERE CODCOMPRA = " & cod_compra & ""
                    Cmd.CommandText = sql
                    Cmd.ExecuteNonQuery()

                    'insertar nuevamente las formas de pagos
                    Dim CodFormaCobro As Long = sentFuncion.Validar_Tabla("CODFORCOBRO", "TIPOFORMACOBRO", "NUMFORCOBRO", "EFE", codigo_empresa)
                    'efectivo
                    sql = ""
                    ' Same payment-line and cash-outflow writes as insertar; the new CAJAEGRESOS
                    ' rows get fresh codes, since the old ones were deleted just above.
                    For i As Integer = 0 To detFormaPago.Rows.Count - 1
                        Dim cotiz1 As String = detFormaPago.Rows(i).Item("cotizacion1")
                        Dim cotiz2 As String = detFormaPago.Rows(i).Item("cotizacion2")
                        Dim mont As String = detFormaPago.Rows(i).Item("importe")
                        cotiz1 = cotiz1.Replace(".", "") : cotiz1 = cotiz1.Replace(",", ".")
                        cotiz2 = cotiz2.Replace(".", "") : cotiz2 = cotiz2.Replace(",", ".")
                        mont = mont.Replace(".", "") : mont = mont.Replace(",", ".")

                        Dim CodigoEgreso As String
                        If detFormaPago.Rows(i).Item("NUMTIPOPAGO") = "EFE" Then
                            Dim dscGasto As String = "PAGO DE FACTURA Nº: " + numero_compra
                            sql = ""
                            sql = "DECLARE @NUMERO AS NUMERIC(18) " & _
                            " SET @NUMERO = (SELECT ISNULL(MAX(CODEGRESO), 0) + 1 FROM CAJAEGRESOS ) " & _
                            "INSERT INTO CAJAEGRESOS(CODEGRESO, CODTIPOEGRESO, NUMCAJA, IMPORTE, CODMONEDA, COTIZACION1, COTIZACION2, " & _
                            " FECHAMOVIMIENTO, OBSERVACION, CODFORCOBRO, FECGRA, CODUSUARIO, CODEMPRESA) VALUES(@NUMERO, @CODCONCEPTO, @NUMCAJA, @IMPORTE, " & " @CODMONEDA, @COTIZ1, @COTIZ2, @FECHAMOV, " & " @OBSERVACION, " & CodFormaCobro & ", GETDATE(), " & codigo_usuario & ", " & codigo_empresa & "  ) " & "SELECT @NUMERO AS NUMERO "
                            Cmd.Parameters.AddWithValue("@CODCONCEPTO", detFormaPago.Rows(i).Item("CODCONCEPTO"))
                            Cmd.Parameters.AddWithValue("@NUMCAJA", detFormaPago.Rows(i).Item("NUMCAJA"))
                            Cmd.Parameters.AddWithValue("@IMPORTE", mont)
                            Cmd.Parameters.AddWithValue("@CODMONEDA", detFormaPago.Rows(i).Item("CODMONEDA"))
                            Cmd.Parameters.AddWithValue("@COTIZ1", cotiz1)
                            Cmd.Parameters.AddWithValue("@COTIZ2", cotiz2)
                            Cmd.Parameters.AddWithValue("@FECHAMOV", If(FechaProceso, ""))
                            Cmd.Parameters.AddWithValue("@OBSERVACION", dscGasto)
                            Cmd.CommandText = sql
                            dr = Cmd.ExecuteReader
                            Try
                                dr.Read()
                                CodigoEgreso = dr.Item("NUMERO")
                            Catch ex As Exception
                                MsgBox(ex.ToString)
                            Finally
                                dr.Close()
                            End Try
                            Cmd.Parameters.Clear()
                        Else
                            CodigoEgreso = "NULL"
                        End If
                        sql = ""
                        sql = "INSERT INTO COMPRASFORMAPAGO(CODPAGO, CODCOMPRA, CODTIPOPAGO, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, CODEGRESO) " & _
                        "VALUES(@LIN, " & cod_compra & ", @CODTIPOPAGO, @CODMONEDA, @COTIZ1, @COTIZ2, @IMPORTE, " & CodigoEgreso & " ) "
                        Cmd.Parameters.AddWithValue("@LIN", detFormaPago.Rows(i).Item("LIN"))
                        Cmd.Parameters.AddWithValue("@CODTIPOPAGO", detFormaPago.Rows(i).Item("CODTIPOPAGO"))
                        Cmd.Parameters.AddWithValue("@CODMONEDA", detFormaPago.Rows(i).Item("CODMONEDA"))
                        Cmd.Parameters.AddWithValue("@COTIZ1", cotiz1)
                        Cmd.Parameters.AddWithValue("@COTIZ2", cotiz2)
                        Cmd.Parameters.AddWithValue("@IMPORTE", mont)
                        Cmd.CommandText = sql
                        Cmd.ExecuteNonQuery()
                        Cmd.Parameters.Clear()
                    Next

                    'cheques
                    sql = ""
                    Dim LineaPago As Integer
                    Dim cotizPago1, cotizPago2, Monto As String
                    Dim FechaCheque As Date
                    Dim codDebitoCheque As Long
                    Dim Debitado As Integer
                    Dim confImprimeCheque As Integer
                    Dim codDebitoEmitido As Long
                    ' Cheques are written as in insertar, except that the row's CodDebito is first
                    ' checked against DEBITOS.
                    For i As Integer = 0 To detCheque.Rows.Count - 1
                        LineaPago = detCheque.Rows(i).Item("linea")
                        row = detFormaPago.Rows.Find(LineaPago)
                        cotizPago1 = row.Item("cotizacion1")
                        cotizPago2 = row.Item("cotizacion2")
                        Monto = row.Item("importe")
                        cotizPago1 = cotizPago1.Replace(".", "") : cotizPago1 = cotizPago1.Replace(",", ".")
                        cotizPago2 = cotizPago2.Replace(".", "") : cotizPago2 = cotizPago2.Replace(",", ".")
                        Monto = Monto.Replace(".", "") : Monto = Monto.Replace(",", ".")
                        FechaCheque = detCheque.Rows(i).Item("VENCIMIENTO")
                        codDebitoCheque = detCheque.Rows(i).Item("CodDebito")

                        If FechaCheque > fecha_compra Then
                            Debitado = 1
                        Else
                            Debitado = 0
                        End If
                        confImprimeCheque = sentFuncion.Descripcion_Tabla("IMPRIMECHEQUE", "TIPODEBITO", "CODTIPODEBITO", detCheque.Rows(i).Item("CODTIPODEBITO"), codigo_empresa)
                        ' The check runs after the unwinding above, so it sees DEBITOS as that
                        ' step left it; a result of 0 takes the new-cheque path, where the number
                        ' loop starts from the row's NUMERO and takes the first free number from
                        ' there.
                        codDebitoCheque = sentFuncion.Validar_Tabla("CODDEBITO", "DEBITOS", "CODDEBITO", codDebitoCheque, codigo_empresa)
                        If codDebitoCheque = 0 Then ' SI EL DEBITO SEA UN CHEQUE NUEVO
                            sql = " DECLARE @CODIGODEBITO AS NUMERIC(25), @CONDICION INTEGER, @NUMEROCOMPROBANTE INTEGER, @NUMORDEN INTEGER, @EXISTE NUMERIC(18) " & _
                            "SET @CODIGODEBITO = (SELECT ISNULL(MAX(CODDEBITO), 0) + 1 FROM DEBITOS) " & _
                            "SET @CONDICION = 10 " & _
                            "SET @NUMORDEN = @NUMEROCHEQUE " & _
                            "WHILE @CONDICION = 10 " & _
                            "	BEGIN " & _
                            "		SELECT @EXISTE=ISNULL(MAX(CODDEBITO),0) FROM DEBITOS " & _
                            "       WHERE NUMBOLETA = @NUMORDEN " & _
                            "       AND CODTIPOCHEQUE = @CODTIPOCHEQUE  AND NUMCUENTA = @CUENTA " & _
                            "       AND CODBANCO = @CODBANCO  AND CODEMPRESA = " & codigo_empresa & " " & _
                            "		IF @EXISTE = 0 " & _
                            "			BEGIN " & _
                            "				SET @NUMEROCOMPROBANTE = @NUMORDEN " & _
                            "				SET @CONDICION=20 " & _
                            "			END " & _
                            "		ELSE " & _
                            "			BEGIN " & _
                            "				SET @NUMORDEN=@NUMORDEN + 1 " & _
                            "			END " & _
                            "		END " & _
                            "INSERT INTO DEBITOS (CODDEBITO, NUMCUENTA, CODBANCO, CODTIPODEBITO, NUMBOLETA, FECHA, IMPORTE, NUMCEDULA, NOMBRE, APELLIDO, AUTORIZADO, CIAUTORIZADO, " & _
                            " NOMBREBENE, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, FECGRA, CODTIPOCHEQUE, FECHAVENCIMIENTO, DEBITADO, ANULADO) " & _
                            " VALUES ( @CODIGODEBITO, @CUENTA, @CODBANCO , @CODTIPODEBITO , @NUMEROCOMPROBANTE, @FECHACOMPRA, @IMPORTE, '', " & "'', '', '', '', @BENEFICIARIO, " & " @COTIZ1, @COTIZ2, " & codigo_usuario & ", " & codigo_empresa & ", GETDATE (), @CODTIPOCHEQUE,  " & " @VENCIMIENTO, " & Debitado & ", 0)"
                            If confImprimeCheque = 1 Then
                                sql = sql & "UPDATE CHEQUERA SET ULTIMONUMERO =  @NUMEROCOMPROBANTE " & _
                                "WHERE CODTIPOCHEQUE = @CODTIPOCHEQUE AND CODEMPRESA = " & codigo_empresa & " " & _
                                "AND NUMCUENTA = @CUENTA AND CODBANCO = @CODBANCO"
                            End If
                            sql = sql & " SELECT @CODIGODEBITO AS CODIGODEBITO "
                            Cmd.Parameters.AddWithValue("@CUENTA", detCheque.Rows(i).Item("CUENTA").ToString)
                            Cmd.Parameters.AddWithValue("@BENEFICIARIO", detCheque.Rows(i).Item("BENEFICIARIO").ToString)
                            Cmd.Parameters.AddWithValue("@NUMEROCHEQUE", detCheque.Rows(i).Item("NUMERO"))
                            Cmd.Parameters.AddWithValue("@CODTIPOCHEQUE", detCheque.Rows(i).Item("CODTIPOCHEQUE"))
                            Cmd.Parameters.AddWithValue("@CODBANCO", detCheque.Rows(i).Item("CODBANCO"))
                            Cmd.Parameters.AddWithValue("@CODTIPODEBITO", detCheque.Rows(i).Item("CODTIPODEBITO"))
                            Cmd.Parameters.AddWithValue("@IMPORTE", Monto)
                            Cmd.Parameters.AddWithValue("@COTIZ1", cotizPago1)
                            Cmd.Parameters.AddWithValue("@COTIZ2", cotizPago2)
                            Cmd.Parameters.AddWithValue("@VENCIMIENTO", detCheque.Rows(i).Item("VENCIMIENTO"))
                            Cmd.Parameters.AddWithValue("@FECHACOMPRA", fecha_compra)
                            Cmd.CommandText = sql
                            dr = Cmd.ExecuteReader
                            While dr.Read()
                                codDebitoEmitido = dr.Item("CODIGODEBITO")
                            End While
                            dr.Close()
                            Cmd.Parameters.Clear()
                        Else
                            ' A debit that survived the unwinding gets this purchase's new amount
                            ' added, so a shared cheque ends holding the other purchases' shares
                            ' plus this one's current amount.
                            Me.sql = " UPDATE DEBITOS SET IMPORTE = IMPORTE + @IMPORTE WHERE CODDEBITO = " & codDebitoCheque & "  "
                            codDebitoEmitido = codDebitoCheque
                            Cmd.Parameters.AddWithValue("@IMPORTE", Monto)
                            Cmd.CommandText = sql
                            Cmd.ExecuteNonQuery()
                            Cmd.Parameters.Clear()
                        End If

                        sql = ""
                        sql = "DECLARE @CODAFECTADA NUMERIC(18) " & _
                        "SET @CODAFECTADA = (SELECT ISNULL(MAX(CODAFECTADA),0) + 1 FROM ORDENPAGOCHEQUE) " & _
                        "INSERT INTO ORDENPAGOCHEQUE(CODAFECTADA, CODDEBITO, NROORDEN, CODEMPRESA, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, IMPORTEPAGO) " & _
                        "VALUES (@CODAFECTADA, " & codDebitoEmitido & ", @NROORDEN, " & codigo_empresa & ", @CODMONEDA, @COTIZ1, @COTIZ2, @IMPORTE, @IMPORTE)"
                        ' Links are attached to numeroOrdenPago as the caller passes it, not to
                        ' the NumOrdenPago read at the start; the string is bound as it comes.
                        Cmd.Parameters.AddWithValue("@NROORDEN", numeroOrdenPago)
                        Cmd.Parameters.AddWithValue("@CODMONEDA", row.Item("CODMONEDA"))
                        Cmd.Parameters.AddWithValue("@COTIZ1", cotizPago1)
                        Cmd.Parameters.AddWithValue("@COTIZ2", cotizPago2)
                        Cmd.Parameters.AddWithValue("@IMPORTE", Monto)
                        Cmd.CommandText = sql
                        Cmd.ExecuteNonQuery()
                        Cmd.Parameters.Clear()

                        sql = ""
                        sql = "INSERT INTO COMPRASCHEQUESEMITIDOS(CODPAGO, CODCOMPRA, CODDEBITO, CODMONEDA, IMPORTE, COTIZACION1, COTIZACION2) " & _
                        "VALUES(" & LineaPago & ", " & cod_compra & ", " & codDebitoEmitido & ", @CODMONEDA, @IMPORTE, @COTIZ1, @COTIZ2) "
                        Cmd.Parameters.AddWithValue("@CODMONEDA", row.Item("CODMONEDA"))
                        Cmd.Parameters.AddWithValue("@IMPORTE", Monto)
                        Cmd.Parameters.AddWithValue("@COTIZ1", cotizPago1)
                        Cmd.Parameters.AddWithValue("@COTIZ2", cotizPago2)
                        Cmd.CommandText = sql
                        Cmd.ExecuteNonQuery()
                        Cmd.Parameters.Clear()
                    Next

                    'tarjetas
                    sql = ""
                    ' Card rows, and the credit-note rows after them, are written as in insertar
                    ' under cod_compra.
                    For i As Integer = 0 To detTarjeta.Rows.Count - 1
                        LineaPago = detTarjeta.Rows(i).Item("linea")
                        row = detFormaPago.Rows.Find(LineaPago)
                        cotizPago1 = row.Item("cotizacion1")
                        cotizPago2 = row.Item("cotizacion2")
                        Monto = row.Item("importe")
                        cotizPago1 = cotizPago1.Replace(".", "") : cotizPago1 = cotizPago1.Replace(",", ".")
                        cotizPago2 = cotizPago2.Replace(".", "") : cotizPago2 = cotizPago2.Replace(",", ".")
                        Monto = Monto.Replace(".", "") : Monto = Monto.Replace(",", ".")
                        sql = " "
                        sql = "INSERT COMPRASTARJETAS(CODPAGO, CODCOMPRA, CODTARJETA, NUMTARJETA, IMPORTE, " & _
                        "CODMONEDA, COTIZACION1, COTIZACION2) VALUES(" & LineaPago & ", " & cod_compra & ", @CODTARJETA, @NUMTARJETA, @IMPORTE, " & _
                        "@CODMONEDA, @COTIZ1, @COTIZ2) "
                        Cmd.Parameters.AddWithValue("@CODTARJETA", detTarjeta.Rows(i).Item("CODTARJETA"))
                        Cmd.Parameters.AddWithValue("@NUMTARJETA", detTarjeta.Rows(i).Item("NUMERO"))
                        Cmd.Parameters.AddWithValue("@IMPORTE", Monto)
                        Cmd.Parameters.AddWithValue("@CODMONEDA", row.Item("CODMONEDA"))
                        Cmd.Parameters.AddWithValue("@COTIZ1", cotizPago1)
                        Cmd.Parameters.AddWithValue("@COTIZ2", cotizPago2)
                        Cmd.CommandText = sql
                        Cmd.ExecuteNonQuery()
                        Cmd.Parameters.Clear()
                    Next

                    Dim codigoNotaCredito As Long = sentFuncion.Validar_Tabla("CODCOMPROBANTE", "TIPOCOMPROBANTE", "PAGOS = 1 AND NCREDITO", 1, codigo_empresa)
                    sql = ""
                    'notascredito
                    For i As Integer = 0 To detNotaCredito.Rows.Count - 1
                        LineaPago = detNotaCredito.Rows(i).Item("linea")
                        row = detFormaPago.Rows.Find(LineaPago)
                        cotizPago1 = row.Item("cotizacion1")
                        cotizPago2 = row.Item("cotizacion2")
                        Monto = row.Item("importe")
                        cotizPago1 = cotizPago1.Replace(".", "") : cotizPago1 = cotizPago1.Replace(",", ".")
                        cotizPago2 = cotizPago2.Replace(".", "") : cotizPago2 = cotizPago2.Replace(",", ".")
                        Monto = Monto.Replace(".", "") : Monto = Monto.Replace(",", ".")
                        sql = ""
                        sql = "INSERT COMPRASNOTACREDITO(CODPAGO, CODCOMPRA, CODCOMPROBANTE, NUMNOTACREDITO, IMPORTE, CODMONEDA, COTIZACION1, COTIZACION2) " & _
                        "VALUES(" & LineaPago & ", " & cod_compra & ", " & codigoNotaCredito & ", @NUMNOTACREDITO, @IMPORTE, @CODMONEDA, @COTIZ1, @COTIZ2) "
                        Cmd.Parameters.AddWithValue("@NUMNOTACREDITO", detNotaCredito.Rows(i).Item("NUMERO"))
                        Cmd.Parameters.AddWithValue("@IMPORTE", Monto)
                        Cmd.Parameters.AddWithValue("@CODMONEDA", row.Item("CODMONEDA"))
                        Cmd.Parameters.AddWithValue("@COTIZ1", cotizPago1)
                        Cmd.Parameters.AddWithValue("@COTIZ2", cotizPago2)
                        Cmd.CommandText = sql
                        Cmd.ExecuteNonQuery()
                        Cmd.Parameters.Clear()
                    Next
                End If
            End If

            sql = ""
            ' The IVA detail is replaced in every case: deleted here and written again from
            ' detalle_tabla_iva on the same transaction.
            sql = "DELETE FROM MAGICIVA WHERE CODCOMPRA = " & cod_compra & ""
            Cmd.CommandText = sql
            Cmd.ExecuteNonQuery()

            ' A False from InsertardetalleMIVA rolls back the whole modification; otherwise the
            ' audit record, with flags 0, 1, 0 and the order number read at the start, is written
            ' before the commit.
            If Me.InsertardetalleMIVA(detalle_tabla_iva, myTrans, cnn, Cmd, Codigo_Compras:=cod_compra) Then
                auditoria.InsertarMovimiento("Factura a Pagar a Proveedores", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codigo_empresa), sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigo_comprobante, codigo_empresa) & " Proveedor= " & sentFuncion.Descripcion_Tabla("RTRIM(NOMBRE)+' '+RTRIM(APELLIDO)", "PROVEEDOR", "CODPROVEEDOR", codigo_proveedor, codigo_empresa) & " Modalidad Pago = " & ModalidadPago, numero_compra, sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codigo_moneda, codigo_empresa), cotizacion1, cotizacion2, fecha_compra, fecha_compra, "Orden Pago Nro. " & NumOrdenPago, total_compra, detpaganza.Rows.Count, 0, 1, 0, codigo_usuario, codigo_empresa, Cmd)
                myTrans.Commit()
            Else
                myTrans.Rollback("ComprobanteCompras")
                Return False
            End If
            Return True
        Catch ex As Exception
            ' Unlike insertar, only ex.Message is shown; each path out of the handler returns
            ' False, and the Finally closes the connection.
            MsgBox(ex.Message)
            Try
                myTrans.Rollback("ComprobanteCompras")
            Catch ex2 As SqlClient.SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            cnn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Returns a new DataSet with the CODCOMPRA of the company's purchases whose ESTADO is 5, in
    ''' one table; the adapter and DataSet fields are replaced on each call.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Long) As DataSet
        cnn = ser.Abrir
        sql = ""
        sql = "select codcompra from compras where codempresa = " & codigo_empresa & " and estado = 5"
        da = New SqlClient.SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        Return ds
    End Function

    ''' <summary>
    ''' Loads one purchase by code with the descriptions a form shows. The comma-listed tables act
    ''' as inner joins, so a purchase missing its provider, currency, branch, comprobante type or
    ''' responsible row comes back with an empty table. Optional parts such as cost centre, expense
    ''' type, order, debe and haber accounts, process date and timbrado go through ISNULL subqueries
    ''' and fall back to 0 or ''. Dates come back as text in style 103, day/month/year.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, ByVal codigo_empresa As Long) As DataSet
        cnn = ser.Abrir
        Try
            sql = ""
            ' NUMORDENPAGO and IMPORTEORDENPAGO come from the order whose CODCOMPRA is this
            ' purchase, so for a purchase that joined another purchase's order they read '' and 0
            ' even though COMPRAS.NROORDEN is set.
            Me.sql = "SELECT C.CODCOMPRA, C.CODPROVEEDOR, C.CODMONEDA, C.CODCOMPROBANTE, C.CODSUCURSAL, " & _
                     "CONVERT(VARCHAR(10), C.FECHACOMPRA,103) AS FECHACOMPRA, C.TOTALEXENTA, C.TOTALGRAVADA, C.TOTALIVA, C.TOTALDESCUENTO, C.TOTALCOMPRA, C.COTIZACION1, " & _
                     "C.COTIZACION2, C.NUMCOMPRA,ISNULL(C.CODCENTRO,0) AS CODCENTRO, " & _
                     "ISNULL((SELECT  RTRIM(CC.NUMCENTRO) AS NUMCENTRO FROM CENTROCOSTO CC WHERE CC.CODCENTRO=C.CODCENTRO AND CC.CODEMPRESA= " & codigo_empresa & "),'') AS NUMCENTRO, " & _
                     "ISNULL((SELECT RTRIM(CC.DESCENTRO) AS DESCENTRO FROM CENTROCOSTO CC WHERE CC.CODCENTRO=C.CODCENTRO AND CC.CODEMPRESA= " & codigo_empresa & "), '') AS DESCENTRO, " & _
                     " CONVERT(VARCHAR(10),C.FECGRA,103) AS FECGRA, ISNULL(C.ESTADO,0) AS ESTADO, RTRIM(R.NUMRESPONSABLE) AS NUMRESPONSABLE, " & _
                     "RTRIM(R.DESRESPONSABLE) AS DESRESPONSABLE, ISNULL(C.CODTIPOGASTODET,0) AS CODTIPOGASTODET, " & _
                     "RTRIM(P.NUMPROVEEDOR) AS NUMPROVEEDOR, (RTRIM(P.APELLIDO)+', ' + RTRIM(P.NOMBRE)) AS NOMBREPROVEEDOR, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                     "RTRIM(M.DESMONEDA) AS DESMONEDA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & _
                     "ISNULL(RTRIM(CAST((SELECT RTRIM(TG.NUMTIPOGASTODET) AS NUMTIPOGASTODET FROM TIPOGASTODET TG WHERE " & _
                     "C.CODTIPOGASTODET = TG.CODTIPOGASTODET AND TG.CODEMPRESA = " & codigo_empresa & ") AS VARCHAR(40))),'') AS NUMTIPOGASTODET,  " & _
                     "ISNULL(RTRIM(CAST((SELECT RTRIM(TG.DESTIPOGASTODET) AS DESTIPOGASTODET FROM TIPOGASTODET TG WHERE " & _
                     "C.CODTIPOGASTODET = TG.CODTIPOGASTODET AND TG.CODEMPRESA = " & codigo_empresa & ") AS VARCHAR(40))),'') AS DESTIPOGASTODET,  " & _
                     "ISNULL(RTRIM(CAST((SELECT RTRIM(OP.NROORDEN) AS NUMEROORDEN FROM ORDENPAGO OP WHERE C.CODCOMPRA = OP.CODCOMPRA AND " & _
                     "OP.CODEMPRESA = " & codigo_empresa & ") AS VARCHAR(40))),'') AS NUMORDENPAGO, " & _
                     " ISNULL((SELECT OP.IMPORTE FROM ORDENPAGO OP WHERE C.CODCOMPRA = OP.CODCOMPRA AND OP.CODEMPRESA = " & codigo_empresa & "),0) AS IMPORTEORDENPAGO, " & _
                     " RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, ISNULL(C.MODALIDADPAGO,0) AS MODALIDADPAGO, " & _
                     " RTRIM(TC.DESCOMPROBANTE)AS DESCOMPROBANTE, ISNULL((SELECT PL.CODPLANCUENTA FROM PLANCUENTAS PL WHERE PL.CODPLANCUENTA = C.CODPLANCUENTADEBE), 0) AS CODDEBE, ISNULL((SELECT RTRIM(PL.NUMPLANCUENTA) FROM PLANCUENTAS PL WHERE PL.CODPLANCUENTA = C.CODPLANCUENTADEBE), '') AS NUMDEBE, ISNULL((SELECT RTRIM(PL.DESPLANCUENTA) FROM PLANCUENTAS PL WHERE PL.CODPLANCUENTA = C.CODPLANCUENTADEBE), '') AS DESDEBE, ISNULL((SELECT PL.CODPLANCUENTA FROM PLANCUENTAS PL WHERE PL.CODPLANCUENTA = C.CODPLANCUENTAHABER), 0) AS CODHABER, ISNULL((SELECT RTRIM(PL.NUMPLANCUENTA) FROM PLANCUENTAS PL WHERE PL.CODPLANCUENTA = C.CODPLANCUENTAHABER), '') AS NUMHABER, ISNULL((SELECT RTRIM(PL.DESPLANCUENTA) FROM PLANCUENTAS PL WHERE PL.CODPLANCUENTA = C.CODPLANCUENTAHABER), '') AS DESHABER, ISNULL(CONVERT(VARCHAR(10), C.FECHAPROCESO, 103),'') AS FECHAPROCESO , ISNULL(RTRIM(C.NROTIMBRADO),'') AS TIMBRADO " & _
            "FROM COMPRAS C, PROVEEDOR P, MONEDA M, SUCURSAL S, TIPOCOMPROBANTE TC, RESPONSABLE R WHERE C.CODCOMPRA = " & codigo_de_busqueda & " AND C.CODEMPRESA = " & codigo_empresa & " AND C.CODPROVEEDOR = P.CODPROVEEDOR AND C.CODMONEDA = M.CODMONEDA AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE AND C.NUMRESPONSABLE = R.NUMRESPONSABLE AND C.RES_CODEMPRESA = R.CODEMPRESA AND C.CODSUCURSAL = S.CODSUCURSAL"
            da = New SqlClient.SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            cnn.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns an open reader over the purchase's instalments, named cuota, importe and vencimiento
    ''' as insertar and Modificar read them from detpaganza; vencimiento is text in day/month/year
    ''' form. The Finally block is empty and nothing here closes the connection, which stays open
    ''' for the reader.
    ''' </summary>
    Public Function drfaccob(ByVal codigo_compra As Long) As SqlClient.SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "select f.codcompra, f.numerocuota as cuota, f.importecuota as importe, CONVERT(VARCHAR(10), f.fechavcto,103) as vencimiento from facturapagar f where f.codcompra = " & codigo_compra & " "
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            Return dr
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns True when the summed SALDOCUOTA of the purchase's instalments equals factotal. The
    ''' aggregate yields exactly one row, 0 when there are no instalments, so a purchase without
    ''' instalments matches only a total of 0. Balances of 300000 and 200000 against a total of
    ''' 500000 give True; if one balance were 100000 lower they would give False. An exception shows
    ''' its text and returns False.
    ''' </summary>
    Public Function ComparaSaldo(ByVal CodCompra As Long, ByVal factotal As Decimal, ByVal codempresa As Long) As Boolean
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT ISNULL(SUM(SALDOCUOTA), 0) AS SALDO FROM FACTURAPAGAR WHERE CODEMPRESA = " & codempresa & " AND CODCOMPRA = " & CodCompra & ""
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            While (dr.Read())
                Dim SumSaldo As Decimal = dr.Item("SALDO")
                If SumSaldo = factotal Then
                    Return True
                Else
                    Return False
                End If
            End While
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            dr.Close()
            cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the company's currency with PRIORIDAD 1 uses decimals: True when its
    ''' DECIMALES is non-zero. When no such currency exists, Read returns False, reading the column
    ''' throws, the message is shown and the function ends with Visual Basic's default False.
    ''' </summary>
    Public Function DecimalPredeterminada(ByVal Codigo_Empresa As Long) As Boolean
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DECIMALES AS DECIMALES FROM MONEDA WHERE PRIORIDAD = 1 AND CODEMPRESA = " & Codigo_Empresa & ""
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            dr.Read()
            If dr.Item("DECIMALES") = 0 Then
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

    ''' <summary>
    ''' Writes one MAGICIVA row per row of detalleMIVA, converting Importe and Impuesto from
    ''' "1.234,56" form, through the command it is handed, so the rows join the caller's
    ''' transaction. The key column is chosen by which optional code is non-empty; the checks run in
    ''' order, so Codigo_Compras wins when several are given. With none given the command text is
    ''' empty, execution throws and False comes back. Any exception shows its message and returns
    ''' False; an empty table returns True.
    ''' </summary>
    Private Function InsertardetalleMIVA(ByVal detalleMIVA As DataTable, ByVal myTrans As SqlClient.SqlTransaction, ByVal cnn As SqlClient.SqlConnection, ByVal cmd As SqlClient.SqlCommand, Optional ByVal Codigo_ConCompras As String = "", Optional ByVal Codigo_ConVentas As String = "", Optional ByVal Codigo_Compras As String = "") As Boolean
        Try
            Dim i As Integer
            For i = 0 To detalleMIVA.Rows.Count - 1
                Dim importe As String = detalleMIVA.Rows(i).Item("Importe")
                importe = importe.Replace(".", "") : importe = importe.Replace(",", ".")
                Dim impuesto As String = detalleMIVA.Rows(i).Item("Impuesto")
                impuesto = impuesto.Replace(".", "") : impuesto = impuesto.Replace(",", ".")

                sql = ""
                Dim codigo As String = ""
                If Codigo_ConCompras <> "" Then
                    sql = "INSERT INTO MAGICIVA (codiva, importe, impuesto, codconcompra)" & _
                    " VALUES (  @CODIVA, @IMPORTE, @IMPUESTO, @CODIGO)"
                    codigo = Codigo_ConCompras
                End If

                If Codigo_ConVentas <> "" Then
                    sql = "INSERT INTO MAGICIVA ( codiva, importe, impuesto, codconventas)" & _
                    " VALUES (  @CODIVA, @IMPORTE, @IMPUESTO, @CODIGO)"
                    codigo = Codigo_ConVentas
                End If

                If Codigo_Compras <> "" Then
                    sql = "INSERT INTO MAGICIVA ( codiva, importe, impuesto, codcompra)" & _
                           " VALUES (  @CODIVA, @IMPORTE, @IMPUESTO, @CODIGO)"
                    codigo = Codigo_Compras
                End If

                ' The code is bound as a string whichever column receives it; insertar and
                ' Modificar pass their Long purchase code through the named argument, which
                ' converts it to its digits.
                cmd.Parameters.AddWithValue("@CODIVA", detalleMIVA.Rows(i).Item("Codigo"))
                cmd.Parameters.AddWithValue("@IMPORTE", importe)
                cmd.Parameters.AddWithValue("@IMPUESTO", impuesto)
                cmd.Parameters.AddWithValue("@CODIGO", codigo)
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        Finally

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reads back the IVA detail for one of the three keys, picked in the same order as in
    ''' InsertardetalleMIVA, each row with its IVA rate data and the debe and haber accounts of that
    ''' IVA code. MagicIVA and IVA are comma-joined, so a detail row whose codiva has no IVA row is
    ''' left out. At least one code must be non-empty, since an empty select text makes Fill throw,
    ''' and nothing here catches it.
    ''' </summary>
    Public Function DsRecorrerDescripcionMIVA(Optional ByVal Codigo_ConCompras As String = "", Optional ByVal Codigo_ConVentas As String = "", Optional ByVal Codigo_Compras As String = "") As DataSet
        cnn = ser.Abrir
        sql = ""
        Dim codigo As String = ""
        If Codigo_ConCompras <> "" Then
            sql = " SELECT MagicIVA.codmagiciva, MagicIVA.codiva, RTRIM(IVA.NUMIVA) AS NUMIVA, RTRIM(IVA.DESIVA) AS DESIVA, IVA.PORCENTAJEIVA, IVA.COHEFICIENTE,  " & _
                  " IVA.CUENTADEBE,   (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS CODPLANCUENTAD, " & _
                  " (SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS NUMPLANCUENTAD, " & _
                  " (SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESPLANCUENTAD, " & _
                  " (SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS SUBCUENTAD, " & _
                  " (SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESSUBCUENTAD, " & _
                  " IVA.CUENTAHABER,   (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS CODPLANCUENTAH, " & _
                  " (SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS NUMPLANCUENTAH, " & _
                  " (SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESPLANCUENTAH, " & _
                  " (SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS SUBCUENTAH, " & _
                  " (SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESSUBCUENTAH, " & _
                  " MagicIVA.importe,   MagicIVA.codconcompra, MagicIVA.codconventas, MagicIVA.IMPUESTO " & _
                  " FROM MagicIVA, IVA " & _
                  " WHERE MagicIVA.codiva = IVA.CODIVA AND " & _
                  " MagicIVA.CODCONCOMPRA = @CODIGO "
            codigo = Codigo_ConCompras
        End If
        If Codigo_ConVentas <> "" Then
            sql = " SELECT MagicIVA.codmagiciva, MagicIVA.codiva, RTRIM(IVA.NUMIVA) AS NUMIVA, RTRIM(IVA.DESIVA) AS DESIVA, IVA.PORCENTAJEIVA, IVA.COHEFICIENTE,  " & _
                  " IVA.CUENTADEBE,   (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS CODPLANCUENTAD, " & _
                  " (SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS NUMPLANCUENTAD, " & _
                  " (SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESPLANCUENTAD, " & _
                  " (SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS SUBCUENTAD, " & _
                  " (SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESSUBCUENTAD, " & _
                  " IVA.CUENTAHABER,   (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS CODPLANCUENTAH, " & _
                  " (SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS NUMPLANCUENTAH, " & _
                  " (SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESPLANCUENTAH, " & _
                  " (SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS SUBCUENTAH, " & _
                  " (SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESSUBCUENTAH, " & _
                  " MagicIVA.importe,   MagicIVA.codconcompra, MagicIVA.codconventas, MagicIVA.IMPUESTO " & _
                  " FROM MagicIVA, IVA " & _
                  " WHERE MagicIVA.codiva = IVA.CODIVA AND " & _
                  " MagicIVA.CODCONVENTAS = @CODIGO "
            codigo = Codigo_ConVentas
        End If
        If Codigo_Compras <> "" Then
            ' Only this variant also returns MagicIVA.codcompra among its columns.
            sql = " SELECT MagicIVA.codmagiciva, MagicIVA.codiva, RTRIM(IVA.NUMIVA) AS NUMIVA, RTRIM(IVA.DESIVA) AS DESIVA, IVA.PORCENTAJEIVA, IVA.COHEFICIENTE,  " & _
                  " IVA.CUENTADEBE,   (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS CODPLANCUENTAD, " & _
                  " (SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS NUMPLANCUENTAD, " & _
                  " (SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESPLANCUENTAD, " & _
                  " (SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS SUBCUENTAD, " & _
                  " (SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESSUBCUENTAD, " & _
                  " IVA.CUENTAHABER,   (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS CODPLANCUENTAH, " & _
                  " (SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS NUMPLANCUENTAH, " & _
                  " (SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESPLANCUENTAH, " & _
                  " (SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS SUBCUENTAH, " & _
                  " (SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESSUBCUENTAH, " & _
                  " MagicIVA.importe,   MagicIVA.codconcompra, MagicIVA.codconventas, MagicIVA.codcompra, MagicIVA.IMPUESTO " & _
                  " FROM MagicIVA, IVA " & _
                  " WHERE MagicIVA.codiva = IVA.CODIVA AND " & _
                  " MagicIVA.CODCOMPRA = @CODIGO "
            codigo = Codigo_Compras

        End If
        da = New SqlClient.SqlDataAdapter(sql, cnn)
        ' @CODIGO is bound as a string for whichever key was chosen.
        da.SelectCommand.Parameters.AddWithValue("@CODIGO", codigo)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        Return ds
    End Function

    ''' <summary>
    ''' Reloads the purchase's payment lines into dtFormaPago under the names insertar and Modificar
    ''' read: LIN, CODTIPOPAGO, NUMTIPOPAGO, CODMONEDA, IMPORTE, COTIZACION1, COTIZACION2,
    ''' CODCONCEPTO and NUMCAJA, ordered by LIN. Lines without a cash outflow come through the left
    ''' joins with concept 0, empty names and caja '0'. Fill with default settings sets no primary
    ''' key, so a caller handing this table back needs one on LIN for Rows.Find.
    ''' </summary>
    Public Function DsRecorrerFormasPago(ByVal CodigoCompra As Long) As DataTable
        Dim abd As New BD.ABD
        cnn = abd.Abrir
        dtFormaPago.Rows.Clear()
        sql = ""
        sql = " SELECT CFP.CODPAGO AS LIN, CFP.CODTIPOPAGO AS CODTIPOPAGO, " & _
                  " RTRIM(TP.NUMTIPOPAGO) AS NUMTIPOPAGO, " & _
                  " CFP.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                  " CFP.IMPORTE AS IMPORTE, CFP.COTIZACION1 AS COTIZACION1, CFP.COTIZACION2 AS COTIZACION2, " & _
                  " ISNULL(CE.CODTIPOEGRESO, 0) AS CODCONCEPTO, RTRIM(ISNULL(TE.NUMTIPOEGRESO, '')) AS NUMCONCEPTO, " & _
                  " RTRIM(ISNULL(TE.DESTIPOEGRESO, '')) AS DESCONCEPTO, ISNULL(RTRIM(CE.CODEGRESO),'') AS NUMEROEGRESO, " & _
                  " ISNULL(CE.NUMCAJA,'0') AS NUMCAJA , RTRIM(ISNULL(CA.NUMEROCAJA, '')) AS NUMEROCAJA " & _
                  " FROM COMPRASFORMAPAGO CFP INNER JOIN TIPOPAGO TP ON CFP.CODTIPOPAGO = TP.CODTIPOPAGO " & _
                  " INNER JOIN MONEDA M ON CFP.CODMONEDA = M.CODMONEDA " & _
                  " LEFT OUTER JOIN CAJAEGRESOS CE ON CFP.CODEGRESO = CE.CODEGRESO " & _
                  " LEFT OUTER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
                  " LEFT OUTER JOIN CAJA CA ON CE.NUMCAJA = CA.NUMCAJA " & _
                  " WHERE CFP.CODCOMPRA = " & CodigoCompra & " ORDER BY LIN "
        Try
            cmd = New SqlClient.SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtFormaPago)
            Return dtFormaPago
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return dtFormaPago
        Finally
            ' The connection is closed through abd.Cerrar in every outcome; on failure the table
            ' comes back with whatever rows were loaded before the error.
            abd.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Reloads the purchase's cheques into dtCheque, ordered by payment line, with LINEA, NUMERO,
    ''' CUENTA, BENEFICIARIO, VENCIMIENTO, the type codes and CODDEBITO under the names the write
    ''' methods read. Because CODDEBITO is carried, saving a reloaded row takes the existing-debit
    ''' path in insertar and is re-checked against DEBITOS in Modificar. The inner joins drop a
    ''' cheque whose bank, debit type or cheque type row is absent, and failures return the table
    ''' without a message.
    ''' </summary>
    Public Function DsRecorrerCheque(ByVal CodigoCompra As Long) As DataTable
        Dim abd As New BD.ABD
        cnn = abd.Abrir
        dtCheque.Rows.Clear()
        sql = ""
        sql = "SELECT C.CODPAGO AS LINEA, D.CODBANCO AS CODBANCO, RTRIM(B.NUMBANCO) AS NUMBANCO, RTRIM(B.DESBANCO) AS BANCO, " & _
        "RTRIM(D.NUMBOLETA) AS NUMERO, RTRIM(D.NUMCUENTA) AS CUENTA, " & _
        "TD.CODTIPODEBITO AS CODTIPODEBITO, RTRIM(TD.NUMTIPODEBITO) AS NUMTIPODEBITO, RTRIM(TD.DESTIPODEBITO) AS DESTIPODEBITO, " & _
        "TC.CODTIPOCHEQUE AS CODTIPOCHEQUE, RTRIM(TC.NUMTIPOCHEQUE) AS NUMTIPOCHEQUE, RTRIM(TC.DESTIPOCHEQUE) AS DESTIPOCHEQUE, " & _
        "RTRIM(D.NOMBREBENE) AS BENEFICIARIO, CONVERT(VARCHAR(10), D.FECHAVENCIMIENTO, 103) AS VENCIMIENTO, " & _
        "D.CODDEBITO FROM COMPRASCHEQUESEMITIDOS C INNER JOIN DEBITOS D ON C.CODDEBITO = D.CODDEBITO INNER JOIN BANCO B ON " & _
        "D.CODBANCO = B.CODBANCO INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & _
        "INNER JOIN TIPOCHEQUE TC ON D.CODTIPOCHEQUE = TC.CODTIPOCHEQUE WHERE C.CODCOMPRA = " & CodigoCompra & " ORDER BY CODPAGO "
        Try
            cmd = New SqlClient.SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtCheque)
            Return dtCheque
        Catch ex As Exception
            Return dtCheque
        Finally
            abd.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Reloads the card payments into dtTarjeta as LINEA, CODTARJETA and NUMERO plus the card
    ''' type's description; a card whose type is not in TIPOTARJETA is dropped by the inner join,
    ''' and failures return the table as it stands without a message.
    ''' </summary>
    Public Function DsRecorrerTarjeta(ByVal CodigoCompra As Long) As DataTable
        Dim abd As New BD.ABD
        cnn = abd.Abrir
        dtTarjeta.Rows.Clear()
        sql = ""
        sql = "SELECT CT.CODPAGO AS LINEA, CT.CODTARJETA AS CODTARJETA, RTRIM(T.DESTARJETA) AS TIPOTARJETA, RTRIM(CT.NUMTARJETA) AS NUMERO " & _
         " FROM COMPRASTARJETAS CT INNER JOIN TIPOTARJETA T ON CT.CODTARJETA = T.CODTARJETA WHERE CT.CODCOMPRA = " & CodigoCompra & " ORDER BY CODPAGO "
        Try
            cmd = New SqlClient.SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtTarjeta)
            Return dtTarjeta
        Catch ex As Exception
            Return dtTarjeta
        Finally
            abd.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Reloads the credit-note payments into dtNotaCredito as LINEA and NUMERO, the two columns
    ''' insertar and Modificar read; the stored comprobante code is not returned, as the write
    ''' methods look it up again.
    ''' </summary>
    Public Function DsRecorrerNotaCredito(ByVal CodigoCompra As Long) As DataTable
        Dim abd As New BD.ABD
        cnn = abd.Abrir
        dtNotaCredito.Rows.Clear()
        sql = ""
        sql = "SELECT NC.CODPAGO AS LINEA, NC.NUMNOTACREDITO AS NUMERO FROM COMPRASNOTACREDITO NC WHERE NC.CODCOMPRA = " & CodigoCompra & " ORDER BY CODPAGO"
        Try
            cmd = New SqlClient.SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtNotaCredito)
            Return dtNotaCredito
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return dtNotaCredito
        Finally
            abd.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Tells whether CAJACIERRE holds a closing for the caja, company and date given. A nivel of 1
    ''' returns False at once without touching the database. The date arrives as text and the server
    ''' casts it to DATETIME, so it has to be in a format the server reads under the session's date
    ''' settings. On failure the message is shown and the function ends with the default False.
    ''' </summary>
    Public Function ExisteCierre(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaMovimiento As String, ByVal nivel As Integer) As Boolean
        If nivel = 1 Then
            Return False
        End If

        cnn = ser.Abrir
        sql = ""
        sql = "SELECT CC.NUMCIERRE FROM CAJACIERRE CC WHERE CC.FECCIERRE = CAST(@FECHA AS DATETIME) " & _
        "AND CC.NUMCAJA = " & numCaja & " AND CC.CODEMPRESA = " & codEmpresa & " "
        cmd = New SqlClient.SqlCommand
        cmd.Connection = cnn
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@FECHA", If(fechaMovimiento, ""))
        Try
            dr = cmd.ExecuteReader
            ' HasRows is enough here; the NUMCIERRE value itself is never read.
            If dr.HasRows Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            dr.Close()
            ser.Cerrar(cnn)
        End Try
    End Function


End Class
