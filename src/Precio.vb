' Stores product prices in table PRECIO and edits or deletes products in PRODUCTOS, and reads a
' product list and a joined product detail row into DataTables. Each write method opens the shared
' connection through ser, starts a named ReadCommitted transaction, binds cmd to it, runs its
' statements, and writes an audit entry through auditoria.InsertarTabla. That audit call gets the
' same cmd, then the method commits. On an exception it rolls back by the same name and returns
' False, and Finally closes the connection. The connection, command, transaction and SQL text are
' instance fields that every method reuses, so one instance must not run two methods at the same
' time. ValorParametro turns Nothing or the text "NULL" into DBNull, which lets the methods use
' "NULL" as a marker while they build values.
Imports System.Data.SqlClient
Imports System.IO
Public Class Precio
    Dim funcion As New Funcion.Funcion
    ''' <summary>
    ''' Receives cmd in each write method, and cmd still carries the open transaction, so the audit
    ''' entry is committed or rolled back together with the data change.
    ''' </summary>
    Dim auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Opens and closes sqlc around every method, and BeginTransaction runs right after Abrir, so
    ''' Abrir must leave the connection open.
    ''' </summary>
    Dim ser As New BD.ABD
    Dim sqlc As SqlConnection
    ''' <summary>
    ''' Shared by all methods and never recreated. AddWithValue appends to its Parameters
    ''' collection, so every write path clears that collection before and after use to stop names
    ''' from one call leaking into the next.
    ''' </summary>
    Dim cmd As SqlCommand
    ''' <summary>
    ''' Replaced at the start of every write call, and it is only valid until that call commits or
    ''' rolls back.
    ''' </summary>
    Private myTrans As SqlTransaction
    Dim sql As String
    ''' <summary>
    ''' Filled by DsRecorrerCodigo and DsRecorrerDescripcion and returned as the same instance each
    ''' time, so a caller that keeps an earlier result sees it cleared and refilled by the next
    ''' call.
    ''' </summary>
    Dim dtCodigo As New DataTable("CODIGO")
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    ''' <summary>
    ''' Holds the image stream for Modificar as a field so the Finally block there can close it when
    ''' an error happens partway through the read.
    ''' </summary>
    Dim file As FileStream
    Dim datos() As Byte
    Dim i As Integer
    'METODO PARA EL CONSTRUCTOR
    Sub New()
        ' The connection gets no connection string here; every method passes it to ser.Abrir
        ' before using it.
        cmd = New SqlCommand
        sqlc = New SqlConnection
    End Sub
    'METODO PARA INSERTAR
    Function Insertar(ByVal codTipocliente As String, ByVal codSucursal As String, _
                      ByVal codPrioridad As String, ByVal codProducto As String, _
                      ByVal codMoneda As String, ByVal codUsuario As String, _
                      ByVal codEmpresa As String, ByVal precioVenta As String, _
                      ByVal codLista As String, ByVal porcentaje As String, _
                      ByVal codListaBase As String, ByVal redondeo As String, ByVal estado As String, _
                      ByVal fecgra As String, ByVal vigenciaDesde As String, ByVal vigenciaHasta As String, ByVal precioPromocion As String, ByVal descripcionSucursal As String) As Boolean

        ' These codes arrive as strings and are compared with the integer 0, so VB converts the
        ' text to a number. For example codSucursal "0" is stored as "1". Empty or non-numeric
        ' text throws an InvalidCastException here, outside the Try, so the error reaches the
        ' caller instead of making the method return False.
        If codTipocliente = 0 Then
            codTipocliente = 1
        End If
        If codSucursal = 0 Then
            codSucursal = 1
        End If
        If codPrioridad = 0 Then
            codPrioridad = 1
        End If
        If codMoneda = 0 Then
            codMoneda = 1
        End If
        If codUsuario = 0 Then
            codUsuario = 1
        End If
        If codEmpresa = 0 Then
            codEmpresa = 1
        End If
        If codLista = 0 Then
            codLista = 1
        End If
        ' A base list of "0" becomes the "NULL" marker, and ValorParametro later binds that marker
        ' as DBNull.
        If codListaBase = 0 Then
            codListaBase = "NULL"
        End If
        ' In VB a string equals Nothing when it is Nothing or empty, so both cases become "NULL".
        ' Any other text X becomes 'X 00:00:00.000' with quotes, and those quotes are stripped
        ' again before binding.
        If vigenciaDesde = Nothing Then
            vigenciaDesde = "NULL"
        Else
            vigenciaDesde = "'" & vigenciaDesde & " 00:00:00.000" & "'"
        End If
        ' This test is also true for Nothing, so a missing promotion price is stored as 0 and not
        ' as NULL.
        If precioPromocion = "" Then
            precioPromocion = "0"
        End If
        If vigenciaHasta = Nothing Then
            vigenciaHasta = "NULL"
        Else
            vigenciaHasta = "'" & vigenciaHasta & " 00:00:00.000" & "'"
        End If
        ser.Abrir(sqlc)
        ' The transaction name must match the one passed to Rollback in the Catch block.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarPrecio")
        cmd.Connection = sqlc
        ' SqlCommand refuses to run on a connection that has a pending transaction unless the
        ' command is enlisted in it, so both the connection and the transaction must be set before
        ' ExecuteNonQuery.
        cmd.Transaction = myTrans
        Try
            sql = ""
            Me.sql = "INSERT INTO PRECIO(codTipocliente,codSucursal,codPrioridad,codProducto," & _
                      "codMoneda,codUsuario,codEmpresa,precioVenta,codLista,porcentaje,codListaBase,redondeo,estado,fecgra," & _
                      "vigenciaDesde,vigenciaHasta,precioPromocion) VALUES (" & _
                      "@codTipocliente,@codSucursal,@codPrioridad," & _
                      "@codProducto,@codMoneda,@codUsuario," & _
                      "@codEmpresa,@precioVenta,@codLista," & _
                      "@porcentaje,@codListaBase,@redondeo,@estado" & _
                      ",@fecgra,@vigenciaDesde,@vigenciaHasta ,@precioPromocion)"
            cmd.CommandText = sql
            ' All values are bound as strings, and SQL Server converts them to the column types,
            ' so a badly formed number or date fails inside the Try and causes a rollback.
            cmd.Parameters.AddWithValue("@codTipocliente", ValorParametro(codTipocliente))
            cmd.Parameters.AddWithValue("@codSucursal", ValorParametro(codSucursal))
            cmd.Parameters.AddWithValue("@codPrioridad", ValorParametro(codPrioridad))
            cmd.Parameters.AddWithValue("@codProducto", ValorParametro(codProducto))
            cmd.Parameters.AddWithValue("@codMoneda", ValorParametro(codMoneda))
            cmd.Parameters.AddWithValue("@codUsuario", ValorParametro(codUsuario))
            cmd.Parameters.AddWithValue("@codEmpresa", ValorParametro(codEmpresa))
            cmd.Parameters.AddWithValue("@precioVenta", ValorParametro(precioVenta))
            cmd.Parameters.AddWithValue("@codLista", ValorParametro(codLista))
            cmd.Parameters.AddWithValue("@porcentaje", ValorParametro(porcentaje))
            cmd.Parameters.AddWithValue("@codListaBase", ValorParametro(codListaBase))
            cmd.Parameters.AddWithValue("@redondeo", ValorParametro(redondeo))
            cmd.Parameters.AddWithValue("@estado", ValorParametro(estado))
            ' fecgra does not go through ValorParametro, so Nothing is stored as an empty string
            ' and the text "NULL" is sent as it is.
            cmd.Parameters.AddWithValue("@fecgra", If(fecgra, ""))
            ' Removing the quotes turns the marker back into plain "NULL", which ValorParametro
            ' maps to DBNull, while a real date is bound as 'X 00:00:00.000' without quotes.
            cmd.Parameters.AddWithValue("@vigenciaDesde", ValorParametro(vigenciaDesde.Replace("'", "")))
            cmd.Parameters.AddWithValue("@vigenciaHasta", ValorParametro(vigenciaHasta.Replace("'", "")))
            cmd.Parameters.AddWithValue("@precioPromocion", ValorParametro(precioPromocion))
            cmd.ExecuteNonQuery()
            ' The parameters are cleared before the audit call so InsertarTabla receives cmd with
            ' an empty collection.
            cmd.Parameters.Clear()
            ' The audit text is built from the normalized values, so defaulted codes show as 1 and
            ' missing dates as NULL. Insertar passes the flags 1,0,0, Modificar and
            ' Modificar_PRECIOS pass 0,1,0, and Eliminar passes 0,0,1.
            auditoria.InsertarTabla("Precio", "Sucursal = " & codSucursal & " Producto = " & codProducto & " Lista = " & codLista & " ", _
            "PrecioVenta= " & precioVenta & " PrecioPromocion= " & precioPromocion & " Sucursal= " & descripcionSucursal & " FechaVigenciaDesde= (" & vigenciaDesde.Replace("'", "") & ") FechaVigenciaHasta= (" & vigenciaHasta.Replace("'", "") & ") ", 1, 0, 0, codUsuario, codEmpresa, cmd)
            ' The commit comes only after both the insert and the audit succeed, so an audit
            ' failure also undoes the price row.
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarPrecio")
            Catch ex2 As Exception
                ' If the rollback itself throws while the transaction still has a connection, the
                ' method returns False without showing the message box. Otherwise it falls through
                ' and shows the original exception.
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.ToString)
            Return False
        Finally
            ' Finally also runs after the Return statements, so the parameters are cleared and the
            ' connection closed on every path.
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function

    'METODO PARA MODIFICAR UN REGISTRO
    Function Modificar(ByVal codigo As Long, ByVal codigoOriginal As String, ByVal codProveedor As Long, _
                       ByVal codFamilia As Long, ByVal codLinea As Long, ByVal codRubro As Long, ByVal numColor As String, _
                       ByVal co_codEmpresa As String, ByVal numtalle As String, ByVal ta_codempresa As String, ByVal codIva As Integer, _
                       ByVal codMedida As Integer, ByVal codEstadoProducto As String, ByVal codMoneda As Integer, _
                       ByVal codDescuento As Integer, ByVal cuentaMercaderia As String, ByVal cuentaVenta As String, _
                       ByVal cuentaCosto As String, ByVal desProducto As String, ByVal fechaIngreso As String, _
                       ByVal productoActivo As Integer, ByVal ultimoCosto As String, ByVal costoAnterior As String, ByVal porcenComi As String, ByVal stockMinimo As String, _
                       ByVal stockMaximo As String, ByVal codigoBarra As String, ByVal numFamilia As String, ByVal numLinea As String, _
                       ByVal numRubro As String, ByVal ordenListaPrecio As String, ByVal codUsuario As Long, _
                       ByVal codEmpresa As Long, Optional ByVal direccionImagen As String = "") As Boolean
        ' productoActivo is an Integer, and True converts to -1, so a caller passing -1 gets 1
        ' stored. A value of 1 or 0 stays unchanged.
        If productoActivo = True Then
            productoActivo = 1
        End If
        ' A ledger account of "0" means none and ends up as DBNull. As in Insertar, empty text
        ' throws before the Try.
        If cuentaMercaderia = 0 Then
            cuentaMercaderia = "NULL"
        End If
        If cuentaVenta = 0 Then
            cuentaVenta = "NULL"
        End If
        If cuentaCosto = 0 Then
            cuentaCosto = "NULL"
        End If
        If codigoOriginal = "" Then
            codigoOriginal = ""
        End If
        ' Color and its company are kept together: if either one is empty, both become "NULL". For
        ' example numColor empty with co_codEmpresa 5 stores NULL in both columns.
        If numColor = "" Then
            numColor = "NULL"
            co_codEmpresa = "NULL"
        End If

        If co_codEmpresa = "" Then
            co_codEmpresa = "NULL"
            numColor = "NULL"
        End If

        If numtalle = "" Then
            numtalle = "NULL"
            ta_codempresa = "NULL"
        End If

        If ta_codempresa = "" Then
            ta_codempresa = "NULL"
            numtalle = "NULL"
        End If

        ' Nothing or an empty order becomes "0".
        If ordenListaPrecio = Nothing Then
            ordenListaPrecio = "0"
        End If

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarPrecio")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' The Long arguments are concatenated as plain digits, and the text fields are bound
            ' as parameters further down.
            Me.sql = "UPDATE PRODUCTOS SET CODRUBRO = " & codRubro & ", CODFAMILIA = " & codFamilia & ", CODLINEA = " & codLinea & ", "

            ' When there is no color, the literal NULL is written into the SQL text and no
            ' @NUMCOLOR parameter is added. COL_CODEMPRESA is always bound, and its "NULL" marker
            ' becomes DBNull.
            If numColor = "NULL" Then
                sql += "NUMCOLOR = " & numColor & ", "
            Else
                sql += "NUMCOLOR = @NUMCOLOR, "
                cmd.Parameters.AddWithValue("@NUMCOLOR", numColor)
            End If
            sql += "COL_CODEMPRESA = @COL_CODEMPRESA, "
            cmd.Parameters.AddWithValue("@COL_CODEMPRESA", ValorParametro(co_codEmpresa))

            If numtalle = "NULL" Then
                sql += "NUMTALLE = " & numtalle & ", "
            Else
                sql += "NUMTALLE = @NUMTALLE, "
                cmd.Parameters.AddWithValue("@NUMTALLE", numtalle)
            End If
            ' The rest of the statement is appended to the text built so far. FECGRA is set on the
            ' server with GETDATE(), and the WHERE clause targets the one product code.
            Me.sql = sql & "TAL_CODEMPRESA = @TAL_CODEMPRESA, CODIVA = " _
            & codIva & ", CODMEDIDA = " _
                    & codMedida & ", CODMONEDA = " & codMoneda & ", CODESTADOPRODUCTO = @CODESTADOPRODUCTO, CUENTAMERCADERIA = " _
                    & "@CUENTAMERCADERIA, CUENTAVENTA = @CUENTAVENTA, CUENTACOSTO = @CUENTACOSTO, CODDESCUENTO = " _
                    & codDescuento & ", CODUSUARIO = " & codUsuario & ", CODEMPRESA = " & _
                    codEmpresa & ", DESPRODUCTO = @DESPRODUCTO, COSTOANTERIOR = @COSTOANTERIOR, ULTIMOCOSTO  = @ULTIMOCOSTO, STOCKMINIMO = @STOCKMINIMO, STOCKMAXIMO = " _
                    & "@STOCKMAXIMO, FECHAINGRESO = @FECHAINGRESO, CODIGOORIGINAL = @CODIGOORIGINAL, CODPROVEEDOR = " & codProveedor & ",  PRODUCTOACTIVO = " & productoActivo & _
                        ", ORDPRE = @ORDPRE, PORCENCOMI = @PORCENCOMI, FECGRA = GETDATE() WHERE CODPRODUCTO = " & codigo & ""
            ' Parameters are matched by name, so adding them after the text is built does not
            ' matter, but every placeholder in the text must have exactly one parameter.
            cmd.Parameters.AddWithValue("@TAL_CODEMPRESA", ValorParametro(ta_codempresa))
            cmd.Parameters.AddWithValue("@CODESTADOPRODUCTO", ValorParametro(codEstadoProducto))
            cmd.Parameters.AddWithValue("@CUENTAMERCADERIA", ValorParametro(cuentaMercaderia))
            cmd.Parameters.AddWithValue("@CUENTAVENTA", ValorParametro(cuentaVenta))
            cmd.Parameters.AddWithValue("@CUENTACOSTO", ValorParametro(cuentaCosto))
            cmd.Parameters.AddWithValue("@DESPRODUCTO", If(desProducto, ""))
            cmd.Parameters.AddWithValue("@COSTOANTERIOR", ValorParametro(costoAnterior))
            cmd.Parameters.AddWithValue("@ULTIMOCOSTO", ValorParametro(ultimoCosto))
            cmd.Parameters.AddWithValue("@STOCKMINIMO", ValorParametro(stockMinimo))
            cmd.Parameters.AddWithValue("@STOCKMAXIMO", ValorParametro(stockMaximo))
            cmd.Parameters.AddWithValue("@FECHAINGRESO", If(fechaIngreso, ""))
            cmd.Parameters.AddWithValue("@CODIGOORIGINAL", If(codigoOriginal, ""))
            cmd.Parameters.AddWithValue("@ORDPRE", ValorParametro(ordenListaPrecio))
            cmd.Parameters.AddWithValue("@PORCENCOMI", ValorParametro(porcenComi))

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' The parameters are cleared so the image update that follows starts with only its own
            ' parameter.
            cmd.Parameters.Clear()
            ' A path replaces the stored image with the file's bytes. An empty path sets IMAGEN to
            ' NULL, so calling Modificar without a path removes any existing image.
            If direccionImagen <> "" Then
                file = New FileStream(direccionImagen, FileMode.Open)
                ' An upper bound of Length - 1 gives an array of exactly Length bytes, filled by
                ' one Read call.
                ReDim datos(file.Length - 1)
                file.Read(datos, 0, file.Length)
                Me.sql = ""
                Me.sql = "UPDATE PRODUCTOS SET IMAGEN = @IMAGEN WHERE CODPRODUCTO = " & codigo & ""
                cmd.CommandText = Me.sql
                ' The parameter is typed as Image explicitly so the byte array is sent as binary
                ' data.
                cmd.Parameters.Add("@IMAGEN", SqlDbType.Image)
                cmd.Parameters.Item("@IMAGEN").Value = datos
                cmd.ExecuteNonQuery()
                file.Close()
            Else
                Me.sql = ""
                Me.sql = "UPDATE PRODUCTOS SET IMAGEN = NULL WHERE CODPRODUCTO = " & codigo & ""
                cmd.CommandText = Me.sql
                cmd.ExecuteNonQuery()
            End If
            ' The audit call runs after both updates, inside the same transaction, and describes
            ' the product by the caller's barcode, codes and description.
            auditoria.InsertarTabla("Producto", "Codigo de Barra = " & codigoBarra & " Codigo Original = " & codigoOriginal & " ", "Codigo Familia = " & numFamilia & " Codigo Linea =  " & numLinea & "  Codigo Rubro =  " & numRubro & "  Descripcion =  " & desProducto & " ", 0, 1, 0, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarPrecio")
            Catch ex2 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.ToString)
            Return False
        Finally
            ' After a successful image update the field still holds the closed stream, so Close
            ' can run again here, which FileStream allows.
            If file IsNot Nothing Then file.Close()
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function

    'METODO PARA MODIFICAR UN REGISTRO PRECIOS
    Function Modificar_PRECIOS(ByVal sucursal As String, ByVal codproducto As String, ByVal EmpCodigo As String, _
                               ByVal codlista As String, ByVal precioventa As String, ByVal preciopromocion As String, _
                               ByVal vigenciaDesde As String, ByVal vigenciaHasta As String, ByVal codUsuario As String, ByVal descripcionSucursal As String) As Boolean
        ' The connection and transaction are opened before the inputs are normalized, and none of
        ' those string comparisons can throw.
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarPrecio")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        ' Empty sale or promotion prices become "0" so they bind as numbers and not as empty text.
        If precioventa = "" Then
            precioventa = "0"
        End If
        If preciopromocion = "" Then
            preciopromocion = "0"
        End If
        ' A promotion of exactly "0" clears both validity dates to NULL, whatever the caller
        ' passed. "0.00" does not match, so the dates are kept.
        If preciopromocion = "0" Then
            vigenciaDesde = "NULL"
            vigenciaHasta = "NULL"
        End If
        Try
            sql = ""
            ' The row is identified by branch, product, company and list. The affected-row count
            ' is not read, so a key that matches no row still commits and returns True.
            Me.sql = "UPDATE PRECIO SET PRECIOVENTA = @PRECIOVENTA, PRECIOPROMOCION = " _
                    & "@PRECIOPROMOCION ,FECGRA = GETDATE(), VIGENCIADESDE = @VIGENCIADESDE, VIGENCIAHASTA = @VIGENCIAHASTA WHERE CODSUCURSAL = @CODSUCURSAL AND CODPRODUCTO = @CODPRODUCTO AND CODEMPRESA = @CODEMPRESA AND CODLISTA = @CODLISTA "
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@PRECIOVENTA", ValorParametro(precioventa))
            cmd.Parameters.AddWithValue("@PRECIOPROMOCION", ValorParametro(preciopromocion))
            ' VB Replace returns Nothing for Nothing input, and ValorParametro maps that to
            ' DBNull. The "NULL" marker set above also ends up as DBNull.
            cmd.Parameters.AddWithValue("@VIGENCIADESDE", ValorParametro(Replace(vigenciaDesde, "'", "")))
            cmd.Parameters.AddWithValue("@VIGENCIAHASTA", ValorParametro(Replace(vigenciaHasta, "'", "")))
            cmd.Parameters.AddWithValue("@CODSUCURSAL", ValorParametro(sucursal))
            cmd.Parameters.AddWithValue("@CODPRODUCTO", ValorParametro(codproducto))
            cmd.Parameters.AddWithValue("@CODEMPRESA", ValorParametro(EmpCodigo))
            cmd.Parameters.AddWithValue("@CODLISTA", ValorParametro(codlista))
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            auditoria.InsertarTabla("Precio", "Sucursal = " & sucursal & " Producto = " & codproducto & " Lista = " & codlista & " ", "PrecioVenta = " & precioventa & " PrecioPromocion = " & preciopromocion & " Sucursal= " & descripcionSucursal & " FechaVigenciaDesde= (" & vigenciaDesde.Replace("'", "") & ") FechaVigenciaHasta= (" & vigenciaHasta.Replace("'", "") & ") ", 0, 1, 0, codUsuario, EmpCodigo, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarPrecio")
            Catch ex2 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.ToString)
            Return False
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function

    'METODO PARA ELIMINAR EL REGISTRO
    Function Eliminar(ByVal codigo As Long, ByVal codigoBarra As String, ByVal codigoOriginal As String, _
                       ByVal desProducto As String, ByVal numFamilia As String, ByVal numLinea As String, _
                       ByVal numRubro As String, ByVal codUsuario As Long, _
                       ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarProducto")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' The code is a Long, so only digits go into the statement. The caller's barcode,
            ' description and codes are used only for the audit text.
            sql = "DELETE FROM PRODUCTOS WHERE CODPRODUCTO = " & codigo & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            auditoria.InsertarTabla("Producto", "Codigo de Barra = " & codigoBarra & " Codigo Original = " & codigoOriginal & " ", "Codigo Familia = " & numFamilia & " Codigo Linea =  " & numLinea & " Codigo Rubro =  " & numRubro & "  Descripcion =  " & desProducto & " ", 0, 0, 1, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Return True

        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarProducto")
            Catch ex2 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    Function DsRecorrerCodigo(ByVal codigo As Long) As DataTable
        ' Clearing the rows keeps the columns from earlier fills, and Fill then adds the current
        ' rows. On an error the message box is shown and the table is returned empty or partly
        ' filled.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        da = New SqlDataAdapter
        Me.sql = ""
        ' The argument filters by CODEMPRESA, so the result lists the product code of every
        ' product of that company.
        Me.sql = "SELECT CODPRODUCTO FROM PRODUCTOS WHERE CODEMPRESA = " & codigo & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = Me.sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function
    Function DsRecorrerDescripcion(ByVal codigo As Long) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' This yields at most one row for the given product code. The inner joins need matching
        ' rubro, familia, linea, IVA, unit of measure, currency, discount and state rows, so a
        ' product missing any of them returns no row. Size and color are matched by number plus
        ' the product's company. The supplier and the three accounts are optional, with ISNULL
        ' supplying 0 or an empty string. Style 103 formats FECHAINGRESO as dd/mm/yyyy.
        sql = " SELECT P.CODPRODUCTO AS CODPRODUCTO, " & _
        " RTRIM(P.CODIGOBARRA) AS CODIGOBARRA," & _
        " RTRIM(P.CODIGOORIGINAL) AS CODIGOORIGINAL, " & _
        " RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " & _
        " CONVERT(VARCHAR(10), P.FECHAINGRESO, 103) AS FECHAINGRESO, " & _
        "P.PRODUCTOACTIVO AS PRODUCTOACTIVO, " & _
        " ISNULL(P.COSTOANTERIOR, 0) AS COSTOANTERIOR, " & _
        " ISNULL(P.ULTIMOCOSTO, 0) AS ULTIMOCOSTO, " & _
        " ISNULL(P.COSTOPP, 0) AS COSTOPROMEDIO, " & _
        " ISNULL(P.PORCENCOMI, 0) AS PORCENCOMI, " & _
        " ISNULL(P.ORDPRE, 0) AS ORDENPRECIO, " & _
        " ISNULL(P.STOCKMAXIMO, 0) AS STOCKMAXIMO," & _
        "ISNULL(P.STOCKMINIMO, 0) AS STOCKMINIMO, " & _
        " ISNULL(PRO.CODPROVEEDOR,0) AS CODPROVEEDOR, " & _
        " ISNULL(RTRIM(PRO.NUMPROVEEDOR),'')  AS NUMPROVEEDOR, " & _
        " ISNULL(RTRIM(PRO.APELLIDO)+' '+ RTRIM(PRO.NOMBRE),'') AS DESPROVEEDOR, " & _
        " ISNULL(P.CUENTAMERCADERIA, 0) AS CUENTAMERCADERIA, " & _
        " ISNULL(RTRIM(CM.NUMPLANCUENTA),'') AS NUMPLANCUENTAMERCADERIA, " & _
        " ISNULL(RTRIM(CM.DESPLANCUENTA),'') AS DESPLANCUENTAMERCADERIA, " & _
        " ISNULL(P.CUENTAVENTA, 0) AS CUENTAVENTA, " & _
        " ISNULL(RTRIM(CV.NUMPLANCUENTA),'') AS NUMPLANCUENTAVENTA, " & _
        " ISNULL(RTRIM(CV.DESPLANCUENTA),'') AS DESPLANCUENTAVENTA, " & _
        " ISNULL(P.CUENTACOSTO, 0) AS CUENTACOSTO, " & _
        " ISNULL(RTRIM(CC.NUMPLANCUENTA),'') AS NUMPLANCUENTACOSTO, " & _
        " ISNULL(RTRIM(CC.DESPLANCUENTA),'') AS DESPLANCUENTACOSTO, " & _
        " R.CODRUBRO AS CODRUBRO, " & _
        " RTRIM(R.NUMRUBRO) AS NUMRUBRO, " & _
        " RTRIM(R.DESRUBRO) AS DESRUBRO, " & _
        " F.CODFAMILIA AS CODFAMILIA, " & _
        " RTRIM(F.NUMFAMILIA) AS NUMFAMILIA, " & _
        " RTRIM(F.DESFAMILIA) AS DESFAMILIA, " & _
        " L.CODLINEA AS CODLINEA, " & _
        " RTRIM(L.NUMLINEA) AS NUMLINEA, " & _
        " RTRIM(L.DESLINEA) AS DESLINEA, " & _
        " ISNULL(RTRIM(CO.NUMCOLOR), '') AS NUMCOLOR, " & _
        " ISNULL(RTRIM(CO.DESCOLOR), '') AS DESCOLOR, " & _
        " ISNULL(CO.CODEMPRESA, 0) AS CO_CODEMPRESA, " & _
        " ISNULL(RTRIM(TA.NUMTALLE), '') AS NUMTALLE, " & _
        " ISNULL(RTRIM(TA.DESTALLE), '') AS DESTALLE, " & _
        " ISNULL(TA.CODEMPRESA, 0) AS TA_CODEMPRESA, " & _
        " I.CODIVA AS CODIVA, " & _
        " RTRIM(I.NUMIVA) AS NUMIVA, " & _
        " RTRIM(I.DESIVA) AS DESIVA, " & _
        " ME.CODMEDIDA AS CODMEDIDA, " & _
        " RTRIM(ME.NUMMEDIDA) AS NUMMEDIDA, " & _
        " RTRIM(ME.DESMEDIDA) AS DESMEDIDA, " & _
        " MO.CODMONEDA AS CODMONEDA, " & _
        " RTRIM(MO.NUMMONEDA) AS NUMMONEDA, " & _
        " RTRIM(MO.DESMONEDA) AS DESMONEDA, " & _
        " E.CODESTADOPRODUCTO AS CODESTADOPRODUCTO, " & _
        " RTRIM(E.NUMESTADOPRODUCTO) AS NUMESTADOPRODUCTO, " & _
        " RTRIM(E.DESESTADOPRODUCTO) AS DESESTADOPRODUCTO, " & _
        " D.CODDESCUENTO AS CODDESCUENTO, " & _
        " RTRIM(D.NUMDESCUENTO) AS NUMDESCUENTO, " & _
        " D.PORCENTAJEDESCUENTO AS PORCENTAJEDESCUENTO, " & _
        " ISNULL(IMAGEN, '') AS IMAGEN " & _
        " FROM PRODUCTOS P INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO " & _
        " INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " & _
        " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA " & _
        " INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & _
        " INNER JOIN UNIDADMEDIDA ME ON P.CODMEDIDA = ME.CODMEDIDA " & _
        " INNER JOIN MONEDA MO ON P.CODMONEDA = MO.CODMONEDA " & _
        " INNER JOIN DESCUENTOPRODUCTO D ON P.CODDESCUENTO = D.CODDESCUENTO " & _
        " INNER JOIN ESTADOPRODUCTO E ON P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO " & _
        " LEFT OUTER JOIN TALLE TA ON P.NUMTALLE = TA.NUMTALLE AND TA.CODEMPRESA = P.CODEMPRESA " & _
        " LEFT OUTER JOIN COLOR CO ON P.NUMCOLOR = CO.NUMCOLOR AND CO.CODEMPRESA = P.CODEMPRESA " & _
        " LEFT OUTER JOIN PROVEEDOR PRO ON P.CODPROVEEDOR = PRO.CODPROVEEDOR " & _
        " LEFT OUTER JOIN PLANCUENTAS CM ON P.CUENTAMERCADERIA = CM.CODPLANCUENTA " & _
        " LEFT OUTER JOIN PLANCUENTAS CV ON P.CUENTAVENTA = CV.CODPLANCUENTA " & _
        " LEFT OUTER JOIN PLANCUENTAS CC ON P.CUENTACOSTO = CC.CODPLANCUENTA " & _
        " WHERE P.CODPRODUCTO = " & codigo & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            ' The table was cleared at the start of the method, so after Fill it holds only this
            ' product's row, or no row if nothing matched.
            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function

    ''' <summary>
    ''' Only Nothing and the exact text "NULL" map to DBNull.Value. An empty string is sent as an
    ''' empty string, which is why callers turn empty values into "0" or "NULL" first.
    ''' </summary>
    Private Function ValorParametro(ByVal texto As String) As Object
        If texto Is Nothing OrElse texto = "NULL" Then
            Return DBNull.Value
        End If
        Return texto
    End Function

End Class
