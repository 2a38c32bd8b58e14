Namespace Global.SchedulerCore
    ''' <summary>
    ''' Helpers of the scheduler grid, shared by this part (paged resource lists) and by
    ''' WcfSchedulerManager in TalvaVan (time columns of the grid).
    ''' A time id is the day written as the integer yyyyMMdd. The cell of a date in a scheduling
    ''' mode (CFG_SCHEDMODES.CODICE) is named by the time id of the cell's first day, so cell ids
    ''' stay time ids: D day, W week (from Monday), M month, Q quarter, Y year; other codes are days.
    ''' </summary>
    Public Class GeneralFunctions

        ''' <summary>
        ''' Paged grid query: the rows of fromClause matching filter with the columns of fields and
        ''' ROWNUM (1, 2, … in the order of orderBy, else of defaultOrder). The text ends with WHERE,
        ''' for the caller to add the ROWNUM range and the final ORDER BY; the key table is joined
        ''' back on keyField so that ORDER BY may name its columns.
        ''' </summary>
        Public Shared Function GetQueryForGrid(defaultOrder As String, fromClause As String, filter As String, orderBy As String, fields As String, keyField As String) As String
            Dim rowOrder As String = If(String.IsNullOrWhiteSpace(orderBy), " ORDER BY " & defaultOrder, orderBy)
            Dim dot As Integer = keyField.LastIndexOf("."c)
            Return "SELECT GRID.* FROM (SELECT " & fields & ", ROW_NUMBER() OVER (" & rowOrder & ") AS ROWNUM FROM " & fromClause &
                   " WHERE " & filter & ") AS GRID INNER JOIN " & keyField.Substring(0, dot) & " ON " & keyField & " = GRID." & keyField.Substring(dot + 1) & " WHERE "
        End Function

        ''' <summary>The date of a time id (yyyyMMdd); Date.MinValue when there is none.</summary>
        Public Shared Function GetDateFromID(id As Object) As Date
            If TypeOf id Is Date Then Return CDate(id)
            If id Is Nothing OrElse IsDBNull(id) OrElse id.ToString.Trim = "" Then Return Date.MinValue
            Return Date.ParseExact(id.ToString.Trim, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The time id of the first day of the cell holding d in schedMode; "" for no date.</summary>
        Public Shared Function GetIdCellInMode(d As Date, schedMode As String) As String
            If d = Date.MinValue Then Return ""
            d = d.Date
            Select Case If(schedMode, "").Trim.ToUpperInvariant
                Case "W"
                    d = d.AddDays(-((CInt(d.DayOfWeek) + 6) Mod 7))
                Case "M"
                    d = New Date(d.Year, d.Month, 1)
                Case "Q"
                    d = New Date(d.Year, ((d.Month - 1) \ 3) * 3 + 1, 1)
                Case "Y"
                    d = New Date(d.Year, 1, 1)
            End Select
            Return d.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class
End Namespace
