' Pairs a text with a JournalEntryType; without arguments, the text is a placeholder and the type
' is Information.
Imports Common.Common

Public Class Result
    Public Property Text As String

    Public Property [Type] As JournalEntryType

    Public Sub New()
        Text = "no text set until now"
        [Type] = JournalEntryType.Information
    End Sub

    Public Sub New(ByVal textValue As String, ByVal typeValue As JournalEntryType)
        Text = textValue
        [Type] = typeValue
    End Sub

End Class
