Partial Public Class Form1

    ''' <summary>
    ''' Form whose grid Main fills with the loaded data for inspection.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

End Class
