' Exposes the main window of PrintHelpers.VbeInstance as an IWin32Window, reading its handle on
' each access, so dialogs can use it as owner.
Imports System.Windows.Forms

Namespace CodePrinting
Friend Class MainWindowOwner
    Implements IWin32Window

    Public Overridable ReadOnly Property Handle() As IntPtr Implements IWin32Window.Handle

        Get
            Return New IntPtr(PrintHelpers.VbeInstance.MainWindow.HWnd)
        End Get

    End Property

End Class
End Namespace
