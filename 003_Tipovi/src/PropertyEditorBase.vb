Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.Windows.Forms.Design

''' <summary>
''' A PropertyGrid editor that drops down the control a subclass gives, and takes the value back
''' from it when the drop-down closes.
''' </summary>
Public MustInherit Class PropertyEditorBase
    Inherits UITypeEditor

    ''' <summary>
    ''' Gets the property's name, which is empty when the grid gives no descriptor, and its current
    ''' value; the control it returns is the one dropped down.
    ''' </summary>
    Protected MustOverride Function GetEditControl(ByVal PropertyName As String, ByVal CurrentValue As Object) As Control
    ''' <summary>
    ''' Called with that same control once the drop-down has closed; what it returns becomes the
    ''' property's new value.
    ''' </summary>
    Protected MustOverride Function GetEditedValue(ByVal EditControl As Control, ByVal PropertyName As String, ByVal OldValue As Object) As Object

    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.DropDown
    End Function

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        ' Without a provider or its editor service nothing can be shown, so the old value comes
        ' back unchanged.
        If provider Is Nothing Then Return value
        Dim service As IWindowsFormsEditorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
        If service Is Nothing Then Return value
        Dim propertyName As String = If(context IsNot Nothing AndAlso context.PropertyDescriptor IsNot Nothing, context.PropertyDescriptor.Name, String.Empty)
        Dim ctl As Control = GetEditControl(propertyName, value)
        ' DropDownControl returns only when the drop-down closes, so the control is read
        ' afterwards.
        service.DropDownControl(ctl)
        Return GetEditedValue(ctl, propertyName, value)
    End Function
End Class
