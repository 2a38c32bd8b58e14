Imports Telerik.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI.Calendar
Imports System.Data
Imports System.Web.UI

''' Classe per la gestione delle colonne Itemplate
Partial Public Class ITemplateColumn

    Implements ITemplate

    'Riferimento dell'oggetto che lancia il comando iniziale
    Public Event InseritaRigaCarrello()

    ''' <summary>
    ''' Built with the parameterless ParamGriglie constructor, so every ITemplateColumn needs a live
    ''' HttpContext and fetches the settings file over HTTP when it is created. Only its ImgFolder
    ''' is read here, to prefix the image file names chosen in ScortaBinding.
    ''' </summary>
    Dim GridSettings As New ParamGriglie
    ''colonna template
    Protected NumTextBox As RadNumericTextBox
    Protected ImageCol As Image
    ''' <summary>
    ''' Column name looked up in the row's DataRowView by LabelValueBinding. colFormat and colType
    ''' below hold the optional format string and type name from the constructor, and together they
    ''' decide how that value is turned into text.
    ''' </summary>
    Dim colName As String
    Dim colTipo As Integer
    Dim colFormat As String
    Dim colType As String
    Dim Image As String = ""
    Protected ImageButton As ImageButton
    ''' <summary>
    ''' Defaults to True, so bound controls stay shown unless ImgVisibile is set to False.
    ''' </summary>
    Dim Visibile As Boolean = True
    Dim Valore As String = ""
    Dim Action As String = ""
    ''' <summary>
    ''' Client script that the image-button binding handlers put in front of "return false;". When
    ''' it is left empty, the button only cancels its own postback.
    ''' </summary>
    Dim Click As String = ""
    Dim Qualita As Integer
    Dim CampoDb As String
    Dim dt2Bind As DataTable
    Dim ItemArtBasket As String
    ''' <summary>
    ''' The ActionURL and ImgVisibile setters touch Label and ImageButton only if they already
    ''' exist. A value set earlier is kept only in the backing field.
    ''' </summary>
    Protected Label As Label
    Protected CheckBox As CheckBox
    Enum TipoAzione
        CarrelloInt_Click = 1
        CarrelloFloat_Click = 2
    End Enum
    ''' <summary>
    ''' Column kinds passed to the constructor. Only the Integer value is kept, in colTipo, so it is
    ''' the numbers that identify a kind. 14 is not assigned.
    ''' </summary>
    Enum IType
        IntTextBox = 1
        FloatTextBox = 2
        CarrelloInt = 3
        CarrelloFloat = 4
        ImgScorta = 5
        ImgSceltaCli = 6
        ImgScheda = 7
        ImgContatti = 8
        ImgEccezioni = 9
        ImgStampa = 10
        ImgDocuware = 11
        ImgDelete = 12
        Checkbox = 13
        ImgRowSel = 15
        ImgApp = 16
        ImgTempCamp = 17
        ImgEditVeloce = 18
        ImgMatriciale = 19
        ImgNewsLetter = 20
        ImgRete = 21
        LblFormatted = 22
        Custom = 9999
    End Enum

    Public Property ImageURL() As String
        Get
            Return Image
        End Get
        Set(ByVal Value As String)
            Image = Value
        End Set
    End Property

    '**********************************************************
    'Visibile
    '**********************************************************
    Public Property ImgVisibile() As Boolean
        Get
            Return Visibile
        End Get
        Set(ByVal Value As Boolean)
            Visibile = Value
            ' Keeps an existing button in step with the flag. Handlers that read ImgVisibile at
            ' binding time pick up the new value either way.
            If Not ImageButton Is Nothing Then ImageButton.Visible = Value
        End Set
    End Property

    '**********************************************************
    'Campo della tabella database con cui connettersi
    '**********************************************************
    Public Property RecuperoVal() As String
        Get
            Return Valore
        End Get
        Set(ByVal Value As String)
            Valore = Value
        End Set
    End Property

    '**********************************************************
    'ImgDataField:Campo della tabella dei parametri. 
    'DataField verrà mascherato, l'utente vedrà solo l'Img
    '**********************************************************
    Public Property ImgDataField() As String
        Get
            Return CampoDb
        End Get
        Set(ByVal Value As String)
            CampoDb = Value
        End Set
    End Property

    '**********************************************************
    'Item Id
    '**********************************************************
    Public Property BasketIDItem() As String
        Get
            Return ItemArtBasket
        End Get
        Set(ByVal Value As String)
            ItemArtBasket = Value
        End Set
    End Property

    '**********************************************************
    'Action URL
    '**********************************************************
    Public Property ActionURL() As String
        Get
            Return Action
        End Get
        Set(ByVal Value As String)
            Action = Value
            ' Copies the new value into the label at once when the label exists.
            If Not Label Is Nothing Then Label.Text = Action
        End Set
    End Property

    '**********************************************************
    'Onclick
    '**********************************************************
    Public Property [OnClick]() As String
        Get
            Return Click
        End Get
        Set(ByVal Value As String)
            Click = Value
        End Set
    End Property

    '*******************************************************************
    'Costruttore della classe
    '*******************************************************************
    Public Sub New(ByVal cName As String, ByVal cTipo As ITemplateColumn.IType, Optional ByVal DataToBind As DataTable = Nothing, Optional ByVal format As String = "", Optional ByVal type As String = "")
        ' DataToBind, format and type are optional. When format is left empty, LabelValueBinding
        ' shows raw text. Type must be exactly "DateTime", "Double" or "Integer" for formatting to
        ' apply.
        colName = cName
        colTipo = CType(cTipo, Integer)
        dt2Bind = DataToBind
        colFormat = format
        colType = type
    End Sub


    ''' <summary>
    ''' Sender must be an ImageButton inside a data-bound row whose DataItem is a DataRowView.
    ''' NamingContainer is held as Object, so DataItem is resolved late at run time.
    ''' </summary>
    Private Sub BasketBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ImgBasket As ImageButton = CType(sender, ImageButton)
        Dim DRV As Object = ImgBasket.NamingContainer
        Dim rowItem As DataRowView
        rowItem = CType(DRV.DataItem, DataRowView)
        ' A row with a null CODICE leaves CommandName and CommandArgument unset, so clicking that
        ' button raises no ADDBASKET command.
        If Not (IsDBNull(rowItem("CODICE"))) Then

            ImgBasket.CommandArgument = CType(rowItem("CODICE"), String) 
            ' Command events bubble from the button to the containing grid, which can react to the
            ' ADDBASKET name and read the item code from CommandArgument.
            ImgBasket.CommandName = "ADDBASKET"

        End If
    End Sub


    ''' <summary>
    ''' Appending "return false;" to the configured script stops the browser from posting back, so
    ''' the click runs only client code. For example, Click "open(5);" gives "open(5);return
    ''' false;". Click must therefore end with a statement separator.
    ''' </summary>
    Private Sub ApriSchedaBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ImgScheda As ImageButton = CType(sender, ImageButton)
        ImgScheda.ToolTip = "Apri Scheda"
        ImgScheda.OnClientClick = Click & "return false;"
        ' Visibility is read at binding time, so ImgVisibile must be set before the grid binds.
        ImgScheda.Visible = ImgVisibile
    End Sub

    ''' <summary>
    ''' Reads the column named by RecuperoVal from the row. A null or empty value leaves the
    ''' checkbox in its current state.
    ''' </summary>
    Private Sub CheckBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ImgCheck As CheckBox = CType(sender, CheckBox)
        Dim DRV As Object = ImgCheck.NamingContainer
        Dim rowItem As DataRowView
        rowItem = CType(DRV.DataItem, DataRowView)
        If Not (IsDBNull(rowItem(RecuperoVal))) Then
            If Not (String.IsNullOrEmpty(rowItem(RecuperoVal))) Then
                ' Relies on implicit conversion to Boolean. "True"/"False" text converts, and
                ' numeric values give False for 0 and True otherwise. Any other text throws
                ' InvalidCastException.
                ImgCheck.Checked = rowItem(RecuperoVal)
            End If
        End If
        ImgCheck.Visible = ImgVisibile
    End Sub

    ''' <summary>
    ''' Follows the same client-click pattern as ApriSchedaBinding but has no visibility step, so
    ''' ImgVisibile has no effect on these buttons. The same holds for the stampa, contatti,
    ''' eccezioni, edit, template, edit-veloce and rete handlers.
    ''' </summary>
    Private Sub AppointmentBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim ImgScheda As ImageButton = CType(sender, ImageButton)
        ImgScheda.ToolTip = "Azioni"
        ImgScheda.OnClientClick = Click & "return false;"
    End Sub

    Private Sub StampaSchedaBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ImgStamp As ImageButton = CType(sender, ImageButton)
        ImgStamp.ToolTip = "Stampa Scheda"
        ImgStamp.OnClientClick = Click & "return false;"
    End Sub

    Private Sub DocuwareBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ImgDocuware As ImageButton = CType(sender, ImageButton)
        ImgDocuware.ToolTip = "Documenti Docuware"
        ImgDocuware.Visible = ImgVisibile
        ImgDocuware.OnClientClick = Click & "return false;"
    End Sub

    ''' <summary>
    ''' Visibility follows ImgVisibile, so one column setting hides the delete button on every row.
    ''' The click runs only the Click script.
    ''' </summary>
    Private Sub DeleteBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ImgDel As ImageButton = CType(sender, ImageButton)
        ImgDel.ToolTip = "Elimina"
        ImgDel.Visible = ImgVisibile
        ImgDel.OnClientClick = Click & "return false;"
    End Sub

    Private Sub NewsLetterBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ImgNwL As ImageButton = CType(sender, ImageButton)
        ImgNwL.ToolTip = "Invia NewsLetter"
        ImgNwL.Visible = ImgVisibile
        ImgNwL.OnClientClick = Click & "return false;"
    End Sub

    Private Sub ApriContattiBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ImgContatti As ImageButton = CType(sender, ImageButton)
        ImgContatti.ToolTip = "Contatti"
        ImgContatti.OnClientClick = Click & "return false;"
    End Sub

    Private Sub ApriEccezioniBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ImgContatti As ImageButton = CType(sender, ImageButton)
        ImgContatti.ToolTip = "Eccezioni"
        ImgContatti.OnClientClick = Click & "return false;"
    End Sub

    Private Sub ApriEditBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ImgEdit As ImageButton = CType(sender, ImageButton)
        ImgEdit.ToolTip = "Edita"
        ImgEdit.OnClientClick = Click & "return false;"
    End Sub

    Private Sub TempCampBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ImgTmpCmp As ImageButton = CType(sender, ImageButton)
        ImgTmpCmp.ToolTip = "Definizione scheda dati"
        ImgTmpCmp.OnClientClick = Click & "return false;"
    End Sub

    Private Sub EditVeloceBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ImgTmpCmp As ImageButton = CType(sender, ImageButton)
        ImgTmpCmp.ToolTip = "Edit Veloce"
        ImgTmpCmp.OnClientClick = Click & "return false;"
    End Sub

    ''' <summary>
    ''' Reads CODCONTO. When it is null the button gets neither a command nor a tooltip, so clicking
    ''' it raises no SCEGLICLI command.
    ''' </summary>
    Private Sub SceltaClienteBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ImgSceltaCliente As ImageButton = CType(sender, ImageButton)
        Dim DRV As Object = ImgSceltaCliente.NamingContainer
        Dim rowItem As DataRowView
        rowItem = CType(DRV.DataItem, DataRowView)
        If Not (IsDBNull(rowItem("CODCONTO"))) Then
            ' Assigning the column object to a String property relies on implicit conversion, so a
            ' numeric account code becomes its text form.
            ImgSceltaCliente.CommandArgument = rowItem("CODCONTO")
            ImgSceltaCliente.CommandName = "SCEGLICLI"
            ImgSceltaCliente.ToolTip = "Scegli Cliente"
        End If
    End Sub

    Private Sub ApriReteBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ImgRete As ImageButton = CType(sender, ImageButton)
        ImgRete.ToolTip = "Apri Rete"
        ImgRete.OnClientClick = Click & "return false;"
    End Sub

    ''' <summary>
    ''' Uses the Telerik GridDataItem as the naming container and colName as the column. The chosen
    ''' type matters only when colFormat is not empty.
    ''' </summary>
    Private Sub LabelValueBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim lblValue As Label = CType(sender, Label)
        Dim DRV As GridDataItem
        DRV = CType(lblValue.NamingContainer, GridDataItem)
        If colFormat <> "" Then
            Try
                ' The value is first turned into text and then parsed with the current culture.
                ' For example, type "Double", format "0.00" and value 3.5 give "3.50".
                Select Case colType
                    Case "DateTime"
                        lblValue.Text = Format(CTYpe(CType(DRV.DataItem, DataRowView)(colName).ToString, Date), colFormat)
                    Case "Double"
                        lblValue.Text = Format(CTYpe(CType(DRV.DataItem, DataRowView)(colName).ToString, Double), colFormat)
                    Case "Integer"
                        lblValue.Text = Format(CTYpe(CType(DRV.DataItem, DataRowView)(colName).ToString, Integer), colFormat)
                    Case Else
                        lblValue.Text = CType(DRV.DataItem, DataRowView)(colName).ToString
                End Select
            Catch ex As Exception
                lblValue.Text = CType(DRV.DataItem, DataRowView)(colName).ToString
            End Try
        Else
            lblValue.Text = CType(DRV.DataItem, DataRowView)(colName).ToString
        End If
    End Sub

    '*****************************************************************************
    'Binding dell'immagine alla scorta
    '*****************************************************************************
    Private Sub ScortaBinding(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Maps an integer status code from the ImgDataField column to an image under
        ' GridSettings.ImgFolder and a tooltip. For example, 3 gives "~/Images/bassa.gif" with
        ' tooltip "Bassa".
        Dim ImgInfoScorta As Image = CType(sender, Image)

        Dim DRV As Object = ImgInfoScorta.NamingContainer
        Dim rowItem As DataRowView
        rowItem = CType(DRV.DataItem, DataRowView)
        If Not (IsDBNull(rowItem(ImgDataField))) Then
            ' CInt throws on non-numeric values. Code 6, and any value outside 1-5 and 7-9,
            ' matches no case and leaves the image and tooltip as they were.
            Select Case CInt(rowItem(ImgDataField))
                Case 1
                    ImgInfoScorta.ImageUrl = GridSettings.ImgFolder & "nessuna.gif"
                    ImgInfoScorta.ToolTip = "Nessuna"
                Case 2
                    ImgInfoScorta.ImageUrl = GridSettings.ImgFolder & "nessuna.gif"
                    ImgInfoScorta.ToolTip = "Nessuna"
                Case 3
                    ImgInfoScorta.ImageUrl = GridSettings.ImgFolder & "bassa.gif"
                    ImgInfoScorta.ToolTip = "Bassa"
                Case 4
                    ImgInfoScorta.ImageUrl = GridSettings.ImgFolder & "buona.gif"
                    ImgInfoScorta.ToolTip = "Buona"
                Case 5
                    ImgInfoScorta.ImageUrl = GridSettings.ImgFolder & "ottimo.gif"
                    ImgInfoScorta.ToolTip = "Ottima"
                Case 7
                    ImgInfoScorta.ImageUrl = GridSettings.ImgFolder & "RigaT.gif"
                    ImgInfoScorta.ToolTip = "Totalmente lavorato"
                Case 8
                    ImgInfoScorta.ImageUrl = GridSettings.ImgFolder & "RigaA.gif"
                    ImgInfoScorta.ToolTip = "Parzialmente in lavorazione"
                Case 9
                    ImgInfoScorta.ImageUrl = GridSettings.ImgFolder & "RigaN.gif"
                    ImgInfoScorta.ToolTip = "Non in lavorazione"
            End Select
        Else
            ' A null status shows the same image and tooltip as codes 1 and 2.
            ImgInfoScorta.ImageUrl = GridSettings.ImgFolder & "nessuna.gif"
            ImgInfoScorta.ToolTip = "Nessuna"
        End If
    End Sub

    '*****************************************************************************
    'Lancio script di apertura form quando clicco su una cella della griglia
    '*****************************************************************************
    Private Sub ApriScheda_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The command argument is placed inside a script tag as raw JavaScript, so it must hold
        ' client code rather than a data value.
        Dim scriptString As String = "<script language=""javascript"">" & CType(sender, ImageButton).CommandArgument.ToString & "</script>"
        Dim ptype As Type = CType(sender, ImageButton).NamingContainer.Page.GetType()
        ' Registered under the fixed key "Carrello" for the page type. ASP.NET emits only one
        ' block per type and key, so a second registration in the same request adds no script.
        CType(sender, ImageButton).NamingContainer.Page.ClientScript.RegisterClientScriptBlock(ptype, "Carrello", scriptString)
    End Sub

End Class
