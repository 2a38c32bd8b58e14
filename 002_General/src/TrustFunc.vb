Imports System.data.SqlClient

''' <summary>
''' Builds SQL filter fragments from CRM_DOMINI_TRUST and CRM_DOMINI_CONDIZ that decide which
''' domains' rows a given domain may read or write.
''' </summary>
Public Class TrustFunc
    Private myutil As General
    Private GridSettings As ParamGriglie

    ''' <summary>
    ''' Connection and database type both come from the ParamGriglie built for Cliente and Server.
    ''' </summary>
    Sub New(ByVal Cliente As String, ByVal Server As String)
        GridSettings = New ParamGriglie(Cliente, Server, "")
        myutil = New General(GridSettings.DataConn, GridSettings.dbTypeData)
        myutil.ConnectionString = GridSettings.DataConn
        myutil.DataBase = GridSettings.dbTypeData
    End Sub

    Sub New(ByVal Cliente As String, ByVal Server As String, ByVal Url As String)
        GridSettings = New ParamGriglie(Cliente, Server, Url)
        myutil = New General(GridSettings)
        myutil.ConnectionString = GridSettings.DataConn
        myutil.DataBase = GridSettings.dbTypeData
    End Sub

    Private Shared Function SqlEscape(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    'Restituisce la stringa si SQL per effettuare i controlli di trust.
    Public Function GetFiltroTrust(ByVal TabellaAlias As String, ByVal Ambito As String, ByVal Dominio As String, ByVal Scrittura As Boolean) As String

        Try
            Dim Sql As String
            Dim Sql2 As String

            Dim dom2 As String
            Dim Campo As String
            Dim Valore As String

            '  Prendo la stringa di base che controlla solo il primo livello ( non condizionale )
            Sql = "(" & TabellaAlias & ".CRM_DOMINIO=" & Dominio & " or (" & TabellaAlias & ".CRM_DOMINIO in (select distinct DOMINIO2 from CRM_DOMINI_TRUST left join CRM_DOMINI_CONDIZ on TRUST_ID=CONDIZ_ID_TRUST where AMBITI='" & SqlEscape(Ambito) & "' and CONDIZIONALE=0 and DOMINIO1=" & Dominio
            If Scrittura Then
                Sql = Sql & " and RELAZIONE=2"
            End If
            Sql = Sql & ") "

            'filtro eccezioni
                Sql &= "and ( (COALESCE(" & TabellaAlias & ".CRM_ECCEZIONI, '') = '') or (','+" & TabellaAlias & ".CRM_ECCEZIONI+',') not like ('%," & Dominio & ",%') ) ) "


                '  Ora, se ho il Trust Condizionale, individuo i relativi profili
                Sql2 = "select distinct DOMINIO2, CONDIZ_CAMPO, CONDIZ_VALORE from CRM_DOMINI_TRUST left join CRM_DOMINI_CONDIZ on TRUST_ID=CONDIZ_ID_TRUST where AMBITI='" & SqlEscape(Ambito) & "' and DOMINIO1=" & Dominio & " and CONDIZ_ID IS NOT NULL "
            If Scrittura Then
                Sql2 = Sql2 & " and RELAZIONE=2"
            End If
            Dim dt As dataTable = myutil.getDataTable(CommandType.Text, Sql2, "Trust", "TrustFunc.vb R.36", "", "")

            '  Per ogni trust condizionale, scrivo la condizione
            For Each rw As dataRow In dt.Rows

                'Dominio e condizione da cui dipende
                dom2 = rw("DOMINIO2")
                Campo = rw("CONDIZ_CAMPO")
                Valore = rw("CONDIZ_VALORE")

                ' CONDIZ_CAMPO is inserted as a column expression and CONDIZ_VALORE as an escaped
                ' literal; exceptions are checked as for unconditional trust.
                Sql = Sql & " or (" & TabellaAlias & ".CRM_DOMINIO=" & dom2 & " AND " & Campo & "='" & SqlEscape(Valore) & "' AND ((COALESCE(" & TabellaAlias & ".CRM_ECCEZIONI, '') = '') or (','+" & TabellaAlias & ".CRM_ECCEZIONI+',') not like ('%," & Dominio & ",%'))) "

            Next

            'chiudo l'eventuale trust condizionale
            Sql = Sql & ")"

            dt.Dispose()

            Return Sql

        Catch ex As Exception
            Throw
        End Try

    End Function



End Class
