Imports System.Globalization
Imports System.Threading

Namespace CodePrinting
''' <summary>
''' Remembers the thread's culture and UI culture when it is constructed. ApplyCulture builds a
''' separate target culture that is exposed through OverrideCulture and never assigned to the
''' thread. RestoreUiCulture writes the saved UI culture back, so the object must be constructed
''' before any code changes the thread's UI culture.
''' </summary>
Friend Class CultureSwitcher

    ''' <summary>
    ''' Passed as the file context to the log at the start of each method.
    ''' </summary>
    Private Const msFILE_NAME As String = "clsCulture"
    ''' <summary>
    ''' Holds the CultureInfo reference taken in the constructor, so a later culture assigned to the
    ''' thread does not alter it; it stays Nothing if the log call before the capture throws,
    ''' because that exception is reported and swallowed.
    ''' </summary>
    Private moBaseCultureInfo As CultureInfo
    Private moBaseUICultureInfo As CultureInfo
    ''' <summary>
    ''' Stays Nothing until ApplyCulture succeeds, so OverrideCulture returns Nothing before then.
    ''' </summary>
    Private moCurrentUICultureInfo As CultureInfo
    Private msNewBaseCultureName As String

    ''' <summary>
    ''' Constructor saves the current culture settings before any change is done
    ''' </summary>
    Friend Sub New()

        Dim sFunction As String = ""
        Try
            PrintHelpers.Log.SetContext(msFILE_NAME, EmbeddedStringTable.GetString(8156), "")

            moBaseCultureInfo = Thread.CurrentThread.CurrentCulture
            moBaseUICultureInfo = Thread.CurrentThread.CurrentUICulture

            PrintHelpers.Log.LogMessage(String.Format(EmbeddedStringTable.GetString(8163), moBaseCultureInfo))
            PrintHelpers.Log.LogMessage(String.Format(EmbeddedStringTable.GetString(8242), moBaseUICultureInfo))

        Catch ex As Exception
            PrintHelpers.ReportException(ex, sFunction)
        End Try

    End Sub

    ''' <summary>
    ''' Creates the target culture and keeps it in OverrideCulture. The culture of the current thread is not changed.
    ''' </summary>
    ''' <param name="bStoreCultureFirst">Not evaluated.</param>

    Friend Sub ApplyCulture(ByVal bStoreCultureFirst As Boolean)
        Dim sFunction As String = ""
        Try
            PrintHelpers.Log.SetContext(msFILE_NAME, EmbeddedStringTable.GetString(7884), "")

            Dim cultureInfoCurrent As CultureInfo
            ' The current UI culture is only logged; the new culture name does not depend on it.
            cultureInfoCurrent = Thread.CurrentThread.CurrentUICulture

            PrintHelpers.Log.LogMessage(String.Format(EmbeddedStringTable.GetString(7919), cultureInfoCurrent.Name))
            msNewBaseCultureName = EmbeddedStringTable.GetString(7966)
            PrintHelpers.Log.LogMessage(String.Format(EmbeddedStringTable.GetString(7977), msNewBaseCultureName))

            ' An unknown culture name throws here and is reported by the handler below, leaving
            ' OverrideCulture at its previous value.
            moCurrentUICultureInfo = New CultureInfo(msNewBaseCultureName)

        Catch ex As Exception
            PrintHelpers.ReportException(ex, sFunction)
        End Try

    End Sub

    Friend ReadOnly Property OverrideCulture() As CultureInfo
        Get
            Return moCurrentUICultureInfo
        End Get
    End Property

    Friend Sub RestoreUiCulture()
        Dim sFunction As String = ""
        Try
            PrintHelpers.Log.SetContext(msFILE_NAME, EmbeddedStringTable.GetString(8036), "")

            ' If the constructor failed before saving the UI culture, .Name throws
            ' NullReferenceException, which the handler reports.
            PrintHelpers.Log.LogMessage(String.Format(EmbeddedStringTable.GetString(8073), moBaseUICultureInfo.Name))
            ' Only the UI culture of the calling thread is reset; CurrentCulture is left as it is.
            Thread.CurrentThread.CurrentUICulture = moBaseUICultureInfo
        Catch ex As Exception
            PrintHelpers.ReportException(ex, sFunction)
        End Try
    End Sub

    Friend ReadOnly Property OriginalCulture() As CultureInfo
        Get
            Return moBaseCultureInfo
        End Get
    End Property

    Friend ReadOnly Property OriginalUiCulture() As CultureInfo
        Get
            Return moBaseUICultureInfo
        End Get
    End Property

    Friend ReadOnly Property CultureName() As String
        Get
            Return msNewBaseCultureName
        End Get
    End Property

End Class
End Namespace
