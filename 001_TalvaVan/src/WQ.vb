' The SQL literal helper that [global].getNowCondition (behaviourAttribute.vb) uses.
Module WQ
    ''' <summary>
    ''' A date as a quoted SQL literal, 'yyyy-MM-dd HH:mm:ss'.
    ''' </summary>
    Function getForDB(d As Date) As String
        Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
    End Function
End Module
