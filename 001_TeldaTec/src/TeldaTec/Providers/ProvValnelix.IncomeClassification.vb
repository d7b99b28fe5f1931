Imports Newtonsoft.Json.Linq
Imports TeldaTec.MyDataApi.SendInvoices
Imports Singletons

Namespace TeldaTec.Providers
	Partial Public Class ProvValnelix

#Region "######## &Special Formatting for INCOME CLASSIFICATION"
		''' <summary>
		''' Returns one property built from a leading entry derived from the code, then one entry
		''' per position in the invoice amounts.
		''' </summary>
		Private Function BuildValnelixProperty(ByVal code As String, ByVal invoiceData As invoice, ByVal valnelix As valnelixData) As JProperty

			Dim amounts As Dictionary(Of String, Double) = BuildInvoiceAmounts(code, valnelix, invoiceData)

			Dim entries As JArray = New JArray
			Marker022.Call(entries)

			' This entry is added before the loop and puts the code's hash where later entries put
			' an amount, so it always comes first.
			Dim values As Object() = ObjectArrayFactory.Create(EmbeddedResources.ReadInt32(211516))
			values(EmbeddedResources.ReadInt32(211520)) = SingletonHolder071.Invoke(StringTable.GetString(257933), ComputeHash(code))
			values(EmbeddedResources.ReadInt32(211524)) = SingletonHolder0823.Invoke(StringTable.GetString(257952), ObjectArrayHolder.Values)
			values(EmbeddedResources.ReadInt32(211528)) = SingletonHolder071.Invoke(StringTable.GetString(257985), StringTable.GetString(258008))
			values(EmbeddedResources.ReadInt32(211532)) = SingletonHolder0823.Invoke(StringTable.GetString(258039), ObjectArrayHolder.Values)
			Marker09.Call(entries, SingletonHolder1472.Invoke(values))

			Dim lastIndex As Integer = SingletonHolder0022.Call(amounts) - EmbeddedResources.ReadInt32(211536)
			' Strings and doubles are read from amounts at the same index, so both sequences must
			' enumerate in matching order or entries pair the wrong values. ElementAtOrDefault
			' yields Nothing or zero past the end instead of throwing.
			For index As Integer = EmbeddedResources.ReadInt32(211540) To lastIndex Step EmbeddedResources.ReadInt32(211592)
				'@@ Valnelix Specific Formating
				If SingletonHolder23.Compare(Enumerable.ElementAtOrDefault(Of String)(SingletonHolder0632.Call(amounts), index), StringTable.GetString(248377), EmbeddedResources.ReadInt32(211544) <> 0) = EmbeddedResources.ReadInt32(211548) Then
					Dim normalValues As Object() = ObjectArrayFactory.Create(EmbeddedResources.ReadInt32(211552))
					normalValues(EmbeddedResources.ReadInt32(211556)) = SingletonHolder071.Invoke(StringTable.GetString(257933), Enumerable.ElementAtOrDefault(Of Double)(Marker028.Call(amounts), index))
					normalValues(EmbeddedResources.ReadInt32(211560)) = SingletonHolder0823.Invoke(StringTable.GetString(257952), ObjectArrayHolder.Values)
					normalValues(EmbeddedResources.ReadInt32(211564)) = SingletonHolder071.Invoke(StringTable.GetString(257985), StringTable.GetString(249529))
					normalValues(EmbeddedResources.ReadInt32(211568)) = SingletonHolder0823.Invoke(StringTable.GetString(258039), ObjectArrayHolder.Values)
					Marker09.Call(entries, SingletonHolder1472.Invoke(normalValues))

				Else '@@ Valnelix Spectial formating
					' Unlike the other branch, which uses fixed text, this label is built around
					' the current string itself.
					Dim specialValues As Object() = ObjectArrayFactory.Create(EmbeddedResources.ReadInt32(211572))
					specialValues(EmbeddedResources.ReadInt32(211576)) = SingletonHolder071.Invoke(StringTable.GetString(257933), Enumerable.ElementAtOrDefault(Of Double)(Marker028.Call(amounts), index))
					specialValues(EmbeddedResources.ReadInt32(211580)) = SingletonHolder0823.Invoke(StringTable.GetString(257952), ObjectArrayHolder.Values)
					specialValues(EmbeddedResources.ReadInt32(211584)) = SingletonHolder071.Invoke(StringTable.GetString(257985), SingletonHolder1332.Invoke(StringTable.GetString(249566), Enumerable.ElementAtOrDefault(Of String)(SingletonHolder0632.Call(amounts), index), StringTable.GetString(249609)))
					specialValues(EmbeddedResources.ReadInt32(211588)) = SingletonHolder0823.Invoke(StringTable.GetString(258039), ObjectArrayHolder.Values)
					Marker09.Call(entries, SingletonHolder1472.Invoke(specialValues))

				End If
			Next

			Dim result As JProperty = SingletonHolder071.Invoke(StringTable.GetString(258056), SingletonHolder024.Invoke(entries))
			Return result
		End Function

		''' <summary>
		''' The entries hold a single item, taken from details.correlatedInvoice.
		''' </summary>
		Private Function BuildCorrelatedInvoicesProperty(ByVal invoiceData As invoice, ByVal details As extraDetails) As JProperty

			Dim entries As JArray = SingletonHolder1303.Invoke()

			Marker022.Call(entries)

			Marker09.Call(entries, _
				SingletonHolder066.Invoke(SingletonHolder071.Invoke(StringTable.GetString(258099), details.correlatedInvoice)))

			Dim result As JProperty = SingletonHolder071.Invoke(StringTable.GetString(258150), _
									SingletonHolder024.Invoke(entries))

			Return result
		End Function

#End Region

	End Class
End Namespace
