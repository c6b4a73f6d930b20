Public Class FormSelectDevice

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Runs after InitializeComponent so the designer's controls exist to be styled.
        Apply(Me)

    End Sub
End Class
