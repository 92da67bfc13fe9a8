' Pairs a display label with a separate key string: ToString returns the label, while the Key
' property returns the key.
Namespace CodePrinting

Friend Class LabelPair
    Private keyText, labelText As String

    ''' <summary>
    ''' Takes the label first and the key second, the reverse of the order in the field declaration.
    ''' </summary>
    Sub New(label As String, keyValue As String)
        Me.labelText = label
        Me.keyText = keyValue
    End Sub
    Public Overrides Function ToString() As String
        Return labelText
    End Function
    Friend ReadOnly Property Key() As String
        Get
            Return keyText
        End Get
    End Property
End Class

End Namespace
