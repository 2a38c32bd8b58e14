Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.Script.Serialization
imports System.ServiceModel
Imports System.Net.Http
Imports Twilio
Imports Twilio.Types
Imports Twilio.Rest.Api.V2010.Account
Imports Twilio.Rest.Api.V2010.Account.Call
Imports Twilio.TwiML
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.ServiceModel.Activation
Imports System.Runtime.Serialization.Json
Imports System.Xml.Linq
Imports General.General
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.ServiceModel.Web
Imports System.Runtime.Caching
Imports Wcf_WsClasses
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports WebReportPrint
Imports System.Web.Configuration
Imports Newtonsoft.Json

Partial Public Class WcfUtil
	Implements IWcfUtil


	Friend Class DrakeFormatoVisua
		Public Property Valore As String
		Public Property Testo As String
		Public Property IdVisua As String
		Public Property Ordine As String
	End Class

	Friend Class DrakeTipoVisua
		Public Property Codice As String
		Public Property Descrizione As String
		Public Property Selezionabile As String
		Public Property Speciale As String
		Public Property CastAs As String
	End Class
	Private Class DrakeOwner
		Public Property valore As String
		Public Property testo As String
		Public Property ordine As String
	End Class
	

	''' <summary>
	''' Plain settings holder in which every setting, sizes and counts included, is a string.
	''' ACLList and PerfezionamentoList are filled separately by GetDettaglioGriglia after the
	''' layout is read.
	''' </summary>
	Friend Class DrakeGrid
		Public Property id As String
		Public Property cod As String
		Public Property menugriglia As String
		Public Property tplscheda As String
		Public Property sqlgriglia As String
		Public Property sqltpl As String
		Public Property testogriglia As String
		Public Property altezza As String
		Public Property larghezza As String
		Public Property numrecord As String
		Public Property paginatura As String
		Public Property raggruppamento As String
		Public Property colchiave As String
		Public Property colrequired As String
		Public Property NomePdf As String
		Public Property tipoconn As String
		Public Property tipoDb As String
		Public Property strconn As String
		Public Property tpledit As String
		Public Property skin As String
		Public Property IdgContatti As String
		Public Property colstandard As String
		Public Property ACLList As List(Of DrakeACL)
		Public Property PerfezionamentoList As List(Of DrakePerfezionamento)
	End Class

	''' <summary>
	''' Returns a JSON object that maps each incoming fieldName to true (read-only) or false, or
	''' Nothing when the SID has no user. For each field the checks run in this order: the user's
	''' read-only flag, then ReadOnlyFromGSA = 1 on the current ambito, then IsAmbitoReadonly on the
	''' current ambito, and last the cached flag of the child ambito linked to the field's table.
	''' </summary>
	<WebInvoke(
	   UriTemplate:="/GetReadOnlyFieldsUX",
	   Method:="POST",
   	   ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json,
	   RequestFormat:=ServiceModel.Web.WebMessageFormat.Json,
	   BodyStyle:=WebMessageBodyStyle.Wrapped)>
	Function GetReadOnlyFieldsUX(UserSID As String, serializedFields As String, recordKey As String, ambito As String, dominioRecord As String) As String Implements IWcfUtil.GetReadOnlyFieldsUX
		Dim utente As Utente = WcfLogin.getDatiUtenteBySID(UserSID)
		If utente Is Nothing Then
			Return Nothing
		End If

		' Each entry must carry the keys "fieldName", "TABELLA" and "TIPOLOGIA". The Dictionary
		' indexer throws KeyNotFoundException when a key is missing.
		Dim fields As List(Of Dictionary(Of String, String)) = JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, String)))(serializedFields)
		Dim allowReadOnly As New Dictionary(Of String, Boolean)
		Dim fieldValue As String = ""

		Dim modulo As String = Wcf_WsClasses.WcfUtility.getModuloByAmbito(ambito, "", "", "")


		Dim dtModuleFields As DataTable
		dtModuleFields = MyUtil.getDataTable(CommandType.Text, "EXEC dbo.dsutility_getColumnInfoByModule @Modulo = '%|" & Replace(modulo, "'", "''") & "|%'", "ColumnInfoByModule", "WcfUtil.svc.vb r345", "", "")

		Dim dtTabelle As DataTable
		dtTabelle = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_DEF_TABELLE_MODULI", "TabelleModuli", "WcfUtil.svc.vb r345", "", "")


		' Fields whose TIPOLOGIA is not 2 are loaded, with their square brackets stripped, so
		' "[NOME]" is requested as "NOME". TIPOLOGIA is compared as a number.
		Dim ReadOnlyFields As List(Of String) = (From f In fields Where f("TIPOLOGIA") <> 2 Select f("fieldName").Replace("[", "").Replace("]", "")).ToList

		' Holds the record's values for those columns. IsAmbitoReadonly reads its first row, the
		' CRM_DOMINIO column and the "v"-prefixed columns.
		Dim dtSchedaDataTable As DataTable = wcfUtility.GetDatiByFields(UserSID, ambito, ReadOnlyFields, "", 0, 0, recordKey, False, "", False, False)

		' Rows(0) throws when no ambito has this code.
		Dim dtAmbito = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_AMBITI WHERE CodiceAmbito = '" & Replace(ambito, "'", "''") & "'", "dtAmbiti", "Domini.vb r12", "WsSoapDranoBex", "").Rows(0)


		Dim tabella As String
		Dim ambiti As New Dictionary(Of String, String) ''(tabelle-ambito)

		' Caches one read-only flag per child ambito, so a child shared by several tables is
		' looked up only once.
		Dim readonlyAmbiti As New Dictionary(Of String, Boolean)

		' Distinct keeps ambiti.Add from seeing the same table twice.
		For Each tabella In (From r In fields Select r("TABELLA")).Distinct
			ambiti.Add(tabella, MyUtil.QueryScalar(CommandType.Text, "SELECT MENUGRIGLIA FROM CRM_MODULI INNER JOIN TabGriglie ON CRM_MODULI.MODULO = TabGriglie.tplScheda INNER JOIN CRM_AMBITI_MISTI ON TabGriglie.MenuGriglia = CRM_AMBITI_MISTI.AMBITO_FIGLIO WHERE TabPrincipale='" & Replace(tabella, "'", "''") & "'  AND AMBITO_MISTO = '" & Replace(ambito, "'", "''") & "'", "scheda.ascx.vb r374", "WsSoapDranoBex", ""))
			If Not ambiti(tabella) Is Nothing AndAlso Not readonlyAmbiti.ContainsKey(ambiti(tabella)) Then
				' The flag starts as the child's ReadonlyFromGSA value, converted to Boolean.
				readonlyAmbiti.Add(ambiti(tabella), MyUtil.QueryScalar(CommandType.Text, "SELECT ReadonlyFromGSA FROM CRM_AMBITI WHERE CODICEAMBITO='" & Replace(ambiti(tabella), "'", "''") & "'", "scheda.ascx.vb r370", "WsSoapDranoBex", ""))
			End If

			' A child that is not read-only by its GSA flag gets the domain-based result instead.
			' So the cached flag is True when either rule makes the child read-only.
			If Not ambiti(tabella) Is Nothing AndAlso readonlyAmbiti.ContainsKey(ambiti(tabella)) AndAlso readonlyAmbiti(ambiti(tabella)) = False Then
				readonlyAmbiti(ambiti(tabella)) = IsAmbitoReadonly(utente, dtSchedaDataTable, MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_AMBITI WHERE CodiceAmbito = '" & Replace(ambiti(tabella), "'", "''") & "'", "dtAmbiti", "Domini.vb r12", "WsSoapDranoBex", "").Rows(0), dominioRecord)
			End If

			Dim dr As DataRow = dtTabelle.Select("NomeTabella = '" & Replace(tabella, "'", "''") & "'").FirstOrDefault()

		Next


		For Each field In fields
			fieldValue = field("fieldName")
			allowReadOnly.Add(fieldValue, False)
			If utente.USER_READONLY Then
				allowReadOnly(fieldValue) = True
			Else
				If dtAmbito("ReadOnlyFromGSA") = 1 Then
					allowReadOnly(fieldValue) = True
				Else

					' The arguments do not depend on the field, so every field gets the same
					' result. The trust query still reruns on each pass.
					Dim accessibile = IsAmbitoReadonly(utente, dtSchedaDataTable, dtAmbito, dominioRecord)

					If accessibile Then
						allowReadOnly(fieldValue) = True
					Else
						Dim readonlyAmbitoCorrente As String = ambiti(field("TABELLA"))

						If readonlyAmbiti.Count > 0 AndAlso readonlyAmbiti.ContainsKey(readonlyAmbitoCorrente) AndAlso readonlyAmbiti(readonlyAmbitoCorrente) Then
							allowReadOnly(fieldValue) = True
						Else

						End If


					End If
				End If
			End If


		Next
		' Keys keep their original brackets, for example {"[NOME]":true,"COGNOME":false}.
		Return JsonConvert.SerializeObject(allowReadOnly)
    End Function
	
	''' <summary>
	''' Returns True when the record must be read-only for the user. A record owned by the user's
	''' domain gives False. For a record from another domain, the result is True when there are no
	''' trust rows to it or no RELAZIONE 2 rows. It is False if any RELAZIONE 2 row is
	''' non-conditional. Otherwise it is True unless a condition of a conditional trust matches the
	''' record. A record with no owner column is read-only unless the ambito is Misto.
	''' </summary>
	Private Function IsAmbitoReadonly(User As Utente, dtSchedaDataTable As DataTable, ambito As DataRow, dominioRecord As String) As Boolean
		Dim accessExists = False
		''//************************************
		''//SE IL RECORD APPARTIENE AL TUO DOMINIO ALLORA EDIT
		''//************************************
		Dim dtTrust As DataTable
		' The user's domain is resolved from the SID inside the same batch, and only trusts
		' starting from that domain are returned.
		dtTrust = MyUtil.getDataTable(CommandType.Text, "DECLARE @userdom as int;select @userdom=(select USER_DOMINIO from CRM_UTENTI where USER_SID='" & Replace(User.USER_SID, "'", "''") & "');select * from CRM_DOMINI_TRUST where DOMINIO1=@userdom", "dtUser", "Domini.vb r12", "WsSoapDranoBex", "")

		' Keeps the trusts that point at the record's domain.
		Dim userTrusts As DataRow() = dtTrust.AsEnumerable().Where(Function(x) x("DOMINIO2") = dominioRecord).ToArray()
		
		'''array delle relazioni condizionabili tra utente collegato e proprietario del record
		Dim drTrustCondizUserDataTable As DataTable = If(userTrusts.Any(Function(t) t("RELAZIONE") = 2 AndAlso t("CONDIZIONALE") = 1), MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_DOMINI_CONDIZ WHERE CONDIZ_ID_TRUST IN(" & String.Join(",", (From t As DataRow In userTrusts Where t("RELAZIONE") = 2 AndAlso t("CONDIZIONALE") = 1 Select t("TRUST_ID"))) & ")", "dtTrustCondiz", "Scheda.ascx.vb r673", "", ""), Nothing)
		If dtSchedaDataTable.Columns.Contains("CRM_DOMINIO") Then
			' Reads the first record row, so an empty result table throws here.
			If dtSchedaDataTable(0).Item("CRM_DOMINIO") <> User.USER_DOMINIO Then
				''=' PROPRIETARIO RECORD
				If Not userTrusts Is Nothing AndAlso userTrusts.Count > 0 Then
					' Trust rows exist but none is propagated (RELAZIONE 2), so the record is
					' read-only.
					If Not userTrusts.Any(Function(t) t.Item("RELAZIONE") = 2) Then 
						''===' NO RELAZIONI PROPAGATE
						accessExists = True
					Else 
						' One non-conditional propagated trust is enough to leave accessExists
						' False and allow editing.
						If userTrusts.Any(Function(t) t.Item("RELAZIONE") = 2 AndAlso t.Item("CONDIZIONALE") = 0) Then ''===' SE ESISTE ALMENO UNA RELAZIONE NON CONDIZIONALE
							
						Else ''===' CERCO CONDIZIONI PER IL RELATIVO INCROCIO DOMINIO UTENTE-DOMINIO RECORD
							' Only conditional propagated trusts remain. The record is read-only
							' unless one of their conditions matches.
							accessExists = True
							If Not drTrustCondizUserDataTable Is Nothing Then
								For Each drTrustCondiz In drTrustCondizUserDataTable.Rows
									' The filter is "v" + field + operator + quoted value. For
									' example, field STATO, operator "=" and value CHIUSO give
									' "vSTATO='CHIUSO'". The first match makes the record editable
									' and ends the loop.
									If dtSchedaDataTable.Select("v" + drTrustCondiz("CONDIZ_CAMPO") + drTrustCondiz("CONDIZ_OPERAT") + "'" + drTrustCondiz("CONDIZ_VALORE") + "'").Count > 0 Then accessExists = False : Exit For
									' The previous value is also tested when an "_OLD_v" column
									' exists, so a match on either the old or the new value is
									' enough.
									If dtSchedaDataTable.Columns.Contains("_OLD_v" + drTrustCondiz("CONDIZ_CAMPO")) AndAlso dtSchedaDataTable.Select("_OLD_v" + drTrustCondiz("CONDIZ_CAMPO") + drTrustCondiz("CONDIZ_OPERAT") + "'" + drTrustCondiz("CONDIZ_VALORE") + "'").Count > 0 Then accessExists = False : Exit For
								Next
							End If 
						End If
					End If
				Else
					''=' NO RELAZIONE DOMINIO/RECORD
					accessExists = True
				End If
			Else
				''=' UTENTE PROPRIETARIO DEL RECORD
			End If
		Else
			'' IL RECORD NON HA PROPRIETARIO: GESTIONE GLOBALE
			If Not ambito("Misto") Then
				accessExists = True
			End If
		End If
		' True means read-only, despite the variable's name.
		Return accessExists
	End Function

	
	
End Class
