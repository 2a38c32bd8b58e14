''' <summary>
''' GridUpdate reads the user SID, ambito, module and record key from the action parameters, builds
''' the list of field names for that module, and fills an HTTP session from the user's stored data.
''' It then fetches the record's data and maps dropdown values to their text. Finally it pushes the
''' record's dotted columns back to that user as a JSON message. The steps must run in this order
''' because each later wcfUtil call consumes the lists, session and strings that the earlier calls
''' produced.
''' </summary>
Public Class BelritecQueueFunctions
    Inherits TorreZo.QueueFunctionTpl

    Public Shared Function GridUpdate(Request As ActionsData.RequestData) As Integer

        Dim userSid As String
        Dim ambito As String
        Dim modulo As String
        Dim id As String
        userSid = Request.Parameters.ActionParam("userSid")
        ambito = Request.Parameters.ActionParam("ambito")
        modulo = Request.Parameters.ActionParam("modulo")
        id = Request.Parameters.ActionParam("key")
        Dim wcfUtil As New Wcf_WsClasses.WcfUtility(Request.Cliente, Request.Server, Request.Url)


        Dim myattributi As New Wcf_WsClasses.Attributi(wcfUtil.GridSettings, wcfUtil.MyUtil)
        Dim mylogin As New Wcf_WsClasses.Login(wcfUtil.GridSettings, wcfUtil.MyUtil)
        Dim UserDom As String
        Dim myfields As String = ""
        Dim myfieldsModulo As DataTable
        Dim isp As String = ""
        Dim listaComandi As New List(Of String)
        Dim dsText As New DataSet

        ''ATTENZIONE AQUI
        Dim userSession As System.Web.SessionState.HttpSessionState = wcfUtil.CreateHttpContext(userSid).Session

        Dim filters As New List(Of String)
        Dim ArrayP As New List(Of String)
        Dim ds As DataTable
        Dim dtTableMaster As DataTable

        Try
            ' The module is wrapped in pipe delimiters and % wildcards, so the lookup receives a
            ' pattern rather than a bare name.
            dtTableMaster = wcfUtil.getFieldForSheetByModules("%|" & modulo.ToString & "|%")
            Dim myTypeSql As Integer = 1
            Dim openTag As String = ""
            Dim closeTag As String = ""

            ' myTypeSql is fixed at 1, so only the square-bracket case runs.
            Select Case myTypeSql
                Case 1
                    openTag = "["
                    closeTag = "]"
                Case 2
                    openTag = "["
                    closeTag = "]"
                Case 3
                    openTag = "`"
                    closeTag = "`"
                Case 4
                    openTag = Chr(34)
                    closeTag = Chr(34)
            End Select

            Dim levelPerm As String = "D"
            Dim defField As String = ""
            Call Randomize()
            ' levelPerm is always "D", so every row adds its fieldname with brackets stripped. For
            ' example, "[Desc]" with inlingua "1" yields Desc, Desc_L1 … Desc_L5, which is six
            ' entries.
            For Each dr As DataRow In dtTableMaster.Rows
                If levelPerm = "D" Then
                    ArrayP.Add(dr("fieldname").ToString.Replace("[", "").Replace("]", ""))
                    ' DBNull renders as an empty string, so this check keeps null values out of
                    ' the late-bound comparison with "1".
                    If dr("inlingua").ToString <> "" Then
                        If dr("inlingua") = "1" Then
                            ArrayP.Add(dr("fieldname").ToString.Replace("[", "").Replace("]", "") & "_L1")
                            ArrayP.Add(dr("fieldname").ToString.Replace("[", "").Replace("]", "") & "_L2")
                            ArrayP.Add(dr("fieldname").ToString.Replace("[", "").Replace("]", "") & "_L3")
                            ArrayP.Add(dr("fieldname").ToString.Replace("[", "").Replace("]", "") & "_L4")
                            ArrayP.Add(dr("fieldname").ToString.Replace("[", "").Replace("]", "") & "_L5")
                        End If
                    End If
                End If
            Next

            dtTableMaster.Dispose()

        Catch ex As Exception
            Throw
        End Try

        ' The session has to be filled from the user's data before UserDom is read from it on the
        ' next line.
        ds = mylogin.getDatiUtenteBySID(userSid)
        wcfUtil.RiempiSessione(ds, userSession)
        UserDom = userSession("UserDom")
        myfieldsModulo = myattributi.getAttributiByModulo(modulo)


        ' isp, listaComandi, dsText and myfields are passed on to GetDati and SetDrpTextAndValue
        ' below, so this call must precede them.
        wcfUtil.GetFieldsStringFromList("", myfields, isp, listaComandi, userSession, dsText, myfieldsModulo, UserDom, ArrayP, ambito, filters)

        Dim dsResult As DataTable = wcfUtil.GetDati(userSid, ambito, isp, "", 0, 0, wcfUtil.GetChiaveAmbito(userSid, ambito, False), id, filters)

        'E ora la traduzione value/text
        wcfUtil.SetDrpTextAndValue(dsResult, dsText, listaComandi, myfields)

        ' Only columns whose names contain a dot are kept, and only from the first row, giving
        ' pairs with a trailing pipe. For example, t.a=5 and t.b=x give "t.a|5|t.b|x|". With no
        ' rows the string stays empty.
        Dim datiSession As String = ""
        For Each myClmn As DataColumn In dsResult.Columns
            If myClmn.ColumnName.Contains(".") AndAlso dsResult.Rows.Count > 0 Then
                datiSession = datiSession & myClmn.ColumnName & "|" & dsResult.Rows(0)(myClmn.ColumnName).ToString & "|"
            End If
        Next

        ' Each value is escaped with JavaScriptStringEncode so the hand-built JSON stays
        ' well-formed.
        Request.Parameters.SendMessageToUser(userSid, "", "{""userSid"": """ & System.Web.HttpUtility.JavaScriptStringEncode(userSid) & """, ""ambito"": """ & System.Web.HttpUtility.JavaScriptStringEncode(ambito) & """, ""modulo"": """ & System.Web.HttpUtility.JavaScriptStringEncode(modulo) & """, ""key"": """ & System.Web.HttpUtility.JavaScriptStringEncode(id) & """, ""data"": """ & System.Web.HttpUtility.JavaScriptStringEncode(datiSession) & """}", 4)

        Return 100

    End Function

End Class
