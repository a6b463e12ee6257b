' Finds the partner's stored documents that match the contract message and adds them to Items as
' EdokaDokument objects. Render always returns True and does nothing without a partner number.
Imports Common.Common

Namespace LsvBe
Public Class ExistingDocuments
    Inherits DocumentsDetermination

    Public Sub New()
        MyBase.New
    End Sub

    Public Overrides Function Render() As Boolean
        Dim result As Boolean = True

        Dim partnerNummer As String = XmlHelper.GetItemValueByTagName(Contract, "partnerNummer")
        If Not String.IsNullOrEmpty(partnerNummer) Then
            Dim dokumentList As New DokumentList(Contract, CInt(partnerNummer))
            ' First search: the paginator number with spaces removed.
            dokumentList.AddSelektor("pagi_nr", "Paginatornummer", True)
            dokumentList.Fill()
            For Each id As String In dokumentList.DokumentIds
                Dim item As New EdokaDokument
                item.Id = id
                Items.Add(item)
            Next

            ' Only when that finds nothing are the other fields tried, once per ';'-separated
            ' lsvId value. Each LSV id is combined with the same IBAN, opening date and
            ' references, and AddSelektor leaves out tags absent from the message.
            If Items.Count = 0 Then
                Dim lsvIdsCount As Integer = (XmlHelper.GetItemValueByTagName(Contract, "lsvId")).Split(";").Length
                If lsvIdsCount = 0 Then
                    lsvIdsCount = 1
                End If

                For i = 0 To lsvIdsCount - 1
                    dokumentList = New DokumentList(Contract, CInt(partnerNummer))
                    dokumentList.AddSelektor("iban", "IBAN")
                    dokumentList.AddSelektor("lsvId", "LSV-ID", False, i)
                    dokumentList.AddSelektor("openDate", "BE_LSV-ID_gueltig_ab", False, -1, True)
                    dokumentList.AddSelektor("ref1", "Referenz1")
                    dokumentList.AddSelektor("ref2", "Referenz2")
                    dokumentList.Fill()
                    For Each id As String In dokumentList.DokumentIds
                        Dim item As New EdokaDokument
                        item.Id = id
                        Items.Add(item)
                    Next
                Next
            End If

        End If

        Return result
    End Function
End Class
End Namespace
