' Stand-in for Telerik.Web.UI (Telerik UI for ASP.NET AJAX), a commercial control library that is not
' served here. It holds only what 002_General calls (ITemplateColumn.vb, SqlParser.vb): the control
' types with the members read there. SqlParser picks a control by GetType.Name, so the class names
' are the library's. The controls are plain System.Web controls; no Telerik client-side behaviour.
' Nothing is used from Telerik.Web.UI.Calendar (it is only imported), so that namespace is not declared.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Global.Telerik.Web.UI

    ''' <summary>Numeric text box (ITemplateColumn declares a field of this type only).</summary>
    Public Class RadNumericTextBox
        Inherits WebControl
    End Class

    ''' <summary>Drop-down: the value of the chosen item and the typed text.</summary>
    Public Class RadComboBox
        Inherits WebControl

        Public Property SelectedValue As String = ""
        Public Property Text As String = ""
    End Class

    ''' <summary>Date and time picker: the chosen date as Object (Nothing when none).</summary>
    Public Class RadDateTimePicker
        Inherits WebControl

        Public Property DbSelectedDate As Object
    End Class

    ''' <summary>A data row of a grid: the naming container of the controls in its cells,
    ''' holding the row it was bound to (a DataRowView when bound to a DataTable).</summary>
    Public Class GridDataItem
        Inherits TableRow
        Implements INamingContainer

        Public Property DataItem As Object
    End Class

End Namespace
