Imports System.Windows
Imports System.Windows.Controls

Namespace VBAcodePrint
    Partial Friend Class PrintOptionsWindow
        Inherits Window

#Region "Public Properties"

        'Line Numbers Tab

        'Bitmaps Tab

        'Connecting Lines

        'Coversheet

        'Dividers

        'Fonts and colours

        'General

        'Indenting

        'Index

        'Line Numbers

#End Region
    End Class
End Namespace
