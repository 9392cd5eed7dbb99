' The connection setting is process-wide, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets its own SQL Server stand-in, started with the schema and the example's data and
''' stopped by its process id, and the input tables of a purchase as the ERP's screen fills them.
''' </summary>
Public MustInherit Class Prueba
    Implements IDisposable

    ''' <summary>
    ''' The server process, started per test and killed in Dispose.
    ''' </summary>
    Private ReadOnly servidor As Process
    Protected ReadOnly facturas As FacturaAPagar
    Protected ReadOnly cuotas, pagos, cheques, tarjetas, notas, iva As DataTable

    Protected Sub New()
        ' The es-PY culture makes text such as "600.000" parse as 600000 and dates read day first.
        ' It is set on both the default culture and the current thread.
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("es-PY")
        Thread.CurrentThread.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
        ' Goes four levels up from the test output folder, to the root that holds stubs, src and
        ' example.
        Dim raiz = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
        ' Binding to port 0 lets the system pick a free port, which is released at once so the
        ' server can take it.
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim puerto = CType(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()
        servidor = Process.Start(New ProcessStartInfo("dotnet", String.Join(" ", Path.Combine(raiz, "stubs/SqlServer/out/SqlServer.dll"), puerto,
                                 Path.Combine(raiz, "src/schema.sql"), Path.Combine(raiz, "example/datos.sql"))) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the server prints its first line, so no connection is tried before it
        ' answers.
        servidor.StandardOutput.ReadLine()
        ' Valor reads this same variable. It is set before FacturaAPagar is built.
        Environment.SetEnvironmentVariable("SENT_CONEXION", "Data Source=127.0.0.1," & puerto & ";User ID=sa;Password=sa")
        facturas = New FacturaAPagar
        ' All columns are text, so amounts are written in es-PY format, as the screen would hold
        ' them.
        cuotas = Tabla("cuota", "vencimiento", "importe")
        cuotas.Rows.Add(1, "15/02/2026", "600.000")
        cuotas.Rows.Add(2, "15/03/2026", "500.000")
        pagos = Tabla("LIN", "CODTIPOPAGO", "NUMTIPOPAGO", "CODMONEDA", "IMPORTE", "COTIZACION1", "COTIZACION2", "CODCONCEPTO", "NUMCAJA")
        pagos.PrimaryKey = {pagos.Columns("LIN")}
        pagos.Rows.Add(1, 1, "EFE", 1, "100.000", "1", "1", 1, 1)
        pagos.Rows.Add(2, 2, "CHE", 1, "200.000", "1", "1", 0, 0)
        pagos.Rows.Add(3, 3, "TAR", 1, "50.000", "1", "1", 0, 0)
        pagos.Rows.Add(4, 4, "NCR", 1, "25.000", "1", "1", 0, 0)
        ' CodDebito 0 asks for a new debit, while a code such as 1 reuses an existing one.
        cheques = Tabla("linea", "CODBANCO", "NUMERO", "CUENTA", "CODTIPODEBITO", "CODTIPOCHEQUE", "BENEFICIARIO", "VENCIMIENTO", "CodDebito")
        cheques.Rows.Add(2, 1, 100, "CTA-100", 1, 1, "JUAN PEREZ", "20/01/2026", 0)
        tarjetas = Tabla("linea", "CODTARJETA", "NUMERO")
        tarjetas.Rows.Add(3, 1, "4111-XXXX")
        notas = Tabla("linea", "NUMERO")
        notas.Rows.Add(4, "001-001-0000025")
        iva = Tabla("Codigo", "Importe", "Impuesto")
        iva.Rows.Add(1, "1.000.000", "90.909")
        iva.Rows.Add(2, "100.000", "4.762")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Waiting for the exit lets the process and its port go before the next test starts.
        servidor.Kill()
        servidor.WaitForExit()
    End Sub

    Protected Shared Function Tabla(ParamArray columnas As String()) As DataTable
        Dim t As New DataTable
        For Each c In columnas
            t.Columns.Add(c)
        Next
        Return t
    End Function

    ''' <summary>insertar with the purchase of the input tables, dated 15/01/2026 unless told, for 1.100.000.</summary>
    Protected Function Insertar(Optional numero As String = "001-001-0001234", Optional modalidad As String = "1", Optional ordenPago As String = "", Optional estado As String = "5", Optional fecha As String = "15/01/2026") As Long
        ' Every argument is fixed except those passed in. The total "1100000" equals the two
        ' cuotas. The date is passed both as a Date through CDate under es-PY and as text.
        Return facturas.insertar(1, 0, 1, 1, 1, 1, 1, 1, numero, CDate(fecha), "1", "1", "0", "1004762", "95671", "1100000", "0",
                                 "R01", estado, cuotas, 1, modalidad, iva, "GASTOS GENERALES", "0", "0", ordenPago, pagos, tarjetas, cheques, notas, fecha, "12345678")
    End Function

    Protected Function Modificar(codigo As Long, modalidad As String, modificaFormaPagos As Integer, Optional total As String = "1100000", Optional formas As DataTable = Nothing, Optional fecha As String = "15/01/2026") As Boolean
        Return facturas.Modificar(1, codigo, 1, 1, 1, 1, 1, 1, "001-001-0001234", CDate(fecha), "1", "1", "0", "1004762", "95671", total, "0",
                                  "R01", cuotas, 1, modalidad, iva, "GASTOS GENERALES", "0", "0", If(formas, pagos), tarjetas, cheques, notas, modificaFormaPagos, "1", fecha, "12345678")
    End Function

    Protected Function Eliminar(codigo As Long) As Boolean
        ' Only the code varies. Number, dates and total are always those of the default purchase.
        Return facturas.eliminar(codigo, 1, cuotas, 1, 1, "1", "001-001-0001234", 1, "1", "1", "15/01/2026", "15/01/2026", "1100000", 1, 1)
    End Function

    ''' <summary>Reads one value straight from the stand-in, to check what a call wrote.</summary>
    Protected Shared Function Valor(sql As String) As Object
        ' Opens a new connection per call. ExecuteScalar also runs the tests' UPDATE and INSERT
        ' text, returning Nothing for them.
        Using cnn As New SqlClient.SqlConnection(Environment.GetEnvironmentVariable("SENT_CONEXION"))
            cnn.Open()
            Return New SqlClient.SqlCommand(sql, cnn).ExecuteScalar()
        End Using
    End Function

    Protected Shared Function Cuenta(tabla As String) As Integer
        ' The name is concatenated as-is, so callers can append a WHERE clause.
        Return CInt(Valor("SELECT COUNT(*) FROM " & tabla))
    End Function
End Class
