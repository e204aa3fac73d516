' Each test builds what the larger program hands the exporter: a session, a subform field over a
' form, and the records of a select; then it reads the sheet that c2ExcelNPOI made.
Public Class ExportarTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from a fresh session, form
    ''' and DataTable.
    ''' </summary>
    Private ReadOnly com As New cComunArea
    Private ReadOnly lineas As New cCatalogFormulario("Lineas")
    Private ReadOnly campo As cCatalogProcesoCampo_Formulario
    Private ReadOnly dt As New DataTable

    Sub New()
        ' Numbers are typed by default, and only the test without CONFIG_CULTURA turns this off.
        com.Configuracion("CONFIG_CULTURA") = "1"
        campo = New cCatalogProcesoCampo_Formulario(com, New cCatalogFormulario("Pedido"), "LineasPedido", lineas)
        ' Every expected header row leaves this Id column out, while columns that have no field,
        ' as in Cabeceras_TituloDeLaColumnaODeSuCampoTraducido, are kept.
        dt.Columns.Add("Id", GetType(Integer))
    End Sub

    ''' <summary>
    ''' Adds the DataTable column and its field together, under one name, so that fields and columns
    ''' line up. Values are text unless tipoDato is given, and reusing a name fails at Columns.Add.
    ''' </summary>
    Private Function Columna(ByVal nombre As String, ByVal tipo As eTipoCampoformulario, Optional ByVal tipoDato As Type = Nothing) As cCatalogProcesoCampo
        dt.Columns.Add(nombre, If(tipoDato, GetType(String)))
        Return New cCatalogProcesoCampo(com, lineas, nombre, tipo)
    End Function

    ''' <summary>
    ''' A given exporter is reused, which lets a test show what a second CrearWorkBook on the same
    ''' object does.
    ''' </summary>
    Private Function Exportar(Optional ByVal x As c2ExcelNPOI = Nothing) As ISheet
        x = If(x, New c2ExcelNPOI(campo, New cSelect_(dt)))
        Assert.True(x.CrearWorkBook())
        Return x.Sheet
    End Function

    Private Function ExportadorDeUnTornillo() As c2ExcelNPOI
        Columna("Articulo", eTipoCampoformulario.Texto)
        dt.Rows.Add(1, "Tornillo")
        Return New c2ExcelNPOI(campo, New cSelect_(dt))
    End Function

    Private Shared Function Textos(ByVal fila As IRow) As String()
        Return fila.Cells.Select(Function(c) c.ToString).ToArray
    End Function

    <Fact>
    Public Sub CrearWorkBook_UnaFilaPorRegistroConCadaCeldaTipadaPorSuCampo()
        ' A Width of 70 is expected to give a column width of 2560, which is ten characters in the
        ' sheet's 1/256 units.
        Columna("Articulo", eTipoCampoformulario.Texto).Width = 70
        Columna("Cantidad", eTipoCampoformulario.Numerico, GetType(Integer))
        Columna("Entrega", eTipoCampoformulario.Fecha, GetType(DateTime))
        dt.Rows.Add(1, "Tornillo", 1200, New DateTime(2026, 12, 1))
        dt.Rows.Add(2, "Tuerca", 800, New DateTime(2026, 12, 3))

        Dim hoja As ISheet = Exportar()

        Assert.Equal("Hoja 1", hoja.SheetName)
        Assert.Equal({"Articulo", "Cantidad", "Entrega"}, Textos(hoja.GetRow(0)))
        ' LastRowNum is zero-based: the header row 0 and two records give 2.
        Assert.Equal(2, hoja.LastRowNum)
        Assert.Equal("Tuerca", hoja.GetRow(2).GetCell(0).StringCellValue)
        Assert.Equal(800.0, hoja.GetRow(2).GetCell(1).NumericCellValue)
        Assert.Equal("#,##0", hoja.GetRow(2).GetCell(1).CellStyle.GetDataFormatString)
        Assert.Equal(New DateTime(2026, 12, 3), hoja.GetRow(2).GetCell(2).DateCellValue.Value)
        Assert.Equal("dd/mm/yyyy", hoja.GetRow(2).GetCell(2).CellStyle.GetDataFormatString)
        Assert.Equal(2560, CInt(hoja.GetColumnWidth(0)))
    End Sub

    <Fact>
    Public Sub CrearWorkBook_MarcaLasFilasSeleccionadasDelRegistroPadre()
        Columna("Articulo", eTipoCampoformulario.Texto)
        dt.Rows.Add(1, "Tornillo")
        dt.Rows.Add(2, "Tuerca")
        campo.ModoSeleccion = eCampoFormularioModoSeleccion.columnasaexcel
        ' Two parents hold opposite selections, so each assertion shows which parent's list was
        ' read.
        campo.SeleccionadosXPadre("7") = New List(Of String) From {"2"}
        campo.SeleccionadosXPadre("8") = New List(Of String) From {"1"}
        campo.MiDatoProcesoFormulario.IdRegistroDatos = 7
        Dim x As New c2ExcelNPOI(campo, New cSelect_(dt))

        Dim hoja As ISheet = Exportar(x)
        ' The selection column has an empty header, and its cells are numbers, not text.
        Assert.Equal({"", "Articulo"}, Textos(hoja.GetRow(0)))
        Assert.Equal({0.0, 1.0}, {hoja.GetRow(1).GetCell(0).NumericCellValue, hoja.GetRow(2).GetCell(0).NumericCellValue})

        ' Another parent record loads its own selection.
        campo.MiDatoProcesoFormulario.IdRegistroDatos = 8
        ' The same exporter follows the new IdRegistroDatos, so the selection is looked up on each
        ' CrearWorkBook.
        hoja = Exportar(x)
        Assert.Equal({1.0, 0.0}, {hoja.GetRow(1).GetCell(0).NumericCellValue, hoja.GetRow(2).GetCell(0).NumericCellValue})

        ' With no selection mode there is no selection column.
        campo.ModoSeleccion = eCampoFormularioModoSeleccion.sinseleccion
        ' The same exporter also follows a changed ModoSeleccion.
        Assert.Equal({"Articulo"}, Textos(Exportar(x).GetRow(0)))
    End Sub

    <Fact>
    Public Sub CrearWorkBook_DosVecesEmpiezaCadaHojaEnLaFilaCero()
        Dim x As c2ExcelNPOI = ExportadorDeUnTornillo()
        Exportar(x)

        ' Had the second run kept writing after the first one's rows, LastRowNum would be 3, not
        ' 1.
        Dim hoja As ISheet = Exportar(x)

        Assert.Equal({"Articulo"}, Textos(hoja.GetRow(0)))
        Assert.Equal(1, hoja.LastRowNum)
    End Sub

    <Fact>
    Public Sub WriteToFile_EscribeElXlsxOInformaDelError()
        Dim x As c2ExcelNPOI = ExportadorDeUnTornillo()
        Exportar(x)
        ' A Guid name keeps concurrent test runs from sharing a file.
        Dim ruta As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString & ".xlsx")

        Assert.True(x.WriteToFile(ruta))
        Using f As FileStream = File.OpenRead(ruta)
            Assert.Equal("Tornillo", New XSSFWorkbook(f).GetSheet("Hoja 1").GetRow(1).GetCell(0).StringCellValue)
        End Using
        File.Delete(ruta)
        ' After the delete the path does not exist, so the folder is missing; the write must fail
        ' with False, not throw.
        Assert.False(x.WriteToFile(Path.Combine(ruta, "no", "existe.xlsx")))
    End Sub

    <Fact>
    Public Sub Inicializar_DaUnLibroEnBlancoConSusEstilos()
        ' The base class needs only the session, and after Inicializar it has a sheet named "Hoja
        ' 1" and its cell styles.
        Dim x As New c2ExcelNPOI_Base(com)
        x.Inicializar()
        Dim celda As ICell = x.Sheet.CreateRow(0).CreateCell(0)
        celda.CellStyle = x.DateCellStyle
        celda.CellStyle.DataFormat = x.CreateDataFormat.GetFormat("dd/mm/yyyy")
        celda.SetCellValue(New DateTime(2026, 12, 16))
        x.Sheet.GetRow(0).CreateCell(1).CellStyle = x.HeaderCellStyle
        Dim ruta As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString & ".xlsx")

        Assert.True(x.WriteToFile(ruta))
        Using f As FileStream = File.OpenRead(ruta)
            Dim fila As IRow = New XSSFWorkbook(f).GetSheet("Hoja 1").GetRow(0)
            Assert.Equal(New DateTime(2026, 12, 16), fila.GetCell(0).DateCellValue.Value)
            Assert.True(fila.GetCell(1).CellStyle.GetFont(fila.Sheet.Workbook).IsBold)
        End Using
        File.Delete(ruta)
        Assert.NotSame(x.GenericCellStyle, x.LTextCellStyle)
        ' The styles are distinct objects, and repeated reads of a style give the same object.
        Assert.Same(x.SelectionCellStyle, x.SelectionCellStyle)
    End Sub

    <Fact>
    Public Sub Cabeceras_TituloDeLaColumnaODeSuCampoTraducido()
        com.Palabras("Cantidad") = "Quantity"
        ' The headers follow the DataTable's column order. "Importe|Total" shows only the text
        ' after the bar, and "Fecha___Alta_X" loses its underscores.
        dt.Columns.Add("Importe|Total")
        dt.Columns.Add("Fecha___Alta_X")
        ' The field's title wins over its column name: its icon is cut off at µ, and "Cantidad" is
        ' translated to "Quantity".
        Columna("Cantidad", eTipoCampoformulario.Numerico).Titulo = "ok.pngµCantidad"

        Assert.Equal({"Total", "FechaAltaX", "Quantity"}, Textos(Exportar().GetRow(0)))
    End Sub

    <Fact>
    Public Sub Columnas_OcultasYBotonerasSeDejanFuera()
        Columna("Coste", eTipoCampoformulario.NumericoDecimales).Visible_En_Exportacion_Excel = False
        Columna("Botones", eTipoCampoformulario.BarraAjax)
        Columna("Articulo", eTipoCampoformulario.Texto)
        ' The values follow the column order, so "0,05" and "" belong to the two columns that are
        ' left out.
        dt.Rows.Add(1, "0,05", "", "Tornillo")

        Dim hoja As ISheet = Exportar()

        Assert.Equal({"Articulo"}, Textos(hoja.GetRow(0)))
        Assert.Equal({"Tornillo"}, Textos(hoja.GetRow(1)))
    End Sub

    <Fact>
    Public Sub Numeros_ConCONFIG_CULTURA_TipadosConFormato()
        Columna("Precio", eTipoCampoformulario.NumericoDecimales, GetType(Decimal)).Decimales = 2
        ' numerictxt on the field writes its number as a text cell, "1200", instead of a numeric
        ' one.
        Columna("Cantidad", eTipoCampoformulario.Numerico, GetType(Integer)).PropiedadesAvanzadas("numerictxt") = "1"
        dt.Rows.Add(1, 1234.5D, 1200)
        ' An empty decimal still gives a numeric cell, holding 0.
        dt.Rows.Add(2, DBNull.Value, 3)

        Dim hoja As ISheet = Exportar()

        Assert.Equal(1234.5, hoja.GetRow(1).GetCell(0).NumericCellValue)
        Assert.Equal("#,##0.00", hoja.GetRow(1).GetCell(0).CellStyle.GetDataFormatString)
        Assert.Equal(0.0, hoja.GetRow(2).GetCell(0).NumericCellValue)
        Assert.Equal(CellType.String, hoja.GetRow(1).GetCell(1).CellType)
        Assert.Equal("1200", hoja.GetRow(1).GetCell(1).StringCellValue)
    End Sub

    <Fact>
    Public Sub Numeros_SinCONFIG_CULTURA_TextoConLosSeparadoresCambiados()
        com.Configuracion("CONFIG_CULTURA") = "0"
        com.Configuracion("CONFIG_EXPORT_CAMPOFORM_SEPARADORMILES") = "."
        com.Configuracion("CONFIG_EXPORT_CAMPOFORM_SEPARADORDECIMAL") = ","
        com.Configuracion("CONFIG_EXPORT_XLS_SEPARADORMILES") = ","
        ' The value is read with the CAMPOFORM separators and written with the XLS ones: "1.234,5"
        ' becomes "1,234.5", and "1.200" becomes "1,200".
        com.Configuracion("CONFIG_EXPORT_XLS_SEPARADORDECIMAL") = "."
        Columna("Precio", eTipoCampoformulario.NumericoDecimales)
        Columna("Cantidad", eTipoCampoformulario.Numerico)
        dt.Rows.Add(1, "1.234,5", "1.200")

        Dim hoja As ISheet = Exportar()

        Assert.Equal({"1,234.5", "1,200"}, Textos(hoja.GetRow(1)))
        Assert.Equal(CellType.String, hoja.GetRow(1).GetCell(0).CellType)
    End Sub

    <Fact>
    Public Sub FechasYHoras_ConElFormatoDelUsuarioYEnSuZonaHoraria()
        ' user_timezone is set on the subform field, not on the column's field. With it on, 10:00
        ' UTC in summer reads 12:00, because Madrid is then two hours ahead.
        campo.PropiedadesAvanzadas("user_timezone") = "1"
        com.MiEmpleadoObject.TimeZone = "Europe/Madrid"
        Columna("Alta", eTipoCampoformulario.FechaHora, GetType(DateTime))
        Columna("Hora", eTipoCampoformulario.Hora, GetType(TimeSpan))
        dt.Rows.Add(1, New DateTime(2026, 7, 1, 10, 0, 0), New TimeSpan(18, 30, 0))
        dt.Rows.Add(2, DBNull.Value, DBNull.Value)

        Dim hoja As ISheet = Exportar()

        Assert.Equal(New DateTime(2026, 7, 1, 12, 0, 0), hoja.GetRow(1).GetCell(0).DateCellValue.Value)
        Assert.Equal("dd/mm/yyyy hh:mm", hoja.GetRow(1).GetCell(0).CellStyle.GetDataFormatString)
        ' A time is stored as a fraction of a day: 18:30 is 18.5/24, about 0.7708.
        Assert.Equal(18.5 / 24, hoja.GetRow(1).GetCell(1).NumericCellValue, 9)
        Assert.Equal("hh:mm", hoja.GetRow(1).GetCell(1).CellStyle.GetDataFormatString)
        ' Empty date and time values give blank cells.
        Assert.Equal({CellType.Blank, CellType.Blank}, {hoja.GetRow(2).GetCell(0).CellType, hoja.GetRow(2).GetCell(1).CellType})
    End Sub

    <Fact>
    Public Sub Textos_SinSusMarcasYTraducidos()
        com.Palabras("True") = "Sí"
        Columna("Activo", eTipoCampoformulario.LogicoSiNo)
        Columna("Nota", eTipoCampoformulario.HTML)
        Columna("Ciudad", eTipoCampoformulario.ComboSimple)
        ' "ok.pngµTrue" loses its icon and is translated, the HTML text loses both markers but
        ' keeps its tags, and "12§Madrid" keeps only what comes after §.
        dt.Rows.Add(1, "ok.pngµTrue", "¶¬<b>hola</b>", "12§Madrid")

        Assert.Equal({"Sí", "<b>hola</b>", "Madrid"}, Textos(Exportar().GetRow(1)))
    End Sub
End Class
