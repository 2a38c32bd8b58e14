' The scheduler user that WcfSchedulerManager.GetUser sends, read from ANA_USERS.
Imports System.Runtime.Serialization

Namespace Global.SchedulerCore.Core.User

    <DataContract>
    Public Class DataUser

        <DataMember> Public Property ID As Integer
        <DataMember> Public Property CURRENT_ID_TECHAREA As Integer

        ''' <summary>
        ''' No user (ID 0).
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The ANA_USERS row whose ID is winIdUser; the fields stay 0 when there is none.
        ''' </summary>
        Public Sub New(winIdUser As Integer)
            Dim settings As New General.ParamGriglie
            Dim util As New General.General(settings, settings.DataConn, settings.dbTypeData)
            Dim dt As DataTable = util.getDataTable(CommandType.Text, "SELECT ID, CURRENT_ID_TECHAREA FROM ANA_USERS WHERE ID = " & winIdUser.ToString(Globalization.CultureInfo.InvariantCulture), "ANA_USERS", "DataUser.vb")
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return
            ID = Convert.ToInt32(dt.Rows(0)("ID"))
            If Not IsDBNull(dt.Rows(0)("CURRENT_ID_TECHAREA")) Then CURRENT_ID_TECHAREA = Convert.ToInt32(dt.Rows(0)("CURRENT_ID_TECHAREA"))
        End Sub

    End Class

End Namespace
