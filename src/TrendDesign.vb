Imports System.Windows.Forms.Design

Namespace Design

    ' The designer of the Trend control.
    Public Class TrendDesigner
        Inherits ControlDesigner
    End Class

    ' Editing the component opens a dialog with the Trend's properties; True when one was changed.
    Public Class TrendComponentEditor
        Inherits WindowsFormsComponentEditor

        Public Overrides Function EditComponent(ByVal context As ITypeDescriptorContext, ByVal component As Object, ByVal owner As IWin32Window) As Boolean
            Dim bChanged As Boolean = False
            Using frm As New Form, grid As New PropertyGrid, btnOK As New Button
                frm.Text = TypeDescriptor.GetComponentName(component)
                frm.Size = New Size(400, 500)
                grid.Dock = DockStyle.Fill
                grid.SelectedObject = component
                AddHandler grid.PropertyValueChanged, Sub(sender, e) bChanged = True
                btnOK.Text = "OK"
                btnOK.Dock = DockStyle.Bottom
                btnOK.DialogResult = DialogResult.OK
                frm.AcceptButton = btnOK
                frm.Controls.Add(grid)
                frm.Controls.Add(btnOK)
                frm.ShowDialog(owner)
            End Using
            Return bChanged
        End Function
    End Class

End Namespace
