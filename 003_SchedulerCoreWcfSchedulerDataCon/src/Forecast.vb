' Serializable record of requested, allocated and remaining Decimal amounts for the column named
' by Col.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class Forecast

    <DataMember()>
    Public Property Col() As String

    <DataMember()>
    Public Property RequestForecast() As Decimal

    <DataMember()>
    Public Property AllocatedForecast() As Decimal

    <DataMember()>
    Public Property RemainingForecast() As Decimal

End Class
