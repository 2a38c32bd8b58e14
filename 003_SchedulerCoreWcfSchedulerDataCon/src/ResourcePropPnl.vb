' Extends the Resource data contract with an Effort list, which stays Nothing until assigned
' because no initializer or constructor creates it.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class ResourcePropPnl
    Inherits Resource
    Private m_Effort As List(Of ResourcePropPnlEffort)

    <DataMember()>
    Public Property Effort As List(Of ResourcePropPnlEffort)
        Get
            Return Me.m_Effort
        End Get
        Set(value As List(Of ResourcePropPnlEffort))
            Me.m_Effort = value
        End Set
    End Property


End Class
