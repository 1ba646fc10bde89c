''' <summary>
''' Fixed-size, always-on-top dialog with no controls; the designer code sets all of its settings.
''' </summary>
Public Class F_Calculator_Arguments

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call

	End Sub

End Class
