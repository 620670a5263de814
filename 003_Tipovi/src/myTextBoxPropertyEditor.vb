' Supplies a multiline 300 by 300 TextBox as the editor for a property and returns the box's text
' as the new value. The same TextBox instance is reused for every edit, and CurrentValue must not
' be Nothing.
Imports System.Windows.Forms
Public Class myTextBoxPropertyEditor
    Inherits PropertyEditorBase
    Private WithEvents myTextBox As New TextBox

    Protected Overrides Function GetEditControl(ByVal PropertyName As String, ByVal CurrentValue As Object) As Control
        Dim tekst As String = CurrentValue.ToString
        myTextBox.BorderStyle = BorderStyle.None
        myTextBox.Multiline = True
        myTextBox.AcceptsReturn = True
        myTextBox.Text = tekst
        myTextBox.Width = 300
        myTextBox.Height = 300

        myTextBox.BorderStyle = BorderStyle.None
        Return myTextBox
    End Function
    Protected Overrides Function GetEditedValue(ByVal EditControl As Control, ByVal PropertyName As String, ByVal OldValue As Object) As Object
        Return myTextBox.Text
    End Function
End Class
