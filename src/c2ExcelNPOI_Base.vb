' Builds an .xlsx workbook in memory with NPOI and writes it to disk. Inicializar must run first:
' it creates the workbook and its single sheet, and every style property and CreateDataFormat read
' MiWorkbook, which stays Nothing until then. Each style property starts from pGenerarEstiloBasico
' and then adjusts alignment, borders, fill or font. The two pAux helpers split "column|title"
' strings into a column part and a translated title. WriteToFile saves whatever the workbook
' holds, and CrearWorkBook is the overridable entry point for filling it.
Imports System.IO
Imports NPOI.XSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports _Apunte
Imports _Comunes
Public Class c2ExcelNPOI_Base : Inherits cClaseBaseConCCom

	Public MiWorkbook As XSSFWorkbook = Nothing
	Public MiSheet As ISheet = Nothing

	''' <summary>
	''' Cache behind SelectionCellStyle; it stays Nothing until that property is first read.
	''' </summary>
	Protected pSelectionCellStyle As XSSFCellStyle = Nothing

	Protected ContRows As Integer = 0
	Protected ContCols As Integer = 0

	Sub New(ByVal aCom As cComunArea)
		MyBase.New(aCom)
	End Sub
	'-------------------------------------------------------------------
	Public Sub Inicializar()
		MiWorkbook = New XSSFWorkbook
		' The sheet name is fixed; calling Inicializar again replaces both the workbook and the
		' sheet, dropping anything written to the earlier ones.
		MiSheet = Me.MiWorkbook.CreateSheet("Hoja 1")

	End Sub
	'-------------------------------------------------------------------
	Public ReadOnly Property Workbook As XSSFWorkbook
		Get
			Return MiWorkbook
		End Get
	End Property
	'-------------------------------------------------------------------
	Public ReadOnly Property Sheet As ISheet
		Get
			Return MiSheet
		End Get
	End Property
	'-------------------------------------------------------------------
	Public ReadOnly Property CreateDataFormat As IDataFormat
		Get
			' Each read asks the workbook for its data-format table, from which format indexes for
			' number or date cells are obtained.
			Return MiWorkbook.CreateDataFormat()
		End Get
	End Property
	'-------------------------------------------------------------------
#Region "Areas comunes para definir los estilos de las Cell"
	'-------------------------------------------------------------------
	Protected Overridable Function pGenerarEstiloBasico() As XSSFCellStyle
		Dim Resul As XSSFCellStyle
		' CreateCellStyle registers a new style in the workbook, so every read of a style property
		' below adds one more style rather than reusing an earlier one.
		Resul = MiWorkbook.CreateCellStyle
		Resul.Alignment = HorizontalAlignment.Left
		Resul.VerticalAlignment = VerticalAlignment.Top
		Resul.WrapText = True
		Resul.BorderLeft = BorderStyle.Thin
		Resul.BorderTop = BorderStyle.Thin
		Resul.BorderRight = BorderStyle.Thin
		Resul.BorderBottom = BorderStyle.Thin

		Return Resul
	End Function
	'-------------------------------------------------------------------
	Public ReadOnly Property GenericCellStyle As XSSFCellStyle
		Get
			Return pGenerarEstiloBasico()
		End Get
	End Property
	'-------------------------------------------------------------------
	Public ReadOnly Property HeaderCellStyle As XSSFCellStyle
		Get
			Dim Resul As XSSFCellStyle
			'se parte del estilo basico y se hacen modificaciones
			Resul = pGenerarEstiloBasico()
			Resul.BorderLeft = BorderStyle.Medium
			Resul.BorderTop = BorderStyle.Medium
			Resul.BorderRight = BorderStyle.Medium
			Resul.BorderBottom = BorderStyle.Medium
			'
			Resul.Alignment = HorizontalAlignment.Center
			Resul.FillForegroundColor = IndexedColors.Grey25Percent.Index
			' Both the colour and the solid pattern are needed; a foreground colour with no fill
			' pattern does not show in the cell.
			Resul.FillPattern = FillPattern.SolidForeground
			'
			Dim miFont As IFont = MiWorkbook.CreateFont()
			miFont.Boldweight = FontBoldWeight.Bold
			Resul.SetFont(miFont)

			Return Resul
		End Get
	End Property
	'-------------------------------------------------------------------
	Public ReadOnly Property SelectionCellStyle As XSSFCellStyle
		Get
			' Only this style is cached: the first read creates a centred Boolean style, and later
			' reads return that same object.
			If pSelectionCellStyle Is Nothing Then
				pSelectionCellStyle = BooleanCellStyle
			End If
			Return pSelectionCellStyle
		End Get
	End Property
	'-------------------------------------------------------------------
	Public ReadOnly Property NumericCellStyle As XSSFCellStyle
		Get
			Dim Resul As XSSFCellStyle
			'se parte del estilo basico y se hacen modificaciones
			Resul = pGenerarEstiloBasico()
			' Numbers align right; DateCellStyle does the same, and LTextCellStyle is identical to
			' GenericCellStyle.
			Resul.Alignment = HorizontalAlignment.Right

			Return Resul
		End Get
	End Property
	'-------------------------------------------------------------------
	Public ReadOnly Property BooleanCellStyle As XSSFCellStyle
		Get
			Dim Resul As XSSFCellStyle
			'se parte del estilo basico y se hacen modificaciones
			Resul = pGenerarEstiloBasico()
			Resul.Alignment = HorizontalAlignment.Center

			Return Resul
		End Get
	End Property
	'-------------------------------------------------------------------
	Public ReadOnly Property LTextCellStyle As XSSFCellStyle
		Get
			Return pGenerarEstiloBasico()
		End Get
	End Property
	'-------------------------------------------------------------------
	Public ReadOnly Property DateCellStyle As XSSFCellStyle
		Get
			Dim Resul As XSSFCellStyle
			'se parte del estilo basico y se hacen modificaciones
			Resul = pGenerarEstiloBasico()
			Resul.Alignment = HorizontalAlignment.Right

			Return Resul
		End Get
	End Property
	'-------------------------------------------------------------------
#End Region
	'-------------------------------------------------------------------
	Protected Function pAuxGenColumna(ByVal Cad As String) As String
		Dim Resul As String
		Dim Partes() As String = cUtilCadena.Split(Cad, "|")
		' With "Importe|Total" the column is "Importe"; with no "|", or with more than one, the
		' whole string is returned unchanged.
		If Partes.Length = 2 Then
			Resul = Partes(0)
		Else
			Resul = Cad
		End If
		Return Resul
	End Function
	'-------------------------------------------------------------------
	Protected Function pAuxGenTitulo(ByVal Cad As String) As String
		Dim Resul As String = String.Empty
		Dim Partes() As String = cUtilCadena.Split(Cad, "|")
		If Partes.Length = 2 Then
			Resul = Partes(1)
		Else
			Resul = Cad
		End If
		' Example: "x|Fecha___Alta" gives "Fecha___Alta", which holds "___", so every underscore
		' goes and "FechaAlta" is passed on; a single "_" in "Fecha_Alta" is kept.
		If Resul.Contains("___") Then
			Resul = Resul.Replace("_", "")
		End If
		' The chosen text goes through MiCom.GetWord before being returned, so the title is not
		' the raw string.
		Return MiCom.GetWord(Resul, Nothing)
	End Function
	'-------------------------------------------------------------------
	Public Overridable Function WriteToFile(ByVal Ruta As String) As Boolean
		Dim Fichero As FileStream = Nothing
		Try
			' File.Create overwrites any existing file at Ruta.
			Fichero = File.Create(Ruta)
			Me.MiWorkbook.Write(Fichero)
			Return True

		Catch ex As System.Exception
			' Failures from creating or writing the file go to TrataError and are reported as
			' False instead of being thrown.
			TrataError(ex, "WriteToFile", "", False)
			Return False

		Finally
			' Fichero is Nothing when File.Create itself failed, so only an opened stream is
			' closed; this Finally runs after either Return.
			If Fichero IsNot Nothing Then
				Fichero.Close()
			End If
		End Try
	End Function
	'-------------------------------------------------------------------
	Public Overridable Function CrearWorkBook(Optional ByVal obtenerSeleccionados As Boolean = True) As Boolean
		' At this level nothing is built and False is returned; the optional flag is not read
		' here.
		Return False
	End Function
End Class
