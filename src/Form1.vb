Public Class Form1

    ''' <summary>
    ''' InitializeComponent must run first, since designer components exist only afterwards.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

End Class
