Namespace Global._Comunes

    ''' <summary>A stored date, in UTC, or an empty one.</summary>
    Public Class cCIBFechaBase
        Public Fecha As DateTime
        Public IsNothing As Boolean = True

        Sub New()
        End Sub

        Sub New(ByVal aFecha As DateTime)
            Fecha = aFecha
            IsNothing = False
        End Sub

        ''' <summary>Turns the date from UTC into the time zone with the id aZona.</summary>
        Public Sub ConvertToTimeZone(ByVal aZona As String)
            If IsNothing Then Return
            Fecha = TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(Fecha, DateTimeKind.Utc), TimeZoneInfo.FindSystemTimeZoneById(aZona))
        End Sub
    End Class

    ''' <summary>A time of day.</summary>
    Public Class cCIBHora
        Public Hora As Integer
        Public Minuto As Integer

        Sub New(ByVal aHora As Integer, ByVal aMinuto As Integer)
            Hora = aHora
            Minuto = aMinuto
        End Sub
    End Class

End Namespace
