' Example of the library: records a purchase, reads it back, edits it and removes it, on the SQL
' Server stand-in of stubs/, which it starts with the schema and datos.sql and stops at the end.
' Run from the project's root: mono example/bin/Debug/net48/Ejemplo.exe
Module Program
    Sub Main()
        ' Amounts such as "600.000" and dates such as "15/02/2026" below are written as the es-PY
        ' culture reads them: a dot groups thousands and the day comes first.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PY")
        ' Next's upper bound is exclusive, so the port falls in 20000 to 39999; a port that is
        ' already in use is not retried.
        Dim puerto = New Random().Next(20000, 40000)
        Dim servidor = Process.Start(New ProcessStartInfo("dotnet", "stubs/SqlServer/out/SqlServer.dll " & puerto & " src/schema.sql example/datos.sql") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the server writes its first line, so no connection is tried before then;
        ' the rest of its output is never read.
        servidor.StandardOutput.ReadLine()
        ' BD.ABD.Abrir reads this variable each time it opens a connection, so it must be set
        ' before the first call into FacturaAPagar.
        Environment.SetEnvironmentVariable("SENT_CONEXION", "Data Source=127.0.0.1," & puerto & ";User ID=sa;Password=sa")
        Try
            Dim cuotas = Tabla("cuota", "vencimiento", "importe")
            cuotas.Rows.Add(1, "15/02/2026", "600.000")
            cuotas.Rows.Add(2, "15/03/2026", "500.000")
            Dim pagos = Tabla("LIN", "CODTIPOPAGO", "NUMTIPOPAGO", "CODMONEDA", "IMPORTE", "COTIZACION1", "COTIZACION2", "CODCONCEPTO", "NUMCAJA")
            ' With LIN as the key, a repeated LIN in pagos makes Rows.Add throw a
            ' ConstraintException.
            pagos.PrimaryKey = {pagos.Columns("LIN")}
            pagos.Rows.Add(1, 1, "EFE", 1, "100.000", "1", "1", 1, 1)
            pagos.Rows.Add(2, 2, "CHE", 1, "200.000", "1", "1", 0, 0)
            pagos.Rows.Add(3, 3, "TAR", 1, "50.000", "1", "1", 0, 0)
            pagos.Rows.Add(4, 4, "NCR", 1, "25.000", "1", "1", 0, 0)
            ' The linea values of cheques, tarjetas and notas point at rows 2, 3 and 4 of pagos,
            ' whose NUMTIPOPAGO is CHE, TAR and NCR.
            Dim cheques = Tabla("linea", "CODBANCO", "NUMERO", "CUENTA", "CODTIPODEBITO", "CODTIPOCHEQUE", "BENEFICIARIO", "VENCIMIENTO", "CodDebito")
            cheques.Rows.Add(2, 1, 100, "CTA-100", 1, 1, "JUAN PEREZ", "20/01/2026", 0)
            Dim tarjetas = Tabla("linea", "CODTARJETA", "NUMERO")
            tarjetas.Rows.Add(3, 1, "4111-XXXX")
            Dim notas = Tabla("linea", "NUMERO")
            notas.Rows.Add(4, "001-001-0000025")
            ' The 95671 and 1100000 passed to insertar equal the sums of Impuesto (90.909 + 4.762)
            ' and Importe (1.000.000 + 100.000) over these rows.
            Dim iva = Tabla("Codigo", "Importe", "Impuesto")
            iva.Rows.Add(1, "1.000.000", "90.909")
            iva.Rows.Add(2, "100.000", "4.762")

            Dim facturas As New FacturaAPagar
            Dim codigo = facturas.insertar(1, 0, 1, 1, 1, 1, 1, 1, "001-001-0001234", New Date(2026, 1, 15), "1", "1", "0", "1004762", "95671", "1100000", "0",
                                           "R01", "5", cuotas, 1, "1", iva, "GASTOS GENERALES", "0", "0", "", pagos, tarjetas, cheques, notas, "15/01/2026", "12345678")
            Console.WriteLine("insertar: compra " & codigo)
            Mostrar("DsRecorrerDescripcion", facturas.DsRecorrerDescripcion(codigo, 1).Tables(0))
            Dim lector = facturas.drfaccob(codigo)
            While lector.Read()
                Console.WriteLine("drfaccob: cuota " & lector("cuota") & " vence " & lector("vencimiento") & " importe " & lector("importe"))
            End While
            lector.Close()
            Mostrar("DsRecorrerFormasPago", facturas.DsRecorrerFormasPago(codigo))
            Mostrar("DsRecorrerCheque", facturas.DsRecorrerCheque(codigo))
            Mostrar("DsRecorrerTarjeta", facturas.DsRecorrerTarjeta(codigo))
            Mostrar("DsRecorrerNotaCredito", facturas.DsRecorrerNotaCredito(codigo))
            Mostrar("DsRecorrerDescripcionMIVA", facturas.DsRecorrerDescripcionMIVA(Codigo_Compras:=codigo).Tables(0))

            ' Lowering the second cuota from 500.000 to 400.000 brings the cuotas to 1.000.000,
            ' the total given to Modificar and to ComparaSaldo.
            cuotas.Rows(1)("importe") = "400.000"
            Console.WriteLine("Modificar: " & facturas.Modificar(1, codigo, 1, 1, 1, 1, 1, 1, "001-001-0001234", New Date(2026, 1, 15), "1", "1", "0", "904762", "86080", "1000000", "0",
                                                             "R01", cuotas, 1, "1", iva, "GASTOS GENERALES", "0", "0", pagos, tarjetas, cheques, notas, 0, "1", "15/01/2026", "12345678"))
            Console.WriteLine("ComparaSaldo 1.000.000: " & facturas.ComparaSaldo(codigo, 1000000D, 1))
            Console.WriteLine("eliminar: " & facturas.eliminar(codigo, 1, cuotas, 1, 1, "1", "001-001-0001234", 1, "1", "1", "15/01/2026", "15/01/2026", "1000000", 1, 1))
        Finally
            ' This sits in Finally, so the server process is stopped even when a call above
            ' throws.
            servidor.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' Every column keeps DataTable's default String type, so Rows.Add(1, ...) stores the text "1".
    ''' </summary>
    Private Function Tabla(ParamArray columnas As String()) As DataTable
        Dim t As New DataTable
        For Each c In columnas
            t.Columns.Add(c)
        Next
        Return t
    End Function

    ''' <summary>
    ''' Prints one line per row as name=value pairs joined by " | "; an empty table prints nothing.
    ''' </summary>
    Private Sub Mostrar(titulo As String, t As DataTable)
        For Each fila As DataRow In t.Rows
            Console.WriteLine(titulo & ": " & String.Join(" | ", t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & "=" & fila(c).ToString())))
        Next
    End Sub
End Module
