' The markers a stored value may carry, one plain character each:
'   µ  between an icon and its text: "ok.pngµAprobado" is the icon "ok.png" and the text "Aprobado"
'   §  before the value shown in the form's table: "12§Madrid" shows "Madrid"
'   ¶  anywhere in a text of the planner's HTML: it is dropped
'   ¬  at the start of a text of .NET HTML: it is dropped
Namespace Global._Comunes

    Public Class cUtilCadena
        ''' <summary>Splits aCadena on the whole text aSeparador.</summary>
        Public Shared Function Split(ByVal aCadena As String, ByVal aSeparador As String) As String()
            Return aCadena.Split(New String() {aSeparador}, StringSplitOptions.None)
        End Function

        ''' <summary>Nothing, DBNull or an empty string.</summary>
        Public Shared Function IsNull(ByVal aValor As Object) As Boolean
            Return aValor Is Nothing OrElse TypeOf aValor Is DBNull OrElse (TypeOf aValor Is String AndAlso CStr(aValor).Length = 0)
        End Function
    End Class

    Public Class cUtilCaracteresEspeciales
        Public Const INDICADOR_ICONO As String = "µ"
        Public Const INDICADOR_VALOR_TABLA As String = "§"
        Public Const INDICADOR_CODIGOHTML_JPLAN As String = "¶"
        Public Const INDICADOR_CODIGOHTML_NET As String = "¬"

        ''' <summary>The text without its icon, in the session's language.</summary>
        Public Shared Function Grupo_Icono_Idioma(ByVal aCom As cComunArea, ByVal aTexto As String) As String
            Dim Icono As String = String.Empty
            Dim Texto As String = String.Empty
            Grupo_Icono_Idioma(aCom, aTexto, Icono, Texto)
            Return Texto
        End Function

        ''' <summary>Splits the icon off aValor into aIcono, and gives its text in the session's language in aTexto.</summary>
        Public Shared Sub Grupo_Icono_Idioma(ByVal aCom As cComunArea, ByVal aValor As String, ByRef aIcono As String, ByRef aTexto As String)
            Dim Pos As Integer = aValor.IndexOf(INDICADOR_ICONO)
            aIcono = If(Pos < 0, String.Empty, aValor.Substring(0, Pos))
            aTexto = aCom.GetWord(aValor.Substring(Pos + 1), Nothing)
        End Sub

        Public Shared Function QuitarIndicadorDeIcono(ByVal aValor As String) As String
            Return aValor.Substring(aValor.IndexOf(INDICADOR_ICONO) + 1)
        End Function

        Public Shared Function ExtraerValorParaTablaCamposFormularios(ByVal aValor As String) As String
            Return aValor.Substring(aValor.IndexOf(INDICADOR_VALOR_TABLA) + 1)
        End Function
    End Class

    Public Class ConvertDim
        ''' <summary>A field's width in pixels. Form fields keep their Width in the pixels the form is drawn in.</summary>
        Public Shared Function Ancho2Px(ByVal aAncho As Integer, ByVal aCom As cComunArea) As Integer
            Return aAncho
        End Function
    End Class

End Namespace
