' Declares property-only nested types that describe grid columns and their filters, field aliases,
' toolbar entries, access profiles, refinement options and saved grid views. The types hold no
' logic and share no state; other parts of WcfUtil fill and read them. DrakeGridColumn creates its
' own DrakeFilter, and DrakeToolbarItem nests into a tree through Children.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports Newtonsoft.Json
Imports Twilio
Imports TalvaVan.drake
Imports TalvaVan.keysmanager

Partial Public Class WcfUtil

    ''' <summary>
    ''' Every property here is a String, including ID, LUNGHEZZA, DECIMALI and the flag-like
    ''' ATTIVATO or REQUIRED, so any numeric or yes/no use of them needs an explicit conversion by
    ''' the caller.
    ''' </summary>
    Private Class DrakeAliasFieldAndInfo
        Property fieldName As String
        Property ID As String
        Property TABELLA As String
        Property CODICE As String
        Property CLASSE As String
        Property DescrizioneClasseAttributo As String
        Property TIPOLOGIA As String
        Property IDPADRE As String
        Property SURVEY As String
        Property DESCRIZIONE As String
        Property ETICHETTA As String
        Property TIPO As String
        Property LUNGHEZZA As String
        Property DECIMALI As String
        Property CONTROLLO As String
        Property WIDTH As String
        Property FORMAT As String
        Property VALDEFAULT As String
        Property VALDEFAULTMODIF As String
        Property REQUIRED As String
        Property DOMINI As String
        Property ATTIVATO As String
        Property INFILTRO As String
        Property INSCHEDA As String
        Property INTRUST As String
        Property INLINGUA As String
        Property utentemodifica As String
        Property datamodifica As String
        Property ORDINEDRP As String
        Property MASK As String
    End Class

    ''' <summary>
    ''' A toolbar entry that can hold child entries of its own type, so menus can nest to any depth.
    ''' </summary>
    Private Class DrakeToolbarItem
        Property Title As String
        Property Action As String
        Property Icon As String
        Property VisibleIf As String
        ''' <summary>
        ''' Children has no initializer and stays Nothing until assigned, so code that walks the
        ''' tree must check for Nothing before iterating.
        ''' </summary>
        Property Children As List(Of DrakeToolbarItem)
    End Class

    ''' <summary>
    ''' Column settings. Every property is String except enabled and the grid-view settings at the end.
    ''' </summary>
    Private Class DrakeGridColumn
        Property campodb As String
        Property enabled As Boolean
        Property tooltip As String
        Property classe As String
        Property tipologia As String
        Property speciale As String
        Property campodbgroup As String
        Property display As String
        Property editable As String
        Property filtro As String
        Property id As String
        Property idACL As String
        Property ordinamento As String
        Property ordine As String
        Property testoheader As String
        Property tipovisua As String
        Property formato As String
        Property visible As String
        Property widthcol As String
        Property fieldName As String

        ' Set by the grid-view helpers of WcfUtil.ViewDetail.svc.vb (and read back from ColACL in SaveACLChanges).
        Property allowColumnReordering As Boolean
        ''' <summary>
        ''' sort and sortOrder are Integers and read as 0 when never set, so an unset column cannot
        ''' be told apart from one explicitly given 0.
        ''' </summary>
        Property sort As Integer
        Property sortable As Boolean
        Property sortOrder As Integer
        Property width As String
        Property hdrText As String
        Property colType As String
        Property dataTableTpl As String
        ''' <summary>
        ''' The New initializer gives each column its own DrakeFilter at construction, so filter is
        ''' not Nothing unless code later assigns Nothing.
        ''' </summary>
        Property filter As New DrakeFilter
    End Class

    ''' <summary>
    ''' Column filter: an operator and the pattern it applies.
    ''' </summary>
    Private Class DrakeFilter
        ''' <summary>
        ''' The trailing underscore is needed because Operator is a reserved word in Visual Basic.
        ''' </summary>
        Property operator_ As String
        Property pattern As String
    End Class

    ''' <summary>
    ''' An access profile offered for a grid: its numeric code and description.
    ''' </summary>
    Friend Class DrakeACL
        ''' <summary>
        ''' An Integer, so an unset profile code reads as 0.
        ''' </summary>
        Property codAcl As Integer
        Property descrizione As String
    End Class

    ''' <summary>
    ''' A refinement option offered for a grid: its numeric code and description.
    ''' </summary>
    Friend Class DrakePerfezionamento
        Property codice As Integer
        Property descrizione As String
    End Class

    ''' <summary>
    ''' A company of a grid. GetDettaglioGriglia only builds an empty list of them.
    ''' </summary>
    Private Class DrakeCompany
    End Class

    ''' <summary>
    ''' A saved view of a grid. Every property is a String, so the gr flags such as grInsert or
    ''' grDelete hold text rather than Boolean values and must be compared as strings.
    ''' </summary>
    Friend Class DrakeVisualizzazione
        Property id As String
        Property idGriglia As String
        Property Categoria As String
        Property Descrizione As String
        Property utenti As String
        Property Standard As String
        Property grInsert As String
        Property grEdit As String
        Property grDelete As String
        Property grCestino As String
        Property grEsporta As String
        Property grReport As String
        Property grMenu As String
        Property grFiltro As String
        Property Proprietario As String
        Property idDomini As String
        Property idUtente As String

        ''' <summary>
        ''' These five properties follow the per-view settings above and add domain and user details
        ''' to a view.
        ''' </summary>
        Property CRM_DOMINIO As String
        Property grPrint As String
        Property AclUserDefault As String
        Property NomeUtente As String
        Property DOMINIO_DESCRIZ As String
    End Class

End Class
