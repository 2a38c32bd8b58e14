' Declares, inside the partial WcfUXManager class, an enumeration of named integer codes: five
' fixed, non-consecutive values and a consecutive block of custom codes.
Imports System.ServiceModel
Imports System.ServiceModel.Web

Imports System.Web
Imports System.Web.Hosting
Imports System.Web.Caching

Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO.Compression

Imports System.ServiceModel.Activation
Imports System.Web.UI
Imports Wcf_WsClasses
Imports System.Math
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports CrystalDecisions.CrystalReports.Engine
Imports WebReportPrint

Partial Public Class WcfUXManager

    Public Enum GridSpecialColumns
        Contatti = 11
        Selezione = 15
        Appuntamenti = 16
        EditVeloce = 18
        Newsletter = 20

        ''' <summary>
        ''' Only Custom1 has an explicit value, so Custom2 through Custom9 take each next integer,
        ''' making Custom9 equal 9999; inserting a member here would shift every later value.
        ''' </summary>
        Custom1 = 9991
        Custom2
        Custom3
        Custom4
        Custom5
        Custom6
        Custom7
        Custom8
        Custom9
    End Enum

End Class
