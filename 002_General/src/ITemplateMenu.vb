Imports Telerik.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI.Calendar
Imports System.Data
Imports System.Drawing
Imports System.Web.UI

''' Classe per la gestione dei menu chk
Public Class ITemplateMenu

    Implements ITemplate

    ''' <summary>
    ''' Created through the parameterless ParamGriglie constructor, so the menu needs a live
    ''' HttpContext. Only ImgFolder is used, to prefix each row's image file name.
    ''' </summary>
    Dim GridSettings As New ParamGriglie
    ''' <summary>
    ''' These control fields are reassigned on every loop pass. After InstantiateIn they point at
    ''' the last row's controls, and Btn points at the update button.
    ''' </summary>
    Protected ImageButton As ImageButton
    Protected ChkBox As CheckBox
    Protected Etichetta As Label
    Protected Btn As Button

    Enum IType
        MenuChk = 1
    End Enum

    Dim colName As String
    Dim colTipo As Integer
    Dim Image As String = ""
    Dim dt2Bind As DataTable

    Public Property ImageURL() As String
        Get
            Return Image
        End Get
        Set(ByVal Value As String)
            Image = Value
        End Set
    End Property

    ''' <summary>
    ''' Must be non-null before InstantiateIn runs for MenuChk, because its Rows are enumerated
    ''' directly.
    ''' </summary>
    Public Property DatiDaBindare() As DataTable
        Get
            Return dt2Bind
        End Get
        Set(ByVal Value As DataTable)
            dt2Bind = Value
        End Set
    End Property

    '*******************************************************************
    'Costruttore della classe
    '*******************************************************************
    Public Sub New(ByVal cName As String, ByVal cTipo As ITemplateMenu.IType, Optional ByVal DataToBind As DataTable = Nothing)
        colName = cName
        colTipo = CType(cTipo, Integer)
        dt2Bind = DataToBind
    End Sub

    '********************************************************************
    'Metodo ITemplate
    '********************************************************************
    Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
        ' Only MenuChk (1) builds anything. Any other value leaves the container empty.
        Select Case colTipo
            Case 1
                ' For each row, adds in order a blank checkbox, an image from the "immagine"
                ' column and a label from "Descrizione" ending in "<BR>", so every row renders on
                ' its own line. For example, two rows add six controls before the single
                ' "Aggiorna" button.
                For Each r As DataRow In DatiDaBindare.Rows
                    'aggiungo la checkbox
                    ChkBox = New CheckBox
                    ChkBox.Text = ""

                    ImageButton = New ImageButton()
                    ImageButton.ImageUrl = GridSettings.ImgFolder & r("immagine")

                    Etichetta = New Label
                    Etichetta.Text = "&nbsp;" & r("Descrizione") + "<BR>"
                    ' No IDs are set, so posted checkbox states are matched only by position. On
                    ' postback the template must be rebuilt from the same rows in the same order.
                    container.Controls.Add(ChkBox)
                    container.Controls.Add(ImageButton)
                    container.Controls.Add(Etichetta)
                Next
                Btn = New Button
                Btn.Text = "Aggiorna"
                container.Controls.Add(Btn)
        End Select
    End Sub

End Class
