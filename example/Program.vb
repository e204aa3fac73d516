' The caller's part: a session, a subform field over a form of several field types, its
' records and a selection, then the export to the .xlsx named on the command line.
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim com As New cComunArea
        ' With CONFIG_CULTURA on, the tests expect numbers as numeric cells; with it off, they
        ' come out as text with the configured separators swapped.
        com.Configuracion("CONFIG_CULTURA") = "1"
        ' LogicoSiNo values are stored as the text True or False, and the sheet shows their word
        ' from Palabras, so Activo reads Sí or No.
        com.Palabras("True") = "Sí"
        com.Palabras("False") = "No"
        com.MiEmpleadoObject.TimeZone = "Europe/Madrid"

        Dim pedido As New cCatalogFormulario("Pedido")
        Dim lineas As New cCatalogFormulario("Lineas")
        ' Each field adds itself to lineas under its name, which is also its NombreColumna, so the
        ' name must match a DataTable column and must not repeat in the form.
        Dim articulo As New cCatalogProcesoCampo(com, lineas, "Articulo", eTipoCampoformulario.Texto) With {.Titulo = "Artículo", .Width = 140}
        Dim cantidad As New cCatalogProcesoCampo(com, lineas, "Cantidad", eTipoCampoformulario.Numerico)
        Dim precio As New cCatalogProcesoCampo(com, lineas, "Precio", eTipoCampoformulario.NumericoDecimales) With {.Decimales = 2}
        Dim entrega As New cCatalogProcesoCampo(com, lineas, "Entrega", eTipoCampoformulario.Fecha)
        Dim hora As New cCatalogProcesoCampo(com, lineas, "Hora", eTipoCampoformulario.Hora)
        Dim activo As New cCatalogProcesoCampo(com, lineas, "Activo", eTipoCampoformulario.LogicoSiNo)
        ' Coste stays in the records but gets no column in the sheet.
        Dim coste As New cCatalogProcesoCampo(com, lineas, "Coste", eTipoCampoformulario.NumericoDecimales) With {.Visible_En_Exportacion_Excel = False}

        Dim campo As New cCatalogProcesoCampo_Formulario(com, pedido, "LineasPedido", lineas)
        ' columnasaexcel adds a first, untitled column holding 1 for selected rows and 0 for the
        ' rest.
        campo.ModoSeleccion = eCampoFormularioModoSeleccion.columnasaexcel
        campo.MiDatoProcesoFormulario.IdRegistroDatos = 7
        ' The parent id 7 is looked up as the text "7", so Tuerca, whose Id is 2, is the row
        ' marked.
        campo.SeleccionadosXPadre("7") = New List(Of String) From {"2"}

        Dim dt As New DataTable
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Articulo", GetType(String))
        dt.Columns.Add("Cantidad", GetType(Integer))
        dt.Columns.Add("Precio", GetType(Decimal))
        dt.Columns.Add("Entrega", GetType(DateTime))
        dt.Columns.Add("Hora", GetType(TimeSpan))
        dt.Columns.Add("Activo", GetType(String))
        dt.Columns.Add("Coste", GetType(Decimal))
        dt.Rows.Add(1, "Tornillo", 1200, 0.15D, New DateTime(2026, 12, 1), New TimeSpan(9, 30, 0), "True", 0.05D)
        dt.Rows.Add(2, "Tuerca", 800, 0.1D, New DateTime(2026, 12, 3), New TimeSpan(18, 30, 0), "False", 0.03D)
        dt.Rows.Add(3, "Arandela", 5000, 0.02D, DBNull.Value, DBNull.Value, "True", 0.01D)

        Dim exportador As New _Utlxls.c2ExcelNPOI(campo, New cSelect_(dt))
        Dim creado As Boolean = exportador.CrearWorkBook()
        Console.WriteLine("CrearWorkBook: " & creado)
        ' A failed write gives False rather than an exception, so the exit code covers both steps.
        Dim escrito As Boolean = exportador.WriteToFile(If(args.Length > 0, args(0), "lineas.xlsx"))
        Console.WriteLine("WriteToFile: " & escrito)
        Return If(creado AndAlso escrito, 0, 1)
    End Function
End Module
