Imports System
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.Windows.Forms.Design

''' <summary>
''' Drop-down editor that offers the names of the mail configurations for EMailConfiguration.
''' </summary>
Public Class JobManagerMailConfigsEditor_cls
    Inherits UITypeEditor
    ''' <summary>
    ''' Kept in a field so the selection handler can close the drop-down.
    ''' </summary>
    Private EditorService As IWindowsFormsEditorService

    ''' <summary>
    ''' Shared by all editor instances. Fill it before the drop-down opens, or the list shows no
    ''' entries.
    ''' </summary>
    Public Shared JobManagerMailConfigs As New List(Of String)

    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        ' Tell designer to show drop-down list.
        Return UITypeEditorEditStyle.DropDown
    End Function

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        EditorService = DirectCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
        ' Editing support service unavailable.
        If EditorService Is Nothing Then
            ' Default processing.
            Return MyBase.EditValue(context, provider, value)
        End If

        Dim RetValue As String

        ' Prepare UI control used to select value.
        Dim ListBox As New ListBox()
        ListBox.BorderStyle = BorderStyle.None

        ' Handle ListBox's SelectedIndexChanged event.
        AddHandler ListBox.SelectedIndexChanged, AddressOf Listbox_ItemSelected

        ' Populate ListBox.
        ListBox.Items.AddRange(JobManagerMailConfigs.ToArray)

        ' Show drop-down list to user.
        EditorService.DropDownControl(ListBox)

        ' After control closed check whether user selected a value and
        ' return it
        If ListBox.SelectedItem Is Nothing Then
            ' Closing without a choice keeps the current value, also when it is still Nothing.
            RetValue = value?.ToString
        Else
            RetValue = ListBox.SelectedItem.ToString
        End If

        ' Release UI control user made selection.
        ListBox.Dispose()

        Return RetValue

    End Function

    ' Handle ListBox's SelectedIndexChanged event.
    Private Sub Listbox_ItemSelected(ByVal sender As Object, ByVal e As EventArgs)
        ' Picking an entry closes the drop-down at once, and EditValue then continues after
        ' DropDownControl.
        EditorService.CloseDropDown()
    End Sub
End Class
