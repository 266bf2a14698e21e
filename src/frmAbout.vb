' The About dialog of Trend: the component's name and version, read from its assembly.
Public Class frmAbout
    Inherits Form

    Private Shared m_DefInstance As frmAbout

    ''' <summary>
    ''' Keeps one shared dialog and makes a new one when none exists or the last one was disposed,
    ''' since a disposed form cannot be shown again.
    ''' </summary>
    Public Shared ReadOnly Property DefInstance() As frmAbout
        Get
            If m_DefInstance Is Nothing OrElse m_DefInstance.IsDisposed Then m_DefInstance = New frmAbout()
            Return m_DefInstance
        End Get
    End Property

    Public Sub New()
        Dim asmName As Reflection.AssemblyName = GetType(Trend).Assembly.GetName()
        Dim lblAbout As New Label, btnOK As New Button
        Me.Text = "About " & asmName.Name
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        ' The 300-pixel width leaves 12-pixel margins round the 276-wide label, and the button's
        ' right edge, 213 + 75 = 288, lines up with the label's.
        Me.ClientSize = New Size(300, 100)
        lblAbout.Text = asmName.Name & vbCrLf & "Version " & asmName.Version.ToString()
        lblAbout.SetBounds(12, 12, 276, 40)
        btnOK.Text = "OK"
        ' Clicking OK closes the dialog when it is shown modally, and AcceptButton lets Enter do
        ' the same.
        btnOK.DialogResult = DialogResult.OK
        btnOK.SetBounds(213, 65, 75, 23)
        Me.AcceptButton = btnOK
        Me.Controls.Add(lblAbout)
        Me.Controls.Add(btnOK)
    End Sub
End Class
