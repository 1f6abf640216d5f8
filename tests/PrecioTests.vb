Imports Xunit
''' <summary>
''' The public functions of SentPrecio.Precio and the rules they rest on, against the SQL Server stand-in that
''' tests/run starts with sql/schema.sql and sql/ejemplo.sql. Each test writes rows of its own keys.
''' </summary>
Public Class PrecioTests
    <Fact>
    Public Sub Insertar_StoresThePriceRowAndItsAuditRow()
        Assert.True(New SentPrecio.Precio().Insertar("1", "2", "1", "1", "1", "7", "1", "1500", "2", "10", "1", "0", "1",
                                                      "2026-12-16", "2026-12-01", "2026-12-31", "1400", "Central"))
        Dim p = Consultar("SELECT PRECIOVENTA, CODLISTABASE, VIGENCIADESDE, VIGENCIAHASTA, PRECIOPROMOCION FROM PRECIO " &
                          "WHERE CODSUCURSAL = 2 AND CODPRODUCTO = 1 AND CODEMPRESA = 1 AND CODLISTA = 2").Rows(0)
        ' The dates are compared as text with time and milliseconds, so this test depends on how
        ' the database returns them, not on DateTime equality.
        Assert.Equal("1500|1|2026-12-01 00:00:00.000|2026-12-31 00:00:00.000|1400", String.Join("|", p.ItemArray))
        ' The key is matched exactly as text, trailing space included, so any change to how the
        ' audit key is built breaks this lookup.
        Dim a = Consultar("SELECT ALTA, MODIFICACION, BAJA, CODUSUARIO FROM AUDITORIA WHERE CLAVE = @0", "Sucursal = 2 Producto = 1 Lista = 2 ")
        ' A new price row is audited as an addition only: ALTA 1, MODIFICACION and BAJA 0, and
        ' CODUSUARIO is the user code 7 that was passed in.
        Assert.Equal("1|0|0|7", String.Join("|", a.Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub Insertar_TurnsZeroCodesIntoOneAndEmptyValuesIntoNullOrZero()
        Assert.True(New SentPrecio.Precio().Insertar("0", "0", "0", "901", "0", "0", "0", "100", "0", "0", "0", "0", "1", "", "", "", "", "Central"))
        Dim p = Consultar("SELECT * FROM PRECIO WHERE CODPRODUCTO = 901").Rows(0)
        ' Each of these codes was passed as "0" yet must read back as 1.
        For Each codigo In {"CODTIPOCLIENTE", "CODSUCURSAL", "CODPRIORIDAD", "CODMONEDA", "CODUSUARIO", "CODEMPRESA", "CODLISTA"}
            Assert.Equal("1", p(codigo).ToString())
        Next
        ' DBNull.ToString gives an empty string, so "|||0" means list base and both dates are NULL
        ' while the promotion price is stored as zero.
        Assert.Equal("|||0", String.Join("|", p("CODLISTABASE"), p("VIGENCIADESDE"), p("VIGENCIAHASTA"), p("PRECIOPROMOCION")))
    End Sub

    <Fact>
    Public Sub Insertar_ExistingRowShowsTheMessageAndChangesNothing()
        ' Every call uses the same key (branch 1, product 902, list 1); only the sale price
        ' differs, so the second call hits an existing row.
        Dim insertar = Function(precio As String) New SentPrecio.Precio().Insertar("1", "1", "1", "902", "1", "1", "1", precio, "1", "0", "0", "0", "1", "", "", "", "", "Central")
        Assert.True(insertar("100"))
        ' The duplicate insert shows a modal message and returns False; ConMensaje closes that
        ' box, without which the test would hang.
        Assert.False(ConMensaje(Function() insertar("200")))
        Assert.Equal("100", Consultar("SELECT PRECIOVENTA FROM PRECIO WHERE CODPRODUCTO = 902").Rows(0)(0).ToString())
        ' Exactly one audit row means the failed insert left no audit behind.
        Assert.Equal(1, Consultar("SELECT * FROM AUDITORIA WHERE CLAVE = @0", "Sucursal = 1 Producto = 902 Lista = 1 ").Rows.Count)
    End Sub

    <Fact>
    Public Sub Modificar_UpdatesTheProductAndWritesItsAuditRow()
        ' Modificar changes an existing product, so the row must be created first.
        NuevoProducto(910)
        Assert.True(Modificar(910, "AZ", "1", "M", "1", "1", "Camisa nueva"))
        Dim d = New SentPrecio.Precio().DsRecorrerDescripcion(910).Rows(0)
        ' The ingress date is passed in year-month-day form and read back as day/month/year text.
        Assert.Equal("Camisa nueva|01/06/2026|Azul|Mediano|Mercaderias|1", String.Join("|", d("DESPRODUCTO"), d("FECHAINGRESO"),
                     d("DESCOLOR"), d("DESTALLE"), d("DESPLANCUENTAMERCADERIA"), d("PRODUCTOACTIVO")))
        Assert.Equal(1, Consultar("SELECT * FROM AUDITORIA WHERE MODIFICACION = 1 AND VALORES LIKE @0", "%Camisa nueva%").Rows.Count)
    End Sub

    <Fact>
    Public Sub Modificar_ClearsHalfColourAndSizePairsAndStoresZeroAccountsAsNull()
        NuevoProducto(911)
        ' Colour "AZ" has no company and size company 1 has no size; both half pairs must be
        ' cleared, and account "0" must store NULL in all three account columns.
        Assert.True(Modificar(911, "AZ", "", "", "1", "0", "Camisa"))
        Dim p = Consultar("SELECT NUMCOLOR, COL_CODEMPRESA, NUMTALLE, TAL_CODEMPRESA, CUENTAMERCADERIA, CUENTAVENTA, CUENTACOSTO, ORDPRE " &
                          "FROM PRODUCTOS WHERE CODPRODUCTO = 911").Rows(0)
        Assert.Equal("|||||||0", String.Join("|", p.ItemArray))
    End Sub

    <Fact>
    Public Sub Modificar_StoresTheImageFileAndClearsItOnAnEmptyPath()
        NuevoProducto(912)
        ' 10000 bytes (indexes 0 to 9999) from a fixed seed, so a failing run can be repeated with
        ' the same data.
        Dim archivo = IO.Path.GetTempFileName(), datos(9999) As Byte
        Call New Random(1).NextBytes(datos)
        IO.File.WriteAllBytes(archivo, datos)
        Assert.True(Modificar(912, "", "", "", "", "1", "Camisa", archivo))
        ' xUnit compares the two arrays element by element.
        Assert.Equal(datos, CType(Consultar("SELECT IMAGEN FROM PRODUCTOS WHERE CODPRODUCTO = 912").Rows(0)(0), Byte()))
        ' The optional image path defaults to "", which must set IMAGEN to NULL.
        Assert.True(Modificar(912, "", "", "", "", "1", "Camisa"))
        Assert.IsType(Of DBNull)(Consultar("SELECT IMAGEN FROM PRODUCTOS WHERE CODPRODUCTO = 912").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub Modificar_MissingImageFileShowsTheMessageAndRollsBackTheUpdate()
        NuevoProducto(913)
        Assert.False(ConMensaje(Function() Modificar(913, "", "", "", "", "1", "Despues", "/no/such/imagen.png")))
        ' The description still holds the value NuevoProducto wrote, so none of the update
        ' survives the failed file read.
        Assert.Equal("Antes", Consultar("SELECT DESPRODUCTO FROM PRODUCTOS WHERE CODPRODUCTO = 913").Rows(0)(0))
        Assert.Equal(0, Consultar("SELECT * FROM AUDITORIA WHERE VALORES LIKE @0", "%Despues%").Rows.Count)
    End Sub

    <Fact>
    Public Sub ModificarPrecios_UpdatesThePriceRowAndWritesItsAuditRow()
        ' The result lists sale price, promotion, then both validity dates, as ModificarPrecios
        ' selects them.
        Assert.Equal("2000|1800|2026-12-01|2026-12-31", ModificarPrecios(3, "2000", "1800"))
        Assert.Equal(1, Consultar("SELECT * FROM AUDITORIA WHERE MODIFICACION = 1 AND CLAVE = @0", "Sucursal = 3 Producto = 1 Lista = 1 ").Rows.Count)
    End Sub

    <Fact>
    Public Sub ModificarPrecios_PromotionZeroClearsBothDatesAndEmptyPriceIsZero()
        ' An empty sale price becomes 0, and a promotion of "0" leaves both validity dates NULL.
        Assert.Equal("0|0||", ModificarPrecios(4, "", "0"))
    End Sub

    <Fact>
    Public Sub Eliminar_DeletesTheProductAndWritesItsAuditRow()
        NuevoProducto(920)
        Assert.True(New SentPrecio.Precio().Eliminar(920, "B920", "O920", "Antes", "F01", "L01", "R01", 1, 1))
        Assert.Equal(0, Consultar("SELECT * FROM PRODUCTOS WHERE CODPRODUCTO = 920").Rows.Count)
        ' The audit key contains the "B" code given to Eliminar, which is how this row is told
        ' apart from other tests' rows.
        Assert.Equal(1, Consultar("SELECT * FROM AUDITORIA WHERE BAJA = 1 AND CLAVE LIKE @0", "%B920%").Rows.Count)
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigo_ListsTheProductCodesOfOneCompany()
        Dim t = New SentPrecio.Precio().DsRecorrerCodigo(2)
        ' In the sample data company 2 owns product 3 alone.
        Assert.Equal({3}, t.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("CODPRODUCTO"))))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcion_JoinsTheCataloguesAndDefaultsMissingOptionalRows()
        Dim precio As New SentPrecio.Precio
        Dim d = precio.DsRecorrerDescripcion(1).Rows(0)
        Assert.Equal("01/03/2026|Gomez Ana|4.1.01|Azul|Mediano|Ropa|Activo", String.Join("|", d("FECHAINGRESO"), d("DESPROVEEDOR"),
                     d("NUMPLANCUENTAVENTA"), d("DESCOLOR"), d("DESTALLE"), d("DESRUBRO"), d("DESESTADOPRODUCTO")))
        ' Product 2 has no optional catalogue rows; the joined columns must come back as 0 or
        ' empty instead of the row going missing.
        d = precio.DsRecorrerDescripcion(2).Rows(0)
        Assert.Equal("0||0||0|", String.Join("|", d("CUENTAVENTA"), d("DESPROVEEDOR"), d("CODPROVEEDOR"), d("NUMCOLOR"),
                     d("CO_CODEMPRESA"), d("DESTALLE")))
    End Sub

    ''' <summary>Modificar with the sample catalogues (codes 1), the same account for all three, and these values.</summary>
    Private Function Modificar(codigo As Long, numColor As String, coEmpresa As String, numTalle As String, taEmpresa As String,
                               cuenta As String, descripcion As String, Optional imagen As String = "") As Boolean
        ' The same cuenta value goes to all three account parameters, and the "O" and "B" prefixes
        ' give each product codes of its own, which Eliminar's test passes back.
        Return New SentPrecio.Precio().Modificar(codigo, "O" & codigo, 1, 1, 1, 1, numColor, coEmpresa, numTalle, taEmpresa, 1, 1, "1", 1, 1,
                                                  cuenta, cuenta, cuenta, descripcion, "2026-06-01", -1, "1600", "1500", "5", "2", "20",
                                                  "B" & codigo, "F01", "L01", "R01", Nothing, 1, 1, imagen)
    End Function

    Private Sub NuevoProducto(codigo As Integer)
        ' Consultar also runs writes; Fill on an INSERT just returns an empty table.
        Consultar("INSERT INTO PRODUCTOS (CODPRODUCTO, DESPRODUCTO, CODEMPRESA) VALUES (@0, 'Antes', 1)", codigo)
    End Sub

    ''' <summary>Modificar_PRECIOS on a new dated price row of this branch; the prices and dates it leaves.</summary>
    Private Function ModificarPrecios(sucursal As Integer, venta As String, promocion As String) As String
        ' A row with older validity for this branch; each test uses a different branch so the
        ' later select finds just this row.
        Consultar("INSERT INTO PRECIO (CODSUCURSAL, CODPRODUCTO, CODEMPRESA, CODLISTA, PRECIOVENTA, VIGENCIADESDE, VIGENCIAHASTA) " &
                  "VALUES (@0, 1, 1, 1, 100, '2026-01-01', '2026-01-31')", sucursal)
        Assert.True(New SentPrecio.Precio().Modificar_PRECIOS(sucursal, "1", "1", "1", venta, promocion, "2026-12-01", "2026-12-31", "1", "Central"))
        ' Selecting by branch alone relies on that one row per branch.
        Dim p = Consultar("SELECT PRECIOVENTA, PRECIOPROMOCION, VIGENCIADESDE, VIGENCIAHASTA FROM PRECIO WHERE CODSUCURSAL = @0", sucursal)
        Return String.Join("|", p.Rows(0).ItemArray)
    End Function

    ''' <summary>A query of the test's own, on Precio's connection string, with the values as @0, @1, ...</summary>
    Private Function Consultar(sql As String, ParamArray valores() As Object) As DataTable
        ' This is the same "BD" entry ABD.Abrir falls back to, so the test reads the database
        ' Precio writes.
        Using cn As New SqlClient.SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("BD").ConnectionString),
              cmd As New SqlClient.SqlCommand(sql, cn)
            For i = 0 To valores.Length - 1
                ' Each value becomes @0, @1, ... by its position, matching the placeholders in the
                ' query text.
                cmd.Parameters.AddWithValue("@" & i, valores(i))
            Next
            Dim t As New DataTable
            ' Fill opens and closes the connection itself, so no explicit Open is needed.
            Call New SqlClient.SqlDataAdapter(cmd).Fill(t)
            Return t
        End Using
    End Function

    ''' <summary>Runs a write that must fail: closes Precio's message box from a background thread.</summary>
    Private Function ConMensaje(escritura As Func(Of Boolean)) As Boolean
        ' Set by the closing thread and read only after Join, which makes the write visible here.
        Dim cerrada = False
        Dim cierre As New Threading.Thread(Sub()
                                               ' 600 polls 50 ms apart give the message about 30
                                               ' seconds to appear.
                                               For i = 1 To 600
                                                   If Windows.Forms.Application.OpenForms.Count > 0 Then
                                                       Dim caja = Windows.Forms.Application.OpenForms(0)
                                                       ' A form must be closed on the thread that owns it,
                                                       ' so the close is sent there with Invoke; the first
                                                       ' open form is taken to be the message box.
                                                       caja.Invoke(Sub() caja.Close())
                                                       cerrada = True
                                                       Return
                                                   End If
                                                   Threading.Thread.Sleep(50)
                                               Next
                                           End Sub)
        cierre.Start()
        ' The write runs on this thread and stays blocked in the modal box until the other thread
        ' closes it.
        Dim resultado = escritura()
        ' Waiting here ensures the closing thread has finished before cerrada is checked.
        cierre.Join()
        Assert.True(cerrada, "no message box was shown")
        Return resultado
    End Function
End Class
