' Splits a gross amount into net and VAT parts so that they add back to the gross after rounding.
' The thread culture is set first, then path, flag, category, session-field and expiry checks run
' in order. Each failed check returns a one-entry status dictionary, under one of two keys.
' Otherwise the net comes from GetNetFromGross and is re-grossed with AddVat. Any difference is
' moved into either the VAT or the net before three rounded values are returned.
Imports System.Globalization
Imports System.Threading
Imports System.Web
Imports System.Web.HttpUtility
Imports TeldaTec.ServerApp
Imports Singletons

Namespace TeldaTec.MyDataUtilities
    Partial Public Class myDATATools

        Public Function calcNetVatRound(grossValue As Double, vatPercent As Double) As Dictionary(Of String, Object)
            ' The culture stays on the thread after the call and governs the CDate and Format
            ' calls below.
            Thread.CurrentThread.CurrentCulture = New CultureInfo(StringTable.GetString(7948))
            Dim returnObj As New Dictionary(Of String, Object)
            returnObj.Clear()
            Dim query As DataQueryService = _session.CreateEntry()
            Dim pathValue As Object = _session.GetPathValue()
            ' Callers must look for the status keys before reading results, since these guards
            ' return without any amounts.
            If pathValue = StringTable.GetString(941) Then
                returnObj.Add(StringTable.GetString(142662), StringTable.GetString(944))
                Return returnObj
            ElseIf DataQueryService.ProcessedFlag Then
                returnObj.Add(StringTable.GetString(142662), StringTable.GetString(142580))
                Return returnObj
            ElseIf DataQueryService.CategoryCode.Contains(StringTable.GetString(983)) Then
                returnObj.Add(StringTable.GetString(142662), DataQueryService.CategoryCode)
                Return returnObj
            Else
                query.CheckIfIdentificationIsSet()
                Dim expiryDate, currentDate As DateTime
                Dim prelValue, vatAmnt, recalcGross As Double
                Dim result As Dictionary(Of String, Object)

                ' The CDate that follows throws if the header value is still empty or not a date
                ' in the current culture.
                If _session.GetHeaderValue() = "" Then
                    _session.SetTarget(CStr(Now.AddDays(EmbeddedResources.ReadDouble(25904))))
                End If
                expiryDate = CDate(_session.GetHeaderValue())
                currentDate = CDate(Format(Now, StringTable.GetString(8279)))

                ' Or does not short-circuit, so all three getters run every time.
                If (_session.GetCaption() = "" Or _session.GetTitle() = "") Or _session.GetHeaderValue() = "" Then
                    returnObj.Add(StringTable.GetString(34383), StringTable.GetString(142611))
                    Return returnObj
                ElseIf Not (Replace(Format(expiryDate, StringTable.GetString(36429)), StringTable.GetString(36450), "") > Replace(Format(Now, StringTable.GetString(36429)), StringTable.GetString(36450), "")) Then
                    returnObj.Add(StringTable.GetString(34383), StringTable.GetString(142580))
                    Return returnObj
                Else
                    ' Both inputs are rounded before the conversion, and the net is rounded again
                    ' afterwards.
                    prelValue = Math.Round(GetNetFromGross(Math.Round(grossValue, EmbeddedResources.ReadInt32(25968)), Math.Round(vatPercent, EmbeddedResources.ReadInt32(25972))), EmbeddedResources.ReadInt32(25976))
                    vatAmnt = EmbeddedResources.ReadDouble(25980)
                    ' The gross is rebuilt from the rounded net to detect rounding drift.
                    recalcGross = Math.Round(AddVat(prelValue, vatPercent), EmbeddedResources.ReadInt32(25988))

                    If Not (recalcGross = grossValue) Then
                        vatAmnt = Math.Round(GetVatAmount(prelValue, vatPercent), EmbeddedResources.ReadInt32(25996))
                        Dim difference As Double = Math.Round(recalcGross - grossValue, EmbeddedResources.ReadInt32(26000))
                        ' A positive difference means the rebuilt gross is too high. For example,
                        ' a difference of 0.01 that is not below the threshold lowers the net by
                        ' 0.01.
                        If difference < EmbeddedResources.ReadDouble(26004) Then
                            vatAmnt += difference * EmbeddedResources.ReadDouble(26012)
                        Else
                            prelValue -= difference
                        End If
                    Else
                        ' On an exact match the VAT stays unrounded until output.
                        vatAmnt = GetVatAmount(prelValue, vatPercent)
                    End If

                    result = New Dictionary(Of String, Object)
                    result.Add(StringTable.GetString(66653), Math.Round(prelValue, EmbeddedResources.ReadInt32(26020)))
                    result.Add(StringTable.GetString(158055), Math.Round(vatAmnt, EmbeddedResources.ReadInt32(26024)))
                    ' The total rounds the unrounded sum, so it can differ from adding the two
                    ' rounded entries.
                    result.Add(StringTable.GetString(158072), Math.Round(prelValue + vatAmnt, EmbeddedResources.ReadInt32(26028)))
                    Return result
                End If
            End If
        End Function
    End Class

End Namespace
