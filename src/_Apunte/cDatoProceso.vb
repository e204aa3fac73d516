Imports _Comunes

Namespace Global._Apunte

    ''' <summary>The value of a field, typed by the field's Tipo when it is set.</summary>
    Public Class cDatoProceso
        Private MiCampo As cCatalogProcesoCampo
        Private pObjValor As Object

        Sub New(ByVal aCampo As cCatalogProcesoCampo)
            MiCampo = aCampo
        End Sub

        ''' <summary>
        ''' Set from a record: an empty value (Nothing or DBNull) stays Nothing, and an empty date is an
        ''' empty cCIBFechaBase. Numerico gives a Long, NumericoDecimales a Decimal, the date types a
        ''' cCIBFechaBase, and Hora a cCIBHora (from a TimeSpan, a DateTime or a text such as "18:30").
        ''' Other types keep the value as it is.
        ''' </summary>
        Public Property ObjValor As Object
            Get
                Return pObjValor
            End Get
            Set(ByVal value As Object)
                Dim Vacio As Boolean = value Is Nothing OrElse TypeOf value Is DBNull
                Select Case MiCampo.Tipo.TipoCampo
                    Case eTipoCampoformulario.Numerico
                        pObjValor = If(Vacio, Nothing, CObj(CLng(value)))
                    Case eTipoCampoformulario.NumericoDecimales
                        pObjValor = If(Vacio, Nothing, CObj(CDec(value)))
                    Case eTipoCampoformulario.Fecha, eTipoCampoformulario.FechaHora, eTipoCampoformulario.FechaHoraSegundos
                        pObjValor = If(Vacio, New cCIBFechaBase, New cCIBFechaBase(CDate(value)))
                    Case eTipoCampoformulario.Hora
                        If Vacio Then
                            pObjValor = Nothing
                        Else
                            Dim t As TimeSpan = If(TypeOf value Is DateTime, CDate(value).TimeOfDay, TimeSpan.Parse(value.ToString))
                            pObjValor = New cCIBHora(t.Hours, t.Minutes)
                        End If
                    Case Else
                        pObjValor = value
                End Select
            End Set
        End Property
    End Class

    ''' <summary>The value of a subform field: the parent record it shows the records of, and the rows selected for it.</summary>
    Public Class cDatoProcesoFormulario
        Inherits cDatoProceso

        Public IdRegistroDatos As Object
        Public Seleccionados As cSeleccionados

        Sub New(ByVal aCampo As cCatalogProcesoCampo_Formulario)
            MyBase.New(aCampo)
        End Sub
    End Class

    ''' <summary>The ids of the subform's rows selected for one parent record.</summary>
    Public Class cSeleccionados
        Public PadreId As Object
        Private pIds As List(Of String)

        Sub New(ByVal aPadreId As Object, ByVal aIds As List(Of String))
            PadreId = aPadreId
            pIds = aIds
        End Sub

        Public Function EstaSeleccionado(ByVal aId As String) As Boolean
            Return pIds.Contains(aId)
        End Function
    End Class

End Namespace
