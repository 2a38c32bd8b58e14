' Declares plain data holders nested in WcfUXManager, with no logic of their own: two private ones
' usable only from that class and two public ones, each just carrying string or integer values
' between callers.
Imports System.Runtime.Serialization.Json
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Syndication
Imports System.ServiceModel.Web
Imports System.Web
Imports General.General
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports Wcf_WsClasses
Imports System.Web.UI.WebControls
Imports SchedulerCore
Imports System.Web.Mail
Imports General.General.CDBFormatoData
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Public Class WcfUXManager
    Implements IWcfUXManager

    Partial Private Class DrakeVisualizzazione
        ''' <summary>
        ''' Every member here, including the gr flags, is typed String, so callers must parse or
        ''' compare text rather than booleans.
        ''' </summary>
        Public Property grEdit As String
        Public Property grDelete As String
        Public Property grCestino As String
        Public Property grEsporta As String
        Public Property grReport As String
        Public Property grMenu As String
        Public Property grFiltro As String
        Public Property Proprietario As String
        Public Property idDomini As String
        Public Property idUtente As String
        Public Property CRM_DOMINIO As String
        Public Property grPrint As String
        Public Property AclUserDefault As String
        Public Property NomeUtente As String
        Public Property DOMINIO_DESCRIZ As String
    End Class

    Private Class DrakeSearch
        Property Id As Integer
        Property NomeRicerca As String
        Property DescRicerca As String
        Property StringaParam As String
        ''' <summary>
        ''' Typed Integer here, whereas DrakeVisualizzazione keeps idUtente as a String, so moving a
        ''' user id between the two needs a conversion.
        ''' </summary>
        Property IdUtente As Integer
        Property IdDomini As String
        Property TypeRic As Integer
        Property FiltroGriglia As String
        Property Estendi As Integer
        Property Filtro As String
    End Class

    Public Class SkdModule
        Public Property Html As String
        ''' <summary>
        ''' Js is a public field rather than a property, so reflection that reads only properties
        ''' misses it, though Newtonsoft.Json serializes both by default.
        ''' </summary>
        Public Js As String
    End Class

    Public Class SkdFunction
        Public Property IdCampo As String
        ''' <summary>
        ''' Evento, NomeFunzione and CodiceFunzione are fields, unlike IdCampo, which is a property.
        ''' </summary>
        Public Evento As String
        Public NomeFunzione As String
        Public CodiceFunzione As String
    End Class

End Class
