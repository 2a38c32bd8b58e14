Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.Threading.Tasks

Partial Public Class WcfUXManager
    Implements IWcfUXManager


#Region "UX DETTAGLIO WIDGET (visualizzazione)"
    ''' <summary>
    ''' Reads the active display types (ISATTIVO = 'S') in POSIZIONEDOMANDA order. The query runs on
    ''' a thread-pool thread so the service thread is not blocked while it reads.
    ''' </summary>
    Private Async Function GetTipoVisualizzazioni(userID As String) As Task(Of List(Of DrakeTipoVisua))
        ' The read runs inside Task.Run, and the Await here has no ConfigureAwait(False), so this
        ' method resumes on any captured synchronization context, unlike the column readers below.
        ' A FaultException thrown in the lambda comes out of the Await unchanged.
        Return Await Task.Run(
            Function()
                Dim oListTipoVisualizzazioni As New List(Of DrakeTipoVisua)
                Try

                    Dim sSql As String

                    ' No caller input is inlined, so this is a fixed query. POSIZIONEDOMANDA sets
                    ' the order in which the display types appear in the returned list.
                    sSql = " SELECT IDWORK, DESCOW, TABELLAOW, CHIAVEOW " &
                            "FROM TBDOMANDAOWNER WHERE ISATTIVO = 'S' " &
                            "ORDER BY POSIZIONEDOMANDA"

                    ' Only the first table of the returned DataSet is read. Every reader in this
                    ' region relies on Tables(0) being present.
                    Dim oDS = Drake.ReadDataSet(sSql)

                    ' With no rows the method returns an empty list, never Nothing.
                    If oDS.Tables(0).Rows.Count() > 0 Then
                        For Each oRow As DataRow In oDS.Tables(0).Rows
                            Dim oItem As New DrakeTipoVisua
                            oItem.IDWork = oRow.Item("IDWORK")
                            ' Codice repeats IDWork, so code that keys on either property gets the
                            ' same value.
                            oItem.Codice = oItem.IDWork
                            oItem.DescWork = oRow.Item("DESCOW")
                            oItem.TabellaOggetto = oRow.Item("TABELLAOW")
                            oItem.ChiaveOggetto = oRow.Item("CHIAVEOW")
                            oListTipoVisualizzazioni.Add(oItem)
                        Next
                    End If

                Catch ex As Exception
                    ' Only the message reaches the client through the WCF fault. The stack trace
                    ' and inner exception are dropped. This includes cast failures from the field
                    ' assignments above.
                    Throw New System.ServiceModel.FaultException(ex.Message)
                End Try
                Return oListTipoVisualizzazioni
            End Function
        )
    End Function


    ''' <summary>
    ''' Returns the columns registered for a scope, module and view code. The query has no ORDER BY,
    ''' so row order is not guaranteed and callers should sort on posizioneColonna.
    ''' </summary>
    Private Async Function GetColonneDisponibili(userID As String, Ambito As String, Modulo As String, idACL As String) As Task(Of List(Of DrakeGridColumn))
        Return Await Task.Run(
            Function()
                Dim oListColonne As New List(Of DrakeGridColumn)
                Try

                    Dim sSql As String

                    ' Each text argument has its single quotes doubled before it is placed between
                    ' quotes. For example, an Ambito of O'Neil becomes 'O''Neil' in the WHERE
                    ' clause. Together the three filters pick one view's columns within a scope
                    ' and module.
                    sSql = "Select UTCODICE, UTAPPLICATIVO, UTVISUALNAMECOLUMN, UTNOMECOLONNA,  " &
                            "UTCODAMBITO, UTCODMODULO, UTCODVISUALIZZAZIONE, POSIZIONECOLONNA, OBBLIGATORIA " &
                            "from TBUXGRID_GRIDCOLUMNS " &
                            "Where UTCODAMBITO = '" & Replace(Ambito, "'", "''") & "' And UTCODMODULO = '" & Replace(Modulo, "'", "''") & "' " &
                            "And UTCODVISUALIZZAZIONE = '" & Replace(idACL, "'", "''") & "' "

                    Dim oDS = Drake.ReadDataSet(sSql)

                    If oDS.Tables(0).Rows.Count() > 0 Then
                        For Each oRow As DataRow In oDS.Tables(0).Rows
                            Dim oItem As New DrakeGridColumn
                            oItem.idGridColumn = oRow.Item("UTCODICE")
                            oItem.nomeApplicativo = oRow.Item("UTAPPLICATIVO")
                            oItem.visualNameColumn = oRow.Item("UTVISUALNAMECOLUMN")
                            oItem.nomeColonna = oRow.Item("UTNOMECOLONNA")
                            oItem.codAmbito = oRow.Item("UTCODAMBITO")
                            oItem.codModulo = oRow.Item("UTCODMODULO")
                            oItem.codVisualizzazione = oRow.Item("UTCODVISUALIZZAZIONE")
                            oItem.posizioneColonna = oRow.Item("POSIZIONECOLONNA")
                            ' The flag is True only when the stored value equals "S". A value such
                            ' as "N" or an empty string gives False.
                            oItem.Obbligatoria = oRow.Item("OBBLIGATORIA") = "S"
                            oListColonne.Add(oItem)
                        Next
                    End If

                Catch ex As Exception
                    Throw New System.ServiceModel.FaultException(ex.Message)
                End Try
                Return oListColonne
            End Function
        ).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' An empty idACL returns an empty list without querying the database. In VB a Nothing string
    ''' also equals "", so a missing idACL takes this branch too.
    ''' </summary>
    Private Async Function GetColonneObbligatorie(userID As String, idGriglia As String, idACL As String) As Task(Of List(Of DrakeGridColumn))
        If idACL = "" Then
            Return New List(Of DrakeGridColumn)
        End If
        Return Await Task.Run(
            Function()
                Dim oListColonne As New List(Of DrakeGridColumn)
                Try
                    Dim sSql As String

                    ' Columns are picked here by grid code and view code instead of by scope and
                    ' module. Only rows flagged OBBLIGATORIA = 'S' come back, so the filter alone
                    ' makes every item mandatory; the flag column itself is not selected.
                    sSql = "Select UTCODICE, UTAPPLICATIVO, UTVISUALNAMECOLUMN, UTNOMECOLONNA, " &
                           "UTCODAMBITO, UTCODMODULO, UTCODVISUALIZZAZIONE, POSIZIONECOLONNA " &
                           "from TBUXGRID_GRIDCOLUMNS " &
                           "Where UTCODICE = '" & Replace(idGriglia, "'", "''") & "' " &
                           "And UTCODVISUALIZZAZIONE = '" & Replace(idACL, "'", "''") & "' And OBBLIGATORIA = 'S' "

                    Dim oDS = Drake.ReadDataSet(sSql)

                    If oDS.Tables(0).Rows.Count() > 0 Then
                        For Each oRow As DataRow In oDS.Tables(0).Rows
                            Dim oItem As New DrakeGridColumn
                            oItem.idGridColumn = oRow.Item("UTCODICE")
                            oItem.nomeApplicativo = oRow.Item("UTAPPLICATIVO")
                            oItem.visualNameColumn = oRow.Item("UTVISUALNAMECOLUMN")
                            oItem.nomeColonna = oRow.Item("UTNOMECOLONNA")
                            oItem.codAmbito = oRow.Item("UTCODAMBITO")
                            oItem.codModulo = oRow.Item("UTCODMODULO")
                            oItem.codVisualizzazione = oRow.Item("UTCODVISUALIZZAZIONE")
                            oItem.posizioneColonna = oRow.Item("POSIZIONECOLONNA")
                            oListColonne.Add(oItem)
                        Next
                    End If

                Catch ex As Exception
                    Throw New System.ServiceModel.FaultException(ex.Message)
                End Try
                Return oListColonne
            End Function
        ).ConfigureAwait(False)
    End Function
    ''' <summary>
    ''' Returns the columns this user saved for the view, found through TBVISUALIZZAZIONI_GRID by
    ''' view code and user ID. A user with no saved grid gets an empty list. If several grid rows
    ''' match the same user and view, the join returns the columns of each.
    ''' </summary>
    Private Async Function GetColonneSelezionate(userID As String, idACL As String) As Task(Of List(Of DrakeGridColumn))
        If idACL = "" Then
            Return New List(Of DrakeGridColumn)
        End If
        Return Await Task.Run(
            Function()
                Dim oListColonne As New List(Of DrakeGridColumn)
                Try
                    ' Both idACL and userID have their single quotes doubled before they are
                    ' inlined. The column data comes from TBUXGRID_CONFIGUREDCOLUMNS, so
                    ' POSIZIONECOLONNA is the position stored with the user's saved configuration,
                    ' not the one registered in TBUXGRID_GRIDCOLUMNS.
                    Dim sSql As String = "SELECT bdc.UTCODICE, bdc.UTAPPLICATIVO, bdc.UTVISUALNAMECOLUMN, bdc.UTNOMECOLONNA, " &
                               "bdc.UTCODAMBITO, bdc.UTCODMODULO, bdc.UTCODVISUALIZZAZIONE, bdc.POSIZIONECOLONNA " &
                               "FROM TBVISUALIZZAZIONI_GRID gr JOIN TBUXGRID_CONFIGUREDCOLUMNS bdc ON (bdc.IDGRIDCONF = gr.ID) " &
                               "WHERE gr.UTCODVISUALIZZAZIONE = '" & Replace(idACL, "'", "''") & "' AND gr.UTUID = '" & Replace(userID, "'", "''") & "'"
                    Dim oDS = Drake.ReadDataSet(sSql)



                    If oDS.Tables(0).Rows.Count() > 0 Then
                        For Each oRow As DataRow In oDS.Tables(0).Rows
                            Dim oItem As New DrakeGridColumn
                            oItem.idGridColumn = oRow.Item("UTCODICE")
                            oItem.nomeApplicativo = oRow.Item("UTAPPLICATIVO")
                            oItem.visualNameColumn = oRow.Item("UTVISUALNAMECOLUMN")
                            oItem.nomeColonna = oRow.Item("UTNOMECOLONNA")
                            oItem.codAmbito = oRow.Item("UTCODAMBITO")
                            oItem.codModulo = oRow.Item("UTCODMODULO")
                            oItem.codVisualizzazione = oRow.Item("UTCODVISUALIZZAZIONE")
                            oItem.posizioneColonna = oRow.Item("POSIZIONECOLONNA")

                            oListColonne.Add(oItem)
                        Next
                    End If

                Catch ex As Exception
                    Throw New System.ServiceModel.FaultException(ex.Message)
                End Try
                Return oListColonne
            End Function
        ).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Loads the grid definition for idGriglia on a thread-pool thread and returns whatever
    ''' getGridById gives back.
    ''' </summary>
    Private Async Function GetDettaglioGriglia(userID As String, idGriglia As String) As Task(Of DrakeGrid)
        Return Await Task.Run(
            Function()
                ' Only idGriglia carries a value here: the other three string arguments are empty
                ' and the flag is False.
                Dim oDett As DrakeGrid = getGridById(idGriglia, "", "", "", False)


                Return oDett
            End Function
        ).ConfigureAwait(False)
    End Function
    ''' <summary>
    ''' Fills the save-format fields of each column and then stores the view through saveFiltroACL,
    ''' returning its success flag. Each column must already carry either the save-format fields or
    ''' their UX counterparts.
    ''' </summary>
    Private Async Function SaveDettaglioACL(idACL As String, DettACL As DrakeVisualizzazione, ColonneACL As List(Of DrakeGridColumn)) As Task(Of Boolean)
        Return Await Task.Run(
            Function()
                ' The columns read by GetDatiVista hold the field, header and position under their UX names.
                For Each c As DrakeGridColumn In ColonneACL
                    ' If(a, b) keeps a when it is not Nothing, so only missing values are filled.
                    ' A column with campodb Nothing and nomeColonna "CLIENTE" is saved with
                    ' campodb "CLIENTE", while a campodb of "" is kept as it is.
                    c.campodb = If(c.campodb, c.nomeColonna)
                    c.testoheader = If(c.testoheader, c.visualNameColumn)
                    ' The same fallback takes the save order from posizioneColonna when ordine is
                    ' Nothing.
                    c.ordine = If(c.ordine, c.posizioneColonna)
                Next
                ' The fourth argument is an empty string. The Boolean from saveFiltroACL is
                ' returned unchanged, and any exception it throws comes out through the Await.
                Dim ret As Boolean = saveFiltroACL(idACL, DettACL, ColonneACL, "")
                Return ret
            End Function
        )
    End Function
#End Region


End Class
