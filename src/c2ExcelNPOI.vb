' Builds an XLSX workbook with one sheet from the rows of pSel: a header row first, then one data
' row per distinct row id, then a pass that sets each column's width. CrearCabecerasParacolumnas
' fills ListaCamposXColumna with one descriptor per output column, and CrearRowDeDeDatos and the
' width pass read that list in the same order, so the header must be built before any data row.
' ContRows and ContCols are shared cursors for the next row and next cell. Each data cell goes
' through pAuxRellenarCelda, which picks a fill routine by field type; that routine stores the
' cell style in the column descriptor the first time and reuses it for the rest of the column.
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports NPOI.XSSF.Util
Imports NPOI.Util
Imports NPOI.HSSF.Util
Imports _Apunte
Imports _Comunes


Public Class c2ExcelNPOI
    Inherits c2ExcelNPOI_Base

    ''' <summary>
    ''' Describes one output column. Tipo 1 marks the leading selection column and 0 a data column.
    ''' Style, Df and sDf are filled on the first cell written and reused for the rest of the
    ''' column. width is filled in by the text routines and read by the width pass in CrearWorkBook.
    ''' </summary>
    Public Class cCampoColumna
        Public Tipo As Integer = 0
        Public campo As cCatalogProcesoCampo
        Public columna As DataColumn
        Public indiceColumna As Integer = -1
        Public Style As XSSFCellStyle = Nothing
        Public Df As XSSFDataFormat = Nothing
        Public sDf As Short
        Public width As Integer = -1
    End Class

    Protected pSel As cSelect_ = Nothing
    ''' <summary>
    ''' Entries are in the same order as the sheet's columns, so an entry's position here is its
    ''' column index.
    ''' </summary>
    Protected ListaCamposXColumna As New ArrayList

    Protected pCampoForm As cCatalogProcesoCampo_Formulario
    Protected ReadOnly Property CampoForm As cCatalogProcesoCampo_Formulario
        Get
            Return pCampoForm
        End Get
    End Property

    Public Sub New(ByVal aCampo As cCatalogProcesoCampo_Formulario, ByVal aSel As cSelect_)
        MyBase.New(aCampo.MiCom)
        pCampoForm = aCampo
        pSel = aSel
    End Sub

    Protected ReadOnly Property DatoForm As cDatoProcesoFormulario
        Get
            Return If(pCampoForm Is Nothing, Nothing, pCampoForm.MiDatoProcesoFormulario)
        End Get
    End Property

    Protected ReadOnly Property Seleccionable As Boolean
        Get
            ' Only these two selection modes add the 0/1 selection column and load the selected
            ' ids.
            Return If(pCampoForm Is Nothing, False, (pCampoForm.ModoSeleccion = eCampoFormularioModoSeleccion.columnasaexcel Or pCampoForm.ModoSeleccion = eCampoFormularioModoSeleccion.soloconteoxfilasseleccionadas))
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds all state from scratch on each call, so the same instance can produce a new
    ''' workbook. Any exception is reported through TrataError and gives False, leaving whatever was
    ''' already written in the sheet.
    ''' </summary>
    Public Overrides Function CrearWorkBook(Optional ByVal obtenerSeleccionados As Boolean = True) As Boolean

        Try

            'Sesión nueva
            MiWorkbook = New XSSFWorkbook
            MiSheet = MiWorkbook.CreateSheet("Hoja 1")
            ' Cell styles belong to one workbook, so the cached selection style is cleared to be
            ' made again for the new workbook.
            pSelectionCellStyle = Nothing
            ListaCamposXColumna = New ArrayList

            'Recuperar todos los datos de Ayuda
            CampoForm.AuxOmitirPadreIdEnSQLColumnas(DatoForm.IdRegistroDatos)

            Dim Columnas As ArrayList = PrepararColumnas()

            ' A cached selection set is reused only if it was loaded for the current parent record
            ' (PadreId). Otherwise it is loaded again, so a set from another record is never
            ' applied to these rows.
            If Seleccionable Then
                If DatoForm.Seleccionados Is Nothing Then
                    DatoForm.Seleccionados = CampoForm.ObtenerSeleccionados(DatoForm.IdRegistroDatos)
                Else
                    If DatoForm.Seleccionados.PadreId <> DatoForm.IdRegistroDatos Then
                        DatoForm.Seleccionados = CampoForm.ObtenerSeleccionados(DatoForm.IdRegistroDatos)
                    End If
                End If

            Else
                DatoForm.Seleccionados = Nothing
            End If

            ' Columnas is Nothing when pSel is missing or PrepararColumnas failed. The sheet then
            ' gets no header and no rows, but the width pass below still runs over the empty list.
            If Not Columnas Is Nothing Then
                pSel.MoveFirst()
                ContRows = 0
                ContCols = 0
                'cabeceras y columnas
                CrearCabecerasParacolumnas(MiSheet, Seleccionable, Columnas, NivelDeAgrupacion:=0)

                ' The column that identifies a row falls back to "Id" when the form names none.
                Dim sCampoParaColumnas As String = CampoForm.NombreIdColumnSQLObtenerDatosParaColumnas
                If cUtilCadena.IsNull(sCampoParaColumnas) Then sCampoParaColumnas = "Id"
                ' Only the first row seen for each id is written. For ids 5, 5, 7 the sheet gets
                ' two data rows, for 5 and 7.
                Dim sIdsRepetidos As New ArrayList
                pSel.MoveFirst()

                ' Both branches advance the cursor. CrearRowDeDeDatos reads the current pSel row,
                ' so each MoveNext must come after the row is written.
                Do While Not pSel.EOF
                    Dim sId As String = pSel.Campo(sCampoParaColumnas).ToString
                    If sIdsRepetidos.Contains(sId) Then
                        pSel.MoveNext()

                    Else

                        'solo cajón de sastre
                        CrearRowDeDeDatos(MiSheet, sId, False, Seleccionable, Columnas)
                        sIdsRepetidos.Add(sId)

                        pSel.MoveNext()
                    End If

                Loop

            End If

            ' iColAutoSize moves in step with ListaCamposXColumna, so each descriptor's width goes
            ' to the sheet column of the same position.
            Dim iColAutoSize As Integer = 0
            For Each col As cCampoColumna In ListaCamposXColumna
                If col.width > 0 Then
                    Dim UnidadesPorCaracter As Integer = 256
                    Dim AnchoMedioLetraArial_apx7Px As Integer = 7
                    Dim AnchoDeseado_Px As Integer = ConvertDim.Ancho2Px(col.width, MiCom)
                    ' Sheet widths are in 1/256 of a character, and a character is taken as about
                    ' 7 px. For 140 px this gives 256 * (140 / 7) = 5120, which is 20 characters.
                    ' A fractional result such as 100 / 7 is rounded when stored in the Integer.
                    Dim AnchoCalculado As Integer = UnidadesPorCaracter * (AnchoDeseado_Px / AnchoMedioLetraArial_apx7Px)
                    MiSheet.SetColumnWidth(iColAutoSize, AnchoCalculado)
                Else

                    ' Without an explicit width the column is auto-sized to its content, then
                    ' widened to the field's Width value if that number is larger.
                    MiSheet.AutoSizeColumn(iColAutoSize)
                    If Not col.campo Is Nothing Then
                        Dim wCampo As Integer = col.campo.Width
                        If wCampo > MiSheet.GetColumnWidth(iColAutoSize) Then MiSheet.SetColumnWidth(iColAutoSize, wCampo)
                    End If
                End If

                iColAutoSize += 1
            Next

            'Ya está relleno el WorkBook
            Return True

        Catch ex As Exception
            TrataError(ex, "CrearWorkBook[" & CampoForm.Nombre & "]", "", False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Gives the DataColumns to export. With no column form, every column of pSel is kept. With
    ''' one, a column is dropped only when it maps to a form field whose
    ''' Visible_En_Exportacion_Excel is false; columns that match no field are kept. Returns Nothing
    ''' if pSel is missing or on error.
    ''' </summary>
    Protected Function PrepararColumnas() As ArrayList

        Try
            If pSel Is Nothing Then
                Return Nothing

            Else
                Dim Cols As New ArrayList

                If CampoForm.FomularioParaColumnas Is Nothing Then
                    For Each col As DataColumn In pSel.DataTable.Columns
                        Cols.Add(col)
                    Next
                Else
                    For Each col As DataColumn In pSel.DataTable.Columns
                        Dim aSQLColumnasAGenerar As String = pAuxGenColumna(col.ColumnName)
                        Dim aNombreCampo As String = CampoForm.FomularioParaColumnas.NombreCampoXNombrecolumna(aSQLColumnasAGenerar)
                        If CampoForm.FomularioParaColumnas.CamposFormulario.Contains(aNombreCampo) Then
                            If CampoForm.FomularioParaColumnas.CamposFormulario(aNombreCampo).Visible_En_Exportacion_Excel Then Cols.Add(col)
                        Else
                            Cols.Add(col)
                        End If
                    Next
                End If
                Return Cols
            End If
        Catch ex As Exception
            TrataError(ex, "PrepararColumnas[" & CampoForm.Nombre & "]", "", True)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Writes the header at row ContRows and rebuilds ListaCamposXColumna, so it must run before
    ''' any CrearRowDeDeDatos call.
    ''' </summary>
    Public Function CrearCabecerasParacolumnas(ByVal aSheet As ISheet, ByVal aVerSeleccion As Boolean, ByVal Columnas As ArrayList, ByVal NivelDeAgrupacion As Integer) As IRow

        ContCols = 0
        Dim aHeaderRow As IRow = aSheet.CreateRow(ContRows)
        ContRows += 1
        ' Recorremos las columnas de la tabla a mostrar
        ListaCamposXColumna = New ArrayList
        ' The selection column comes first, with a styled but empty header cell.
        If aVerSeleccion Then
            aHeaderRow.CreateCell(ContCols).CellStyle = HeaderCellStyle
            ContCols += 1
            Dim c As New cCampoColumna
            c.Tipo = 1 'Seleccionado
            ListaCamposXColumna.Add(c)
        End If

        Dim ColumnaAnterior As DataColumn = Nothing

        For Each col As DataColumn In Columnas
            If pSel.DataTable.Columns.IndexOf(col) = 0 Then
                ColumnaAnterior = col
            Else
                ' A column captioned "R1" is exported with the first column's name, index and
                ' values. If the first column was filtered out by PrepararColumnas,
                ' ColumnaAnterior stays Nothing and the "R1" column is used as it is.
                If col.Caption = "R1" AndAlso Not ColumnaAnterior Is Nothing Then
                    col = ColumnaAnterior
                End If

                Dim sSQLColumnasAGenerar As String = pAuxGenColumna(col.ColumnName)
                Dim sTituloParaColumna As String = pAuxGenTitulo(col.ColumnName)
                Dim aCampo As cCatalogProcesoCampo = Nothing
                Dim aCampoColumna As New cCampoColumna
                aCampoColumna.columna = col
                aCampoColumna.indiceColumna = pSel.DataTable.Columns.IndexOf(col)
                If Not CampoForm.FomularioParaColumnas Is Nothing Then
                    Dim aNombreCampo As String = CampoForm.FomularioParaColumnas.NombreCampoXNombrecolumna(sSQLColumnasAGenerar)
                    If CampoForm.FomularioParaColumnas.CamposFormulario.Contains(aNombreCampo) Then
                        aCampo = CType(CampoForm.FomularioParaColumnas.CamposFormulario(aNombreCampo), cCatalogProcesoCampo)
                        sTituloParaColumna = cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, aCampo.Titulo)
                        If Not aCampo Is Nothing Then
                            aCampoColumna.campo = aCampo
                            ' A BarraAjax field gets no header cell and no descriptor, so it gets
                            ' no data cells either and the columns after it shift left.
                            If aCampo.Tipo.TipoCampo = eTipoCampoformulario.BarraAjax Then
                                'Si es una botonera, no la metemos en lo que pide el SQL para tener compatibilidad con el programador
                                Continue For
                            End If
                        End If
                    End If
                End If

                ' The title comes from pAuxGenTitulo unless a matching form field gave its own
                ' translated title.
                Dim FCell As ICell = aHeaderRow.CreateCell(ContCols)
                ContCols += 1
                FCell.CellStyle = HeaderCellStyle
                FCell.SetCellType(CellType.String)
                FCell.SetCellValue(sTituloParaColumna)
                ListaCamposXColumna.Add(aCampoColumna)

            End If
        Next

        Return aHeaderRow

    End Function

    ''' <summary>
    ''' Walks ListaCamposXColumna so each cell lines up with its header. Values come from the
    ''' current pSel row; aId is only used for the selection check.
    ''' </summary>
    Public Function CrearRowDeDeDatos(ByVal aSheet As ISheet, ByVal aId As String, ByVal aPar As Boolean, ByVal aVerSeleccion As Boolean, ByVal Columnas As ArrayList) As IRow

        ContCols = 0
        Dim aDataRow As IRow = aSheet.CreateRow(ContRows)
        ContRows += 1
        ' Recorremos las columnas de la tabla a mostrar
        For Each Ccampo As cCampoColumna In ListaCamposXColumna
            Dim FCell As ICell = aDataRow.CreateCell(ContCols)
            ' A Tipo 1 entry exists only when the selection column was added.
            ' DatoForm.Seleccionados must then be loaded, which CrearWorkBook does whenever
            ' Seleccionable is true.
            If Ccampo.Tipo = 1 Then
                Dim aSeleccionado As Boolean = DatoForm.Seleccionados.EstaSeleccionado(aId)
                'Imprimir columna de selección
                FCell.CellStyle = SelectionCellStyle
                FCell.SetCellType(CellType.Numeric)
                FCell.SetCellValue(If(aSeleccionado, 1, 0))
            Else
                pAuxRellenarCelda(FCell, Ccampo)
            End If
            ContCols += 1
        Next

        Return aDataRow

    End Function

    ''' <summary>
    ''' Chooses the fill routine from the column's form field type. Columns with no field are
    ''' written as translated text. A failure in one cell is reported and leaves that cell as
    ''' created, and the row carries on.
    ''' </summary>
    Protected Sub pAuxRellenarCelda(ByVal FCell As ICell, ByVal cc As cCampoColumna)

        Try
            If cc.campo Is Nothing Then
                pRellenarCelda_Generico(FCell, cc, True)
            Else
                Select Case cc.campo.Tipo.TipoCampo
                    Case eTipoCampoformulario.LogicoSiNo
                        pRellenarCelda_SiNo(FCell, cc)
                    Case eTipoCampoformulario.Numerico
                        ' Numeric fields with the "numerictxt" property are written as text, with
                        ' no number format.
                        If cc.campo.PropiedadesAvanzadas.ItemValueBool("numerictxt", False) Then
                            pRellenarCelda_Generico(FCell, cc, True)
                        Else
                            ' With CONFIG_CULTURA enabled, numbers are stored as real numeric
                            ' cells with a number format. Otherwise they are written as strings
                            ' with swapped separators.
                            If MiCom.Habilitado("CONFIG_CULTURA") Then
                                pRellenarCelda_NumeroEntero(FCell, cc)
                            Else
                                pRellenarCelda_Numerico_OLDSTYLE(FCell, cc)
                            End If
                        End If
                    Case eTipoCampoformulario.NumericoDecimales
                        If MiCom.Habilitado("CONFIG_CULTURA") Then
                            pRellenarCelda_NumeroDecimal(FCell, cc)
                        Else
                            pRellenarCelda_Numerico_OLDSTYLE(FCell, cc)
                        End If
                    Case eTipoCampoformulario.TextoLargo, eTipoCampoformulario.HTML
                        pRellenarCelda_TextoLargo(FCell, cc)
                    Case eTipoCampoformulario.IP, eTipoCampoformulario.ComboEditable, eTipoCampoformulario.Texto, eTipoCampoformulario.Clave
                        pRellenarCelda_Texto(FCell, cc)
                    Case eTipoCampoformulario.Fecha, eTipoCampoformulario.FechaHora, eTipoCampoformulario.FechaHoraSegundos
                        pRellenarCelda_Fecha_Con_formato(FCell, cc)
                    Case eTipoCampoformulario.Hora
                        pRellenarCelda_Hora_Con_formato(FCell, cc)
                    ' These types are written as untranslated text, aligned right through the
                    ' cell's style object.
                    Case eTipoCampoformulario.ColaDerecha, eTipoCampoformulario.ComboMultiple, eTipoCampoformulario.ComboSimple, eTipoCampoformulario.ComboSimpleMenu
                        pRellenarCelda_Generico(FCell, cc, False)
                        FCell.CellStyle.Alignment = HorizontalAlignment.Right
                    Case eTipoCampoformulario.Web
                        pRellenarCelda_Web(FCell, cc)
                    Case eTipoCampoformulario.Mail
                        pRellenarCelda_Mail(FCell, cc)
                    Case Else

                        pRellenarCelda_Generico(FCell, cc, False)
                End Select
            End If
        Catch ex As Exception
            TrataError(ex, "pAuxRellenarCelda[" & CampoForm.MiFormulario.Nombre & "." & cc.campo.Nombre & "]", "", False)
        End Try


    End Sub

    ''' <summary>
    ''' Writes the number as a string, changing the form's separators into the export's.
    ''' Placeholders are used so the two swaps can't clash. If the form uses "." for thousands and
    ''' "," for decimals and the export uses the opposite, "1.234,5" becomes "1,234.5"; swapping
    ''' directly would turn both marks into the same character.
    ''' </summary>
    Protected Sub pRellenarCelda_Numerico_OLDSTYLE(ByVal FCell As ICell, ByVal cc As cCampoColumna)

        Dim aSepDeccXls As String = MiCom.Get_ConfigValue2("CONFIG_EXPORT_XLS_SEPARADORDECIMAL")
        Dim aSepMilesXls As String = MiCom.Get_ConfigValue2("CONFIG_EXPORT_XLS_SEPARADORMILES")
        Dim aSepDeccCamf As String = MiCom.Get_ConfigValue2("CONFIG_EXPORT_CAMPOFORM_SEPARADORDECIMAL")
        Dim aSepMilesCamf As String = MiCom.Get_ConfigValue2("CONFIG_EXPORT_CAMPOFORM_SEPARADORMILES")

        Dim sValor As String = pSel.CampoSiExiste(cc.indiceColumna, String.Empty).ToString
        sValor = cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(sValor)
        sValor = cUtilCaracteresEspeciales.ExtraerValorParaTablaCamposFormularios(sValor)

        sValor = sValor.Replace(aSepMilesCamf, "[%*SEpMileS*%]")
        sValor = sValor.Replace(aSepDeccCamf, "[%*SEpDeccS*%]")
        sValor = sValor.Replace("[%*SEpMileS*%]", aSepMilesXls)
        sValor = sValor.Replace("[%*SEpDeccS*%]", aSepDeccXls)


        If cc.Style Is Nothing Then cc.Style = NumericCellStyle
        FCell.CellStyle = cc.Style
        ' The value stays a string, so the cell holds text and not a number.
        FCell.SetCellValue(sValor)


    End Sub

    Protected Sub pRellenarCelda_Web(ByVal FCell As ICell, ByVal cc As cCampoColumna)
        pRellenarCelda_Texto(FCell, cc)
    End Sub

    Protected Sub pRellenarCelda_Mail(ByVal FCell As ICell, ByVal cc As cCampoColumna)
        pRellenarCelda_Texto(FCell, cc)
    End Sub

    ''' <summary>
    ''' Grupo_Icono_Idioma splits the raw value into an icon part and a text part, and only the text
    ''' part is written. The column's width is taken from the field's Width the first time a cell is
    ''' filled.
    ''' </summary>
    Protected Sub pRellenarCelda_Texto(ByVal FCell As ICell, ByVal cc As cCampoColumna)
        Try
            Dim icoString As String = String.Empty
            Dim sValor As String = String.Empty

            Dim valor As String = pSel.CampoSiExiste(cc.indiceColumna, String.Empty).ToString.Trim
            If cUtilCadena.IsNull(valor) Then valor = String.Empty
            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, valor, icoString, sValor)

            'Ancho
            If cc.width <= 0 AndAlso Not cc.campo Is Nothing Then cc.width = cc.campo.Width

            'Estilo
            If cc.Style Is Nothing Then cc.Style = GenericCellStyle
            FCell.CellStyle = cc.Style
            ' Wrapping is set on the style object shared by the whole column.
            FCell.CellStyle.WrapText = True 'adaptar a los µgrupos

            FCell.SetCellType(CellType.String)
            FCell.SetCellValue(sValor)
        Catch ex As Exception
            TrataError(ex, "pRellenarCelda_Texto[" & CampoForm.MiFormulario.Nombre & "." & cc.campo.Nombre & "]", "", False)
        End Try

    End Sub

    ''' <summary>
    ''' Works like pRellenarCelda_Texto, but first removes the HTML markers from the text.
    ''' </summary>
    Protected Sub pRellenarCelda_TextoLargo(ByVal FCell As ICell, ByVal cc As cCampoColumna)
        Try
            Dim icoString As String = String.Empty
            Dim sValor As String = String.Empty
            Dim valor As String = pSel.CampoSiExiste(cc.indiceColumna, String.Empty).ToString.Trim
            If cUtilCadena.IsNull(valor) Then valor = String.Empty
            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, valor, icoString, sValor)

            ' The JPLAN marker is removed wherever it appears.
            If sValor.Contains(cUtilCaracteresEspeciales.INDICADOR_CODIGOHTML_JPLAN) Then
                sValor = sValor.Replace(cUtilCaracteresEspeciales.INDICADOR_CODIGOHTML_JPLAN, "")
            End If

            ' The NET marker is removed only at the start, by dropping the first character of the
            ' trimmed text.
            If sValor.Trim.StartsWith(cUtilCaracteresEspeciales.INDICADOR_CODIGOHTML_NET) Then
                sValor = sValor.Trim.Substring(1)
            End If

            'Ancho
            If cc.width <= 0 AndAlso Not cc.campo Is Nothing Then cc.width = cc.campo.Width


            'Estilo
            If cc.Style Is Nothing Then cc.Style = LTextCellStyle
            FCell.CellStyle = cc.Style

            FCell.CellStyle.WrapText = True
            FCell.SetCellType(CellType.String)
            FCell.SetCellValue(sValor)
        Catch ex As Exception
            TrataError(ex, "pRellenarCelda_TextoLargo[" & CampoForm.MiFormulario.Nombre & "." & cc.campo.Nombre & "]", "", False)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the translated text of the yes/no value as a string, with the boolean style.
    ''' </summary>
    Protected Sub pRellenarCelda_SiNo(ByVal FCell As ICell, ByVal cc As cCampoColumna)
        Dim icoString As String = String.Empty
        Dim sValor As String = String.Empty
        Dim valor As String = pSel.CampoSiExiste(cc.indiceColumna, String.Empty).ToString.Trim
        cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, valor, icoString, sValor)
        If cc.Style Is Nothing Then cc.Style = BooleanCellStyle
        FCell.CellStyle = cc.Style
        FCell.SetCellValue(sValor)
    End Sub

    ''' <summary>
    ''' The format index for "#,##0" is made once per column and kept in sDf, then set on every cell
    ''' of that column.
    ''' </summary>
    Protected Sub pRellenarCelda_NumeroEntero(ByVal FCell As ICell, ByVal cc As cCampoColumna)
        If cc.Style Is Nothing Then cc.Style = NumericCellStyle
        FCell.CellStyle = cc.Style
        If cc.campo.PropiedadesAvanzadas.ItemValueBool("numerictxt", False) Then
            FCell.SetCellType(CellType.String)

        ElseIf MiCom.Habilitado("CONFIG_CULTURA") Then

            FCell.SetCellType(CellType.Numeric)
            If cc.Df Is Nothing Then
                cc.Df = CType(MiWorkbook.CreateDataFormat, XSSFDataFormat)
                cc.sDf = cc.Df.GetFormat("#,##0")
            End If
            FCell.CellStyle.DataFormat = cc.sDf

        End If
        ' The value also goes into the field's MiDatoProceso.ObjValor. CLng rounds halves to the
        ' even number, so 2.5 gives 2, and a missing value (Nothing) gives 0.
        cc.campo.MiDatoProceso.ObjValor = pSel.CampoNumSiExiste(cc.indiceColumna, Nothing)
        FCell.SetCellValue(CLng(cc.campo.MiDatoProceso.ObjValor))
    End Sub

    ''' <summary>
    ''' The number format gets one zero per decimal place: Decimales = 2 gives "#,##0.00", and 0
    ''' gives "#,##0".
    ''' </summary>
    Protected Sub pRellenarCelda_NumeroDecimal(ByVal FCell As ICell, ByVal cc As cCampoColumna)
        If cc.Style Is Nothing Then cc.Style = NumericCellStyle
        FCell.CellStyle = cc.Style
        If MiCom.Habilitado("CONFIG_CULTURA") Then
            FCell.SetCellType(CellType.Numeric)
            If cc.Df Is Nothing Then
                cc.Df = CType(MiWorkbook.CreateDataFormat, XSSFDataFormat)
                Dim sFormato As String = "#,##0"
                ' The format is chosen once per column, when Df is first made, so it comes from
                ' the field's Decimales at that point.
                If cc.campo.Decimales > 0 Then sFormato &= "." & String.Empty.PadLeft(cc.campo.Decimales, "0"c)
                cc.sDf = cc.Df.GetFormat(sFormato)
            End If
            FCell.CellStyle.DataFormat = cc.sDf
        End If
        cc.campo.MiDatoProceso.ObjValor = pSel.CampoNumSiExiste(cc.indiceColumna, Nothing)
        FCell.SetCellValue(CDbl(cc.campo.MiDatoProceso.ObjValor))
    End Sub


    ''' <summary>
    ''' With CONFIG_CULTURA enabled, dates are written as numeric cells with the format for the
    ''' field's type. Otherwise they go through the generic text path.
    ''' </summary>
    Protected Sub pRellenarCelda_Fecha_Con_formato(ByVal FCell As ICell, ByVal cc As cCampoColumna)
        If MiCom.Habilitado("CONFIG_CULTURA") Then
            If cc.Style Is Nothing Then cc.Style = DateCellStyle
            FCell.CellStyle = cc.Style
            FCell.SetCellType(CellType.Numeric)
            Dim cdff As XSSFDataFormat = CType(MiWorkbook.CreateDataFormat, XSSFDataFormat)
            Dim sFormato As String = Nothing
            If cc.campo.Tipo.TipoCampo = eTipoCampoformulario.Fecha Then
                sFormato = MiCom.FormatoFecha

            ElseIf cc.campo.Tipo.TipoCampo = eTipoCampoformulario.FechaHora Then
                sFormato = MiCom.FormatoFechaHora

            ElseIf cc.campo.Tipo.TipoCampo = eTipoCampoformulario.FechaHoraSegundos Then
                sFormato = MiCom.FormatoFechaHoraSegundos
            Else
                sFormato = MiCom.FormatoFechaHora
            End If
            FCell.CellStyle.DataFormat = cdff.GetFormat(sFormato)
            ' A value is written only if the read gives a cCIBFechaBase that is not empty. In any
            ' other case the cell keeps the date style but stays blank.
            cc.campo.MiDatoProceso.ObjValor = pSel.CampoFechaSiExiste(cc.indiceColumna, Nothing)

            ' When the form's "user_timezone" property is set, the date is first moved into the
            ' employee's time zone.
            If TypeOf cc.campo.MiDatoProceso.ObjValor Is cCIBFechaBase Then
                Dim f As cCIBFechaBase = CType(cc.campo.MiDatoProceso.ObjValor, cCIBFechaBase)

                'Conversión a la TimeZone del Empleado

                Dim bConvertirTimeZoneEmpleado As Boolean = CampoForm.PropiedadesAvanzadas.ItemValueBool("user_timezone", False)
                If bConvertirTimeZoneEmpleado = True Then f.ConvertToTimeZone(MiCom.MiEmpleadoObject.TimeZone)

                If Not f.IsNothing Then _
                    FCell.SetCellValue(f.Fecha)
            End If
            Return
        Else
            pRellenarCelda_Generico(FCell, cc, False)
        End If
    End Sub

    ''' <summary>
    ''' The date style is set first, so when CONFIG_CULTURA is disabled the generic path keeps
    ''' DateCellStyle, because it only sets a style when none is present.
    ''' </summary>
    Protected Sub pRellenarCelda_Hora_Con_formato(ByVal FCell As ICell, ByVal cc As cCampoColumna)

        If cc.Style Is Nothing Then cc.Style = DateCellStyle
        FCell.CellStyle = cc.Style

        If MiCom.Habilitado("CONFIG_CULTURA") Then
            FCell.SetCellType(CellType.Numeric)
            Dim cdff As XSSFDataFormat = CType(MiWorkbook.CreateDataFormat, XSSFDataFormat)
            FCell.CellStyle.DataFormat = cdff.GetFormat(MiCom.FormatoHora)
            cc.campo.MiDatoProceso.ObjValor = pSel.CampoNumSiExiste(cc.indiceColumna, Nothing)
            If TypeOf cc.campo.MiDatoProceso.ObjValor Is cCIBHora Then
                Dim f As cCIBHora = CType(cc.campo.MiDatoProceso.ObjValor, cCIBHora)
                ' Spreadsheet times are fractions of a day, and seconds are ignored. For 14:30
                ' this is 14/24 + 30/60/24 = 0.6042. If the value is not a cCIBHora, the cell
                ' stays blank.
                FCell.SetCellValue(CDbl(CDec(f.Hora) / 24 + CDec(f.Minuto) / 60 / 24))
                Return
            End If
        Else
            pRellenarCelda_Generico(FCell, cc, False)
        End If
    End Sub

    ''' <summary>
    ''' Writes the cell value as a string. traducir chooses whether the value is first split into
    ''' icon and translated text, or used as it is.
    ''' </summary>
    Protected Sub pRellenarCelda_Generico(ByVal FCell As ICell, ByVal cc As cCampoColumna, ByVal traducir As Boolean)

        Try


            Dim icoString As String = String.Empty
            Dim sValor As String = String.Empty
            Dim valor As String = pSel.CampoSiExiste(cc.indiceColumna, String.Empty).ToString.Trim
            If cUtilCadena.IsNull(valor) Then valor = String.Empty
            If traducir Then
                cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, valor, icoString, sValor)
            Else
                sValor = valor
            End If
            ' The icon marker is always removed and the form value is extracted, whichever branch
            ' ran above.
            sValor = cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(sValor)
            sValor = cUtilCaracteresEspeciales.ExtraerValorParaTablaCamposFormularios(sValor)

            'Estilo
            If cc.Style Is Nothing Then cc.Style = GenericCellStyle
            FCell.CellStyle = cc.Style
            FCell.SetCellValue(sValor)
        Catch ex As Exception
            TrataError(ex, "pRellenarCelda_Generico[" & CampoForm.MiFormulario.Nombre & "." & cc.campo.Nombre & "]", "", False)
        End Try

    End Sub

End Class
