' Builds Newtonsoft JSON properties for an invoice's income classification. BuildValnelixProperty
' turns the per-key amounts from BuildInvoiceAmounts into an array of objects that all use the
' same four property names, starting with one entry whose value is ComputeHash of the code.
' BuildCorrelatedInvoicesProperty wraps the correlated invoice reference from the extra details in
' a one-object array. Property names, fixed texts, array sizes and indices all come from
' StringTable and EmbeddedResources lookups.
Imports Newtonsoft.Json.Linq
Imports TeldaTec.MyDataApi.SendInvoices
Imports Singletons

Namespace TeldaTec.Providers
	Partial Public Class ProvValnelix

#Region "######## &Special Formatting for INCOME CLASSIFICATION"
		''' <summary>
		''' Returns a property whose value is the entries array, so its contents depend on what
		''' BuildInvoiceAmounts yields for the same code, valnelix data and invoice.
		''' </summary>
		Private Function BuildValnelixProperty(ByVal code As String, ByVal invoiceData As invoice, ByVal valnelix As valnelixData) As JProperty

			Dim amounts As Dictionary(Of String, Double) = BuildInvoiceAmounts(code, valnelix, invoiceData)

			Dim entries As New JArray
			entries.Clear()

			' The hash entry is added before any amount entry, so it stays first in the array
			' whatever the amounts contain.
			Dim values As Object() = New Object(EmbeddedResources.ReadInt32(211516) - 1) {}
			values(EmbeddedResources.ReadInt32(211520)) = New JProperty(StringTable.GetString(257933), ComputeHash(code))
			values(EmbeddedResources.ReadInt32(211524)) = New JProperty(StringTable.GetString(257952), New Object() {})
			values(EmbeddedResources.ReadInt32(211528)) = New JProperty(StringTable.GetString(257985), StringTable.GetString(258008))
			values(EmbeddedResources.ReadInt32(211532)) = New JProperty(StringTable.GetString(258039), New Object() {})
			entries.Add(New JObject(values))

			Dim lastIndex As Integer = amounts.Count - EmbeddedResources.ReadInt32(211536)
			' Keys and values are fetched by the same index, which pairs them because a Dictionary
			' enumerates its Keys and Values in matching order.
			For index As Integer = EmbeddedResources.ReadInt32(211540) To lastIndex Step EmbeddedResources.ReadInt32(211592)
				'@@ Valnelix Specific Formating
				If String.Compare(Enumerable.ElementAtOrDefault(Of String)(amounts.Keys, index), StringTable.GetString(248377), EmbeddedResources.ReadInt32(211544) <> 0) = EmbeddedResources.ReadInt32(211548) Then
					' A key for which the string comparison returns the looked-up result gets a
					' fixed text in its third property.
					Dim normalValues As Object() = New Object(EmbeddedResources.ReadInt32(211552) - 1) {}
					normalValues(EmbeddedResources.ReadInt32(211556)) = New JProperty(StringTable.GetString(257933), Enumerable.ElementAtOrDefault(Of Double)(amounts.Values, index))
					normalValues(EmbeddedResources.ReadInt32(211560)) = New JProperty(StringTable.GetString(257952), New Object() {})
					normalValues(EmbeddedResources.ReadInt32(211564)) = New JProperty(StringTable.GetString(257985), StringTable.GetString(249529))
					normalValues(EmbeddedResources.ReadInt32(211568)) = New JProperty(StringTable.GetString(258039), New Object() {})
					entries.Add(New JObject(normalValues))

				Else '@@ Valnelix Spectial formating
					Dim specialValues As Object() = New Object(EmbeddedResources.ReadInt32(211572) - 1) {}
					specialValues(EmbeddedResources.ReadInt32(211576)) = New JProperty(StringTable.GetString(257933), Enumerable.ElementAtOrDefault(Of Double)(amounts.Values, index))
					specialValues(EmbeddedResources.ReadInt32(211580)) = New JProperty(StringTable.GetString(257952), New Object() {})
					' Any other key is placed between two looked-up strings in the third property,
					' so each such amount carries its own key in the output.
					specialValues(EmbeddedResources.ReadInt32(211584)) = New JProperty(StringTable.GetString(257985), StringTable.GetString(249566) & Enumerable.ElementAtOrDefault(Of String)(amounts.Keys, index) & StringTable.GetString(249609))
					specialValues(EmbeddedResources.ReadInt32(211588)) = New JProperty(StringTable.GetString(258039), New Object() {})
					entries.Add(New JObject(specialValues))

				End If
			Next

			' Every entry has the same shape and differs only in its first and third values.
			Dim result As New JProperty(StringTable.GetString(258056), entries)
			Return result
		End Function

		''' <summary>
		''' Always produces exactly one entry, and details must not be Nothing, since its
		''' correlatedInvoice field is read directly.
		''' </summary>
		Private Function BuildCorrelatedInvoicesProperty(ByVal invoiceData As invoice, ByVal details As extraDetails) As JProperty

			Dim entries As New JArray

			entries.Clear()

			entries.Add(New JObject(New JProperty(StringTable.GetString(258099), details.correlatedInvoice)))

			Dim result As New JProperty(StringTable.GetString(258150), _
									entries)

			Return result
		End Function

#End Region

	End Class
End Namespace
