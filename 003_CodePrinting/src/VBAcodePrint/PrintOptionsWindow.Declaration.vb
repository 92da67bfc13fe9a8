Imports System.Windows.Controls
Imports System.Windows
Imports BelveNex.Controls.Treeview


Namespace VBAcodePrint
Partial Class PrintOptionsWindow

	Inherits System.Windows.Window
	 

End Class
End Namespace
