Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

Partial Public Class ITemplateColumn

    'Aggiunge al contenitore il controllo del tipo di colonna, con il suo binding
    Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
        ' binding stays Nothing for any column type not listed below, so that type still gets the
        ' shared ImageButton but with no DataBinding handler.
        Dim binding As EventHandler = Nothing
        ' The first four cases create their own control, add it and leave with Exit Sub. The
        ' remaining cases only choose a handler and fall through to the shared ImageButton built
        ' after End Select.
        Select Case colTipo
            Case IType.IntTextBox, IType.FloatTextBox
                ' The numeric textbox gets the column name as its ID and no DataBinding handler.
                NumTextBox = New RadNumericTextBox()
                NumTextBox.ID = colName
                container.Controls.Add(NumTextBox)
                Exit Sub
            ' The image takes the column's ImageURL and ImgVisibile, and ScortaBinding fills it
            ' when the row binds.
            Case IType.ImgScorta
                ImageCol = New Image()
                ImageCol.ImageUrl = ImageURL
                ImageCol.Visible = ImgVisibile
                AddHandler ImageCol.DataBinding, AddressOf ScortaBinding
                container.Controls.Add(ImageCol)
                Exit Sub
            Case IType.Checkbox
                CheckBox = New CheckBox()
                AddHandler CheckBox.DataBinding, AddressOf CheckBinding
                container.Controls.Add(CheckBox)
                Exit Sub
            Case IType.LblFormatted
                Label = New Label()
                AddHandler Label.DataBinding, AddressOf LabelValueBinding
                container.Controls.Add(Label)
                Exit Sub
            ' Both basket types share BasketBinding.
            Case IType.CarrelloInt, IType.CarrelloFloat : binding = AddressOf BasketBinding
            Case IType.ImgSceltaCli : binding = AddressOf SceltaClienteBinding
            Case IType.ImgScheda : binding = AddressOf ApriSchedaBinding
            Case IType.ImgContatti : binding = AddressOf ApriContattiBinding
            Case IType.ImgEccezioni : binding = AddressOf ApriEccezioniBinding
            Case IType.ImgStampa : binding = AddressOf StampaSchedaBinding
            Case IType.ImgDocuware : binding = AddressOf DocuwareBinding
            Case IType.ImgDelete : binding = AddressOf DeleteBinding
            Case IType.ImgApp : binding = AddressOf AppointmentBinding
            Case IType.ImgTempCamp : binding = AddressOf TempCampBinding
            Case IType.ImgEditVeloce : binding = AddressOf EditVeloceBinding
            Case IType.ImgMatriciale : binding = AddressOf ApriEditBinding
            Case IType.ImgNewsLetter : binding = AddressOf NewsLetterBinding
            Case IType.ImgRete : binding = AddressOf ApriReteBinding
        End Select
        ' Each InstantiateIn call creates a new ImageButton and overwrites the field, so the field
        ' holds only the control made for the most recent container. The same applies to
        ' NumTextBox, ImageCol, CheckBox and Label above.
        ImageButton = New ImageButton()
        ImageButton.ImageUrl = ImageURL
        ImageButton.Visible = ImgVisibile
        If binding IsNot Nothing Then AddHandler ImageButton.DataBinding, binding
        container.Controls.Add(ImageButton)
    End Sub

End Class
