Imports System.Xml
Imports Singletons

Namespace TeldaTec.DigitalCustomerBase
Partial Public Class DigitalCustomers
    ''' <summary>
    ''' Builds a CustomerData from XML text stored in one column of the data source table, at row
    ''' rowIndex. GetCustomer is the public entry to it. The attribute only hides the member from
    ''' editor listings and does not change its access.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Private Function LoadCustomerData(rowIndex As Integer) As CustomerData
        Dim queryXDoc As XDocument
        Dim xReader As XmlReader
        Dim xDoc As XmlDocument
        Dim xnsMngr As XmlNamespaceManager
        Dim nl As XmlNodeList
        Dim retVal As CustomerData
        Try
            ' The column is chosen by a name read from StringTable, and the cell goes through
            ' CStr. Several inputs throw here and end in the Catch, which returns Nothing: an
            ' out-of-range rowIndex, an unknown column, a DBNull or other cell CStr cannot
            ' convert, and text that is empty or not well-formed XML.
            queryXDoc = XDocument.Parse(CStr(_dataSource.GetDataTable().Rows(rowIndex)(StringTable.GetString(10467))))
            ' XDocument is converted into an XmlDocument through a reader because the XPath calls
            ' below use XmlNode.SelectNodes and SelectSingleNode with a namespace manager.
            xReader = queryXDoc.CreateReader()
            xDoc = New XmlDocument()
            ' Load reads the whole reader, so xDoc holds its own copy of the parsed tree. From
            ' here on only xDoc and its nodes are queried; queryXDoc is not used again.
            xDoc.Load(xReader)
            ' The manager is built on xDoc's own NameTable, so the prefix it registers resolves
            ' against the same name strings the document uses.
            xnsMngr = New XmlNamespaceManager(xDoc.NameTable)
            ' Every XPath below uses this prefix through xnsMngr. A mismatched prefix makes
            ' SelectSingleNode return Nothing, and the field then silently takes its fallback
            ' value.
            xnsMngr.AddNamespace(StringTable.GetString(8611), StringTable.GetString(229961))
            ' Selects the repeating nodes relative to the root element. If nothing matches, nl is
            ' empty and the loop body never runs. The method then returns the CustomerData created
            ' on the next line, not Nothing.
            nl = xDoc.DocumentElement.SelectNodes(StringTable.GetString(234004), xnsMngr)
            ' This parameterless instance is the result only when no node matched. Each matching
            ' node replaces it with a fully populated CustomerData.
            retVal = New CustomerData
            ' The sub-objects are created fresh for each node, so no values carry over from an
            ' earlier node.
            For Each xnode As XmlNode In nl
                Dim rental As New RentalType
                Dim parkingWash As New ParkingCarWashType
                Dim garage As New GarageType
                ' Rental, parking/wash and garage fields are trimmed and default to "". A missing
                ' element therefore becomes an empty string, never Nothing.
                rental.vehicleRegistrationNumber = If(xnode.SelectSingleNode(StringTable.GetString(230163), xnsMngr)?.InnerText.Trim(), "")
                rental.foreignVehicleRegistrationNumber = If(xnode.SelectSingleNode(StringTable.GetString(230297), xnsMngr)?.InnerText.Trim(), "")
                rental.vehicleCategory = If(xnode.SelectSingleNode(StringTable.GetString(230445), xnsMngr)?.InnerText.Trim(), "")
                rental.vehicleFactory = If(xnode.SelectSingleNode(StringTable.GetString(230558), xnsMngr)?.InnerText.Trim(), "")
                ' This one is nullable: a missing or empty element leaves it Nothing.
                rental.vehicleMovementPurpose = ToNullableInteger(If(xnode.SelectSingleNode(StringTable.GetString(234039), xnsMngr)?.InnerText.Trim(), String.Empty))
                rental.vehicleMovementDescriptionOther = If(xnode.SelectSingleNode(StringTable.GetString(234166), xnsMngr)?.InnerText.Trim(), "")
                ' Unlike the neighbouring rental fields, this value is converted by
                ' ToNullableBoolean rather than stored as text. It gets the trimmed text, or ""
                ' when the element is absent. The CStr has no effect on a value that is already a
                ' String.
                rental.isDiffVehPickupLocation = ToNullableBoolean(CStr(If(xnode.SelectSingleNode(StringTable.GetString(234312), xnsMngr)?.InnerText.Trim(), "")))
                rental.vehiclePickupLocation = If(xnode.SelectSingleNode(StringTable.GetString(234442), xnsMngr)?.InnerText.Trim(), "")
                ' The parking/wash and garage groups repeat the rental group's first four fields.
                ' Each field in each group is read through its own XPath key, so the three
                ' vehicleRegistrationNumber values on one node can all differ.
                parkingWash.vehicleRegistrationNumber = If(xnode.SelectSingleNode(StringTable.GetString(230669), xnsMngr)?.InnerText.Trim(), "")
                parkingWash.foreignVehicleRegistrationNumber = If(xnode.SelectSingleNode(StringTable.GetString(230819), xnsMngr)?.InnerText.Trim(), "")
                parkingWash.vehicleCategory = If(xnode.SelectSingleNode(StringTable.GetString(230983), xnsMngr)?.InnerText.Trim(), "")
                parkingWash.vehicleFactory = If(xnode.SelectSingleNode(StringTable.GetString(231113), xnsMngr)?.InnerText.Trim(), "")
                garage.vehicleRegistrationNumber = If(xnode.SelectSingleNode(StringTable.GetString(231240), xnsMngr)?.InnerText.Trim(), "")
                garage.foreignVehicleRegistrationNumber = If(xnode.SelectSingleNode(StringTable.GetString(231374), xnsMngr)?.InnerText.Trim(), "")
                garage.vehicleCategory = If(xnode.SelectSingleNode(StringTable.GetString(231522), xnsMngr)?.InnerText.Trim(), "")
                garage.vehicleFactory = If(xnode.SelectSingleNode(StringTable.GetString(231635), xnsMngr)?.InnerText.Trim(), "")
                ' The three vehicle groups are bundled into one ServiceType and passed as a single
                ' constructor argument.
                Dim selfServiceRoadMachine As New ServiceType With
                    {.rental = rental,
                     .parkingCarWash = parkingWash,
                     .garage = garage
                     }
                ' These fields are not trimmed, so surrounding whitespace in the XML reaches the
                ' converters. A missing element is passed on as String.Empty.
                Dim selfServicesDeTax_AdditionalInfoId As Long? = ToNullableLong(If(xnode.SelectSingleNode(StringTable.GetString(231767), xnsMngr)?.InnerText, String.Empty))
                ' Example: element text " 12 " reaches ToNullableInteger with its spaces intact.
                ' The same text in a rental field would be stored as "12", because those fields
                ' are trimmed first.
                Dim selfService_Intermediation_ServiceTypeId As Integer? = ToNullableInteger(If(xnode.SelectSingleNode(StringTable.GetString(231999), xnsMngr)?.InnerText, String.Empty))
                Dim devicesState_ActivationDateTime As DateTime? = ToNullableDate(If(xnode.SelectSingleNode(StringTable.GetString(234567), xnsMngr)?.InnerText, String.Empty))
                Dim devicesState_DeviceStatus_DeviceStatusID As Integer? = ToNullableInteger(If(xnode.SelectSingleNode(StringTable.GetString(232078), xnsMngr)?.InnerText, String.Empty))
                Dim obuAssignment_RequestIndicator As Boolean? = ToNullableBoolean(If(xnode.SelectSingleNode(StringTable.GetString(232327), xnsMngr)?.InnerText, String.Empty))
                Dim obuAssignment_ActiveIndicator As Boolean? = ToNullableBoolean(If(xnode.SelectSingleNode(StringTable.GetString(232404), xnsMngr)?.InnerText, String.Empty))
                Dim obuAssignment_ObuState_StatusDate As DateTime? = ToNullableDate(If(xnode.SelectSingleNode(StringTable.GetString(232572), xnsMngr)?.InnerText, String.Empty))
                Dim obuAssignment_ObuState_RequestDate As DateTime? = ToNullableDate(If(xnode.SelectSingleNode(StringTable.GetString(232657), xnsMngr)?.InnerText, String.Empty))
                Dim obuAssignment_ObuState_Status_ObuStatusId As Boolean? = ToNullableBoolean(If(xnode.SelectSingleNode(StringTable.GetString(232738), xnsMngr)?.InnerText, String.Empty))
                ' String fields from here on keep the raw InnerText untrimmed and use String.Empty
                ' when the element is absent.
                Dim servicesId As String = If(xnode.SelectSingleNode(StringTable.GetString(231822), xnsMngr)?.InnerText, String.Empty)
                ' Kept as raw text. The StatusId and ServicesId on the next two lines come from
                ' separate XPath keys and are converted on their own, not derived from this
                ' string.
                Dim selfServicesDebit_Intermediation_ExtraServiceStatus As String = If(xnode.SelectSingleNode(StringTable.GetString(231901), xnsMngr)?.InnerText, String.Empty)
                Dim selfServicesDebit_Intermediation_ExtraServiceStatus_StatusId As Integer? = ToNullableInteger(If(xnode.SelectSingleNode(StringTable.GetString(234644), xnsMngr)?.InnerText, String.Empty))
                Dim selfServicesDebit_Intermediation_ExtraServiceStatus_ServicesId As Long? = ToNullableLong(If(xnode.SelectSingleNode(StringTable.GetString(234727), xnsMngr)?.InnerText, String.Empty))
                Dim selfServicesDebit_Intermediation_CustomerServiceId As String = If(xnode.SelectSingleNode(StringTable.GetString(234802), xnsMngr)?.InnerText, String.Empty)
                Dim selfServicesDebit_Intermediation_ServiceType As Integer? = ToNullableInteger(If(xnode.SelectSingleNode(StringTable.GetString(234863), xnsMngr)?.InnerText, String.Empty))
                Dim debtsCharges_Intermediation_IsFinalIndicator As Boolean? = ToNullableBoolean(If(xnode.SelectSingleNode(StringTable.GetString(232483), xnsMngr)?.InnerText, String.Empty))
                Dim debtsCharges_Intermediation_DeviceId As String = If(xnode.SelectSingleNode(StringTable.GetString(234930), xnsMngr)?.InnerText, String.Empty)
                Dim debtsCharges_Intermediation_DeviceId_ServicesId As Long? = ToNullableLong(If(xnode.SelectSingleNode(StringTable.GetString(232160), xnsMngr)?.InnerText, String.Empty))
                Dim debtsCharges_Intermediation_IsPayedIndicator As Boolean? = ToNullableBoolean(If(xnode.SelectSingleNode(StringTable.GetString(232252), xnsMngr)?.InnerText, String.Empty))
                Dim debtsCharges_Intermediation_IsPayableIndicator As Boolean? = ToNullableBoolean(If(xnode.SelectSingleNode(StringTable.GetString(235007), xnsMngr)?.InnerText, String.Empty))
                ' This is the only field without an empty-string fallback. The dot in the XML text
                ' is replaced before conversion. The start position, replacement count and
                ' comparison mode are read from embedded resources, so changing those values
                ' changes which dots are replaced and what text reaches ToNullableDouble.
                Dim debtsCharges_Intermediation_Amount As Double? = ToNullableDouble(Replace(xnode.SelectSingleNode(StringTable.GetString(235082), xnsMngr)?.InnerText, ".", StringTable.GetString(7727), EmbeddedResources.ReadInt32(202496), EmbeddedResources.ReadInt32(202500), CType(EmbeddedResources.ReadInt32(202504), CompareMethod)))
                Dim debtsCharges_Intermediation_InsertDate As DateTime? = ToNullableDate(If(xnode.SelectSingleNode(StringTable.GetString(235139), xnsMngr)?.InnerText, String.Empty))
                Dim debtsCharges_Intermediation_PayedAtToll_Value As Boolean? = ToNullableBoolean(If(xnode.SelectSingleNode(StringTable.GetString(235220), xnsMngr)?.InnerText, String.Empty))
                Dim debtsCharges_Intermediation_DebtType_Value As String = If(xnode.SelectSingleNode(StringTable.GetString(235311), xnsMngr)?.InnerText, String.Empty)
                Dim debtsCharges_Intermediation_dCustomerID As Integer? = ToNullableInteger(If(xnode.SelectSingleNode(StringTable.GetString(235398), xnsMngr)?.InnerText, String.Empty))
                Dim servicesTypes_ServicesType_Group As String = If(xnode.SelectSingleNode(StringTable.GetString(235489), xnsMngr)?.InnerText, String.Empty)
                Dim servicesTypes_ServicesType_Group_GroupId As Integer? = ToNullableInteger(If(xnode.SelectSingleNode(StringTable.GetString(235590), xnsMngr)?.InnerText, String.Empty))
                Dim servicesTypes_ServiceTypeStatus_ServiceId As Integer? = ToNullableInteger(If(xnode.SelectSingleNode(StringTable.GetString(235657), xnsMngr)?.InnerText, String.Empty))
                Dim debtsCharges_Intermediation_ChargeDate As DateTime? = ToNullableDate(If(xnode.SelectSingleNode(StringTable.GetString(235746), xnsMngr)?.InnerText, String.Empty))
                Dim debtsCharges_Intermediation_ChargeStatus_Value As String = If(xnode.SelectSingleNode(StringTable.GetString(235815), xnsMngr)?.InnerText, String.Empty)
                Dim debtsCharges_Intermediation_ChargeStatus_ChargeStatusId As Integer? = ToNullableInteger(If(xnode.SelectSingleNode(StringTable.GetString(235900), xnsMngr)?.InnerText, String.Empty))
                Dim debtsCharges_Intermediation_ChargeStatus_dCustomerID As Integer? = ToNullableInteger(If(xnode.SelectSingleNode(StringTable.GetString(235967), xnsMngr)?.InnerText, String.Empty))
                Dim debtsCharges_DebtType_Description As String = If(xnode.SelectSingleNode(StringTable.GetString(236048), xnsMngr)?.InnerText, String.Empty)
                Dim servicesTypes_ServiceTypeStatus_Status_Description As String = If(xnode.SelectSingleNode(StringTable.GetString(236109), xnsMngr)?.InnerText, String.Empty)
                Dim servicesTypes_ServicesType_Description As String = If(xnode.SelectSingleNode(StringTable.GetString(236192), xnsMngr)?.InnerText, String.Empty)
                ' The arguments are positional, and many neighbours share a type (Integer?,
                ' Boolean?, String, DateTime?). A swapped pair still compiles and silently lands
                ' values in the wrong fields, so keep this order in step with the constructor's
                ' parameter list.
                Dim custdata As New CustomerData(selfServicesDeTax_AdditionalInfoId,
                             selfService_Intermediation_ServiceTypeId,
                             devicesState_ActivationDateTime,
                             devicesState_DeviceStatus_DeviceStatusID,
                             obuAssignment_RequestIndicator,
                             obuAssignment_ActiveIndicator,
                             obuAssignment_ObuState_StatusDate,
                             obuAssignment_ObuState_RequestDate,
                             obuAssignment_ObuState_Status_ObuStatusId,
                             servicesId,
                             selfServicesDebit_Intermediation_ExtraServiceStatus,
                             selfServicesDebit_Intermediation_ExtraServiceStatus_StatusId,
                             selfServicesDebit_Intermediation_ExtraServiceStatus_ServicesId,
                             selfServicesDebit_Intermediation_CustomerServiceId,
                             selfServiceRoadMachine,
                             selfServicesDebit_Intermediation_ServiceType,
                             debtsCharges_Intermediation_IsFinalIndicator,
                             debtsCharges_Intermediation_DeviceId,
                             debtsCharges_Intermediation_DeviceId_ServicesId,
                             debtsCharges_Intermediation_IsPayedIndicator,
                             debtsCharges_Intermediation_IsPayableIndicator,
                             debtsCharges_Intermediation_Amount,
                             debtsCharges_Intermediation_InsertDate,
                             debtsCharges_Intermediation_PayedAtToll_Value,
                             debtsCharges_Intermediation_DebtType_Value,
                             debtsCharges_Intermediation_dCustomerID,
                             servicesTypes_ServicesType_Group,
                             servicesTypes_ServicesType_Group_GroupId,
                             servicesTypes_ServiceTypeStatus_ServiceId,
                             debtsCharges_Intermediation_ChargeDate,
                             debtsCharges_Intermediation_ChargeStatus_Value,
                             debtsCharges_Intermediation_ChargeStatus_ChargeStatusId,
                             debtsCharges_Intermediation_ChargeStatus_dCustomerID,
                             debtsCharges_DebtType_Description,
                             servicesTypes_ServiceTypeStatus_Status_Description,
                             servicesTypes_ServicesType_Description
                             )
                ' This overwrites any earlier node's result rather than collecting them.
                retVal = custdata
            Next
            ' With several matching nodes this is the last node's CustomerData. With none it is
            ' the parameterless instance from before the loop. A Nothing result only ever comes
            ' from the Catch.
            Return retVal
        Catch ex As Exception
            ' Every failure ends here: a bad row index, unparsable XML or a conversion error.
            ' Callers cannot tell these apart and must handle Nothing.
            Return Nothing
        End Try
    End Function
End Class
End Namespace
