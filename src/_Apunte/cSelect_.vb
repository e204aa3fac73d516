Namespace Global._Apunte

    ''' <summary>The records of a select over a DataTable, read one at a time from MoveFirst to EOF.</summary>
    Public Class cSelect_
        Private pDataTable As DataTable
        Private pPos As Integer = 0

        Sub New(ByVal aDataTable As DataTable)
            pDataTable = aDataTable
        End Sub

        Public ReadOnly Property DataTable As DataTable
            Get
                Return pDataTable
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return pPos >= pDataTable.Rows.Count
            End Get
        End Property

        Public Sub MoveFirst()
            pPos = 0
        End Sub

        Public Sub MoveNext()
            pPos += 1
        End Sub

        ''' <summary>The current record's value in the column aNombre; an error where there is no such column.</summary>
        Public Function Campo(ByVal aNombre As String) As Object
            Return pDataTable.Rows(pPos)(aNombre)
        End Function

        ''' <summary>The current record's value in the column aIndice, or aPorDefecto where the column, the record or the value is missing.</summary>
        Public Function CampoSiExiste(ByVal aIndice As Integer, ByVal aPorDefecto As Object) As Object
            If EOF OrElse aIndice < 0 OrElse aIndice >= pDataTable.Columns.Count Then Return aPorDefecto
            Dim Valor As Object = pDataTable.Rows(pPos)(aIndice)
            Return If(TypeOf Valor Is DBNull, aPorDefecto, Valor)
        End Function

        ''' <summary>As CampoSiExiste, for a number: the field's MiDatoProceso types it.</summary>
        Public Function CampoNumSiExiste(ByVal aIndice As Integer, ByVal aPorDefecto As Object) As Object
            Return CampoSiExiste(aIndice, aPorDefecto)
        End Function

        ''' <summary>As CampoSiExiste, for a date: the field's MiDatoProceso types it.</summary>
        Public Function CampoFechaSiExiste(ByVal aIndice As Integer, ByVal aPorDefecto As Object) As Object
            Return CampoSiExiste(aIndice, aPorDefecto)
        End Function
    End Class

End Namespace
