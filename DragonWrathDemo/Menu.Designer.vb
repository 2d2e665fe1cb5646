Partial Class Menu
    Inherits System.Windows.Forms.Control

    ' Required designer variable.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        ' Required method for Designer support - do not modify
        ' the contents of this method with the code editor.
        Me.components = New System.ComponentModel.Container
    End Sub

End Class
