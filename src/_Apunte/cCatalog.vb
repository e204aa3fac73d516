Imports _Comunes

Namespace Global._Apunte

    Public Enum eTipoCampoformulario
        Texto
        TextoLargo
        HTML
        Clave
        IP
        Numerico
        NumericoDecimales
        LogicoSiNo
        Fecha
        FechaHora
        FechaHoraSegundos
        Hora
        ComboEditable
        ComboSimple
        ComboSimpleMenu
        ComboMultiple
        ColaDerecha
        Web
        Mail
        BarraAjax
        Formulario
    End Enum

    Public Enum eCampoFormularioModoSeleccion
        sinseleccion
        columnasaexcel
        soloconteoxfilasseleccionadas
    End Enum

    ''' <summary>A component's advanced properties, by key: "1" or "true" is on.</summary>
    Public Class cPropiedadesAvanzadas
        Inherits Dictionary(Of String, String)

        Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        Public Function ItemValueBool(ByVal aClave As String, ByVal aPorDefecto As Boolean) As Boolean
            Dim Valor As String = Nothing
            If Not TryGetValue(aClave, Valor) Then Return aPorDefecto
            Return Valor.Trim = "1" OrElse Valor.Trim.Equals("true", StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Public Class cCatalogComponentePlan
        Inherits cClaseBaseConCCom

        Public PropiedadesAvanzadas As New cPropiedadesAvanzadas

        Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub
    End Class

    Public Class cTipoCampoFormulario
        Public TipoCampo As eTipoCampoformulario
    End Class

    ''' <summary>A form: its name and its fields, by name.</summary>
    Public Class cCatalogFormulario
        Public Nombre As String
        Public CamposFormulario As New Collection

        Sub New(ByVal aNombre As String)
            Nombre = aNombre
        End Sub

        ''' <summary>The name of the field that shows the select's column aColumna, or an empty string.</summary>
        Public Function NombreCampoXNombrecolumna(ByVal aColumna As String) As String
            For Each aCampo As cCatalogProcesoCampo In CamposFormulario
                If String.Equals(aCampo.NombreColumna, aColumna, StringComparison.OrdinalIgnoreCase) Then Return aCampo.Nombre
            Next
            Return String.Empty
        End Function
    End Class

    ''' <summary>A field of a form. It joins its form's CamposFormulario when it is made.</summary>
    Public Class cCatalogProcesoCampo
        Inherits cCatalogComponentePlan

        Public Nombre As String
        Public Titulo As String
        ''' <summary>The select's column that this field shows; its name by default.</summary>
        Public NombreColumna As String
        Public Width As Integer = 0
        Public Decimales As Integer = 0
        Public Visible_En_Exportacion_Excel As Boolean = True
        Public Tipo As New cTipoCampoFormulario
        Public MiFormulario As cCatalogFormulario
        Public MiDatoProceso As cDatoProceso

        Sub New(ByVal aCom As cComunArea, ByVal aFormulario As cCatalogFormulario, ByVal aNombre As String, ByVal aTipo As eTipoCampoformulario)
            MyBase.New(aCom)
            Nombre = aNombre
            Titulo = aNombre
            NombreColumna = aNombre
            Tipo.TipoCampo = aTipo
            MiFormulario = aFormulario
            MiDatoProceso = New cDatoProceso(Me)
            aFormulario.CamposFormulario.Add(Me, aNombre)
        End Sub
    End Class

    ''' <summary>A field of type Formulario: a subform, whose records are shown by the form FomularioParaColumnas.</summary>
    Public Class cCatalogProcesoCampo_Formulario
        Inherits cCatalogProcesoCampo

        Public ModoSeleccion As eCampoFormularioModoSeleccion = eCampoFormularioModoSeleccion.sinseleccion
        Public NombreIdColumnSQLObtenerDatosParaColumnas As String
        Public FomularioParaColumnas As cCatalogFormulario
        ''' <summary>The ids of the rows selected for each parent record, by the parent's id.</summary>
        Public SeleccionadosXPadre As New Dictionary(Of String, List(Of String))

        Sub New(ByVal aCom As cComunArea, ByVal aFormulario As cCatalogFormulario, ByVal aNombre As String, ByVal aFomularioParaColumnas As cCatalogFormulario)
            MyBase.New(aCom, aFormulario, aNombre, eTipoCampoformulario.Formulario)
            FomularioParaColumnas = aFomularioParaColumnas
            MiDatoProceso = New cDatoProcesoFormulario(Me)
        End Sub

        Public ReadOnly Property MiDatoProcesoFormulario As cDatoProcesoFormulario
            Get
                Return CType(MiDatoProceso, cDatoProcesoFormulario)
            End Get
        End Property

        ''' <summary>Whether the columns' records are read without a parent id: so they are while the parent record has none.</summary>
        Public Function AuxOmitirPadreIdEnSQLColumnas(ByVal aPadreId As Object) As Boolean
            Return cUtilCadena.IsNull(aPadreId)
        End Function

        ''' <summary>The selection kept for the parent record aPadreId; an empty one where none is kept.</summary>
        Public Function ObtenerSeleccionados(ByVal aPadreId As Object) As cSeleccionados
            Dim Ids As List(Of String) = Nothing
            SeleccionadosXPadre.TryGetValue(Convert.ToString(aPadreId), Ids)
            Return New cSeleccionados(aPadreId, If(Ids, New List(Of String)))
        End Function
    End Class

End Namespace
