Namespace Global._Comunes

    ''' <summary>
    ''' The session's common area: its settings, the words of its language, the user's Excel formats
    ''' for dates and times, and the user's employee record.
    ''' </summary>
    Public Class cComunArea
        Public Configuracion As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Each word, and what it is in the session's language.</summary>
        Public Palabras As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public FormatoFecha As String = "dd/mm/yyyy"
        Public FormatoFechaHora As String = "dd/mm/yyyy hh:mm"
        Public FormatoFechaHoraSegundos As String = "dd/mm/yyyy hh:mm:ss"
        Public FormatoHora As String = "hh:mm"
        Public MiEmpleadoObject As New cEmpleado

        ''' <summary>The word in the session's language; porDefecto, or the word itself when that is Nothing, where the language has none.</summary>
        Public Function GetWord(ByVal aPalabra As String, ByVal aPorDefecto As String) As String
            Dim Resul As String = Nothing
            If aPalabra IsNot Nothing AndAlso Palabras.TryGetValue(aPalabra, Resul) Then Return Resul
            Return If(aPorDefecto, aPalabra)
        End Function

        ''' <summary>The setting's value, or an empty string when it is not set.</summary>
        Public Function Get_ConfigValue2(ByVal aClave As String) As String
            Dim Resul As String = Nothing
            Return If(Configuracion.TryGetValue(aClave, Resul), Resul, String.Empty)
        End Function

        ''' <summary>Whether the setting is on: "1" or "true".</summary>
        Public Function Habilitado(ByVal aClave As String) As Boolean
            Dim Valor As String = Get_ConfigValue2(aClave).Trim
            Return Valor = "1" OrElse Valor.Equals("true", StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>The user's employee record.</summary>
    Public Class cEmpleado
        ''' <summary>The id of the user's time zone, as the system knows it (e.g. "Europe/Madrid").</summary>
        Public TimeZone As String = TimeZoneInfo.Local.Id
    End Class

    ''' <summary>Base of the classes that work inside a session's common area.</summary>
    Public Class cClaseBaseConCCom
        Private pMiCom As cComunArea

        Sub New(ByVal aCom As cComunArea)
            pMiCom = aCom
        End Sub

        Public ReadOnly Property MiCom As cComunArea
            Get
                Return pMiCom
            End Get
        End Property

        ''' <summary>Reports the error on the standard error stream, and throws it again when aRelanzar is True.</summary>
        Public Sub TrataError(ByVal ex As Exception, ByVal aMetodo As String, ByVal aInfo As String, ByVal aRelanzar As Boolean)
            Console.Error.WriteLine("Error en " & Me.GetType.Name & "." & aMetodo & ": " & ex.Message & If(String.IsNullOrEmpty(aInfo), "", " (" & aInfo & ")"))
            If aRelanzar Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex).Throw()
        End Sub
    End Class

End Namespace
