' Declares private, data-only classes nested inside WcfUXManager that describe a dynamically
' configured grid: grid-level settings, per-field metadata, toolbar entries, column definitions
' and saved views. None of them has methods or logic, so any behaviour lives in the code that
' fills and reads them. Almost every property is a String, so numbers and flags arrive as text and
' readers must convert them. Unassigned String properties are Nothing, not empty strings.
Imports Wcf_WsClasses
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports Newtonsoft.Json
Imports System.Data.OleDb
Imports System.Web
Imports wcfXWT
Imports Wcf_wsRequestResponse
Imports System.Web.Script.Serialization
Imports General.JSON
Imports General
Imports System.Data.SqlClient

Partial Public Class WcfUXManager
    Implements IWcfUXManager
#Region "Repository Dinamica"
#Region "Class and structure"
    Partial Private Class DrakeGrid
        Public Property tpledit As String
        Public Property skin As String
        Public Property IdgContatti As String
        Public Property colstandard As String
    End Class
    ''' <summary>
    ''' Every property here is a String, including values that look numeric or flag-like such as
    ''' LUNGHEZZA, DECIMALI, REQUIRED and ATTIVATO. Code that reads them must parse or compare text
    ''' and must handle Nothing for fields that were never set.
    ''' </summary>
    Private Class DrakeAliasFieldAndInfo
        Public Property fieldName As String
        Public Property ID As String
        Public Property TABELLA As String
        Public Property CODICE As String
        Public Property CLASSE As String
        Public Property DescrizioneClasseAttributo As String
        Public Property TIPOLOGIA As String
        Public Property IDPADRE As String
        Public Property SURVEY As String
        Public Property DESCRIZIONE As String
        Public Property ETICHETTA As String
        Public Property TIPO As String
        Public Property LUNGHEZZA As String
        Public Property DECIMALI As String
        Public Property CONTROLLO As String
        Public Property WIDTH As String
        Public Property FORMAT As String
        Public Property VALDEFAULT As String
        Public Property VALDEFAULTMODIF As String
        Public Property REQUIRED As String
        Public Property DOMINI As String
        Public Property ATTIVATO As String
        Public Property INFILTRO As String
        Public Property INSCHEDA As String
        Public Property INTRUST As String
        Public Property INLINGUA As String
        Public Property utentemodifica As String
        Public Property datamodifica As String
        Public Property ORDINEDRP As String
        Public Property MASK As String
    End Class
    ''' <summary>
    ''' Forms a tree: each item can hold child items of the same type. Children is never initialised
    ''' here, so it is Nothing until assigned, and code walking the tree must check for that before
    ''' iterating.
    ''' </summary>
    Private Class DrakeToolbarItem

        Public Property Title As String
        Public Property Action As String
        Public Property Icon As String
        Public Property VisibleIf As String
        ''' <summary>
        ''' A leaf item has Children as Nothing or an empty list, and code that walks the tree has
        ''' to accept both.
        ''' </summary>
        Public Property Children As List(Of DrakeToolbarItem)
        Public Property CheckField As String
        Public Property CheckId As String
        Public Property Visibility As String

    End Class
    ''' <summary>
    ''' Mixes types: enabled and Obbligatoria are Booleans, while related switches such as visible,
    ''' editable and filtro are Strings. The two kinds need different checks.
    ''' </summary>
    Private Class DrakeGridColumn

        Public Property campodb As String
        ''' <summary>
        ''' As a Boolean it defaults to False, so a column stays disabled unless this is set
        ''' explicitly.
        ''' </summary>
        Public Property enabled As Boolean
        Public Property tooltip As String
        Public Property classe As String
        Public Property tipologia As String
        Public Property speciale As String
        Public Property campodbgroup As String
        Public Property display As String
        Public Property editable As String
        Public Property filtro As String
        Public Property id As String
        Public Property idACL As String
        Public Property ordinamento As String
        Public Property ordine As String
        Public Property testoheader As String
        Public Property tipovisua As String
        Public Property formato As String
        Public Property visible As String
        Public Property widthcol As String
        Public Property fieldName As String
        ' Set from TBUXGRID_GRIDCOLUMNS / TBUXGRID_CONFIGUREDCOLUMNS by the column readers of
        ' WcfUXManager.ViewDetail.vb (UTCODICE, UTAPPLICATIVO, UTVISUALNAMECOLUMN, UTNOMECOLONNA, UTCODAMBITO,
        ' UTCODMODULO, UTCODVISUALIZZAZIONE, POSIZIONECOLONNA).
        Public Property idGridColumn As String
        Public Property nomeApplicativo As String
        Public Property visualNameColumn As String
        Public Property nomeColonna As String
        Public Property codAmbito As String
        Public Property codModulo As String
        Public Property codVisualizzazione As String
        Public Property posizioneColonna As String
        ''' <summary>
        ''' Also defaults to False, so a column counts as optional unless something sets this.
        ''' </summary>
        Public Property Obbligatoria As Boolean
    End Class
    Partial Private Class DrakeVisualizzazione

        ''' <summary>
        ''' The id and the Standard and grInsert flags are all kept as text, so comparisons on them
        ''' are string comparisons.
        ''' </summary>
        Public Property id As String
        Public Property idGriglia As String
        Public Property Categoria As String
        Public Property Descrizione As String
        Public Property utenti As String
        Public Property Standard As String
        Public Property grInsert As String

    End Class
#End Region



#End Region
End Class
