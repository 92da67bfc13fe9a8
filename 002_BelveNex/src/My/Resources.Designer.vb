Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>The plain strings of My/Resources.resx (the control's captions and names).</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("BelveNex.PrintPreview.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Common() As String
            Get
                Return ResourceManager.GetString("Common")
            End Get
        End Property

        Friend ReadOnly Property [Nothing]() As String
            Get
                Return ResourceManager.GetString("Nothing")
            End Get
        End Property

        Friend ReadOnly Property S1PrintPreviewControl() As String
            Get
                Return ResourceManager.GetString("S1PrintPreviewControl")
            End Get
        End Property

        Friend ReadOnly Property S1PrintPreviewCotrol() As String
            Get
                Return ResourceManager.GetString("S1PrintPreviewCotrol")
            End Get
        End Property

        Friend ReadOnly Property PrintPreviewControl() As String
            Get
                Return ResourceManager.GetString("PrintPreviewControl")
            End Get
        End Property

        Friend ReadOnly Property ReadingComponent() As String
            Get
                Return ResourceManager.GetString("ReadingComponent")
            End Get
        End Property

        Friend ReadOnly Property Initialise() As String
            Get
                Return ResourceManager.GetString("Initialise")
            End Get
        End Property

        Friend ReadOnly Property SaveSource() As String
            Get
                Return ResourceManager.GetString("SaveSource")
            End Get
        End Property

        Friend ReadOnly Property SaveModule() As String
            Get
                Return ResourceManager.GetString("SaveModule")
            End Get
        End Property

        Friend ReadOnly Property SaveAction() As String
            Get
                Return ResourceManager.GetString("SaveAction")
            End Get
        End Property

        Friend ReadOnly Property PrintAction() As String
            Get
                Return ResourceManager.GetString("PrintAction")
            End Get
        End Property

        Friend ReadOnly Property SaveTitle() As String
            Get
                Return ResourceManager.GetString("SaveTitle")
            End Get
        End Property

        Friend ReadOnly Property reports() As String
            Get
                Return ResourceManager.GetString("reports")
            End Get
        End Property

        Friend ReadOnly Property PrinterMissing() As String
            Get
                Return ResourceManager.GetString("PrinterMissing")
            End Get
        End Property

        Friend ReadOnly Property PaintSourceMember() As String
            Get
                Return ResourceManager.GetString("PaintSourceMember")
            End Get
        End Property

        Friend ReadOnly Property PaintFragmentMember() As String
            Get
                Return ResourceManager.GetString("PaintFragmentMember")
            End Get
        End Property

        Friend ReadOnly Property ToolbarZoomToolTag() As String
            Get
                Return ResourceManager.GetString("ToolbarZoomToolTag")
            End Get
        End Property

        Friend ReadOnly Property Zoom() As String
            Get
                Return ResourceManager.GetString("Zoom")
            End Get
        End Property

        Friend ReadOnly Property newPrintPreview() As String
            Get
                Return ResourceManager.GetString("newPrintPreview")
            End Get
        End Property

    End Module
End Namespace
