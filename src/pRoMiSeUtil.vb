Namespace Global.pRoMiSeUtil

    ''' <summary>
    ''' String and date helpers for the SQL that PrepaidCardSQL splices together.
    ''' </summary>
    Public Class pRoMiSeUtil

        'Make a value safe inside a single-quoted MySQL literal
        Public Shared Function ReplaceSuitableStringForSQL(ByVal value As String) As String
            Return value.Replace("\", "\\").Replace("'", "''")
        End Function

        'New UDID for a card's history group
        Public Shared Function CreateNewGUID() As String
            Return Guid.NewGuid().ToString()
        End Function

        'Quoted date literal: 'yyyy-MM-dd'
        Public Shared Function FormatDateForMySQL(ByVal value As Date) As String
            Return value.ToString("\'yyyy-MM-dd\'", Globalization.CultureInfo.InvariantCulture)
        End Function

        'Quoted date and time literal: 'yyyy-MM-dd HH:mm:ss'
        Public Shared Function FormatDateTimeForMySQL(ByVal value As Date) As String
            Return value.ToString("\'yyyy-MM-dd HH:mm:ss\'", Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
