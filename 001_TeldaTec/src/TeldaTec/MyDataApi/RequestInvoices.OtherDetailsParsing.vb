' Turns fragments of invoice XML into this class's detail objects: correlated third-party
' entities, transport vehicle entries, and one load address plus one delivery address. Each
' function takes raw XML text and parses it with XDocument. It then reloads the result into an
' XmlDocument through a reader, so XPath queries with a namespace manager can run against it. Node
' paths come from TAG_ constants, and child paths are evaluated relative to each matched node. A
' missing child element becomes an empty string rather than Nothing. The three functions share no
' class fields, and any one can be called on its own.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization

Namespace TeldaTec.MyDataApi
    Partial Public Class RequestInvoices
        ''' <summary>
        ''' Builds one otherCorrelatedEntities per node matched by TAG_109, in document order. Each
        ''' entity carries a type and an entityData filled from that node's children. A string with
        ''' no matching nodes yields an empty list, not Nothing.
        ''' </summary>
        Private Function ParseOtherCorrelatedEntities(ByVal xmlString As String) As List(Of otherCorrelatedEntities)
            Dim sxOtherCorrelatedEntities As New List(Of otherCorrelatedEntities)
            Dim otherCorrelatedEntitiesList As New List(Of otherCorrelatedEntities)
            otherCorrelatedEntitiesList.Clear()

            Dim xDocOtherCorrelatedEntities As New XDocument
            ' Malformed XML makes XDocument.Parse throw an XmlException. Nothing here catches it,
            ' so the exception reaches the caller and no partial list is returned.
            xDocOtherCorrelatedEntities = XDocument.Parse(xmlString)
            Dim xmlReaderOtherCorrelatedEntities As XmlReader = xDocOtherCorrelatedEntities.CreateReader

            Dim xmlDocOtherCorrelatedEntities As New XmlDocument
            xmlDocOtherCorrelatedEntities.Load(xmlReaderOtherCorrelatedEntities)
            ' The prefixes must be registered on a manager built from this document's NameTable.
            ' XPath 1.0 cannot match elements in a default namespace without a prefix, so "def"
            ' stands in for the invoice namespace in the TAG_ paths. The other two prefixes use
            ' the names held in TAG_232 and TAG_233.
            Dim nameSpaceManagerOtherCorrelatedEntities As New XmlNamespaceManager(xmlDocOtherCorrelatedEntities.NameTable)
            nameSpaceManagerOtherCorrelatedEntities.AddNamespace("def", "http://www.aade.gr/myDATA/invoice/v1.0")
            nameSpaceManagerOtherCorrelatedEntities.AddNamespace(TAG_232, "https://www.aade.gr/myDATA/incomeClassificaton/v1.0")
            nameSpaceManagerOtherCorrelatedEntities.AddNamespace(TAG_233, "https://www.aade.gr/myDATA/expensesClassificaton/v1.0")
            ' Searching from DocumentElement means the TAG_109 path is resolved from the root
            ' element. If nothing matches, the loop below is skipped and the empty list is
            ' returned.
            Dim xNodesOtherCorrelatedEntitiesDetail As XmlNodeList = xmlDocOtherCorrelatedEntities.DocumentElement.SelectNodes(TAG_109, nameSpaceManagerOtherCorrelatedEntities)
            Dim xNodeOtherCorrelatedEntitiesDetailsArrListOtherCorrEntDetList As New ArrayList()
            xNodeOtherCorrelatedEntitiesDetailsArrListOtherCorrEntDetList.Clear()

            For Each xNodeOtherCorrelatedEntitiesDetailInstance As XmlNode In xNodesOtherCorrelatedEntitiesDetail
                ' A fresh entity and a fresh entityData are created on every pass, so list entries
                ' never share the same data object.
                Dim currentOtherCorrelatedEntity As New otherCorrelatedEntities
                Dim entityData As New entityData

                Dim xNodeType As XmlNode = xNodeOtherCorrelatedEntitiesDetailInstance.SelectSingleNode(TAG_91, nameSpaceManagerOtherCorrelatedEntities)
                ' A missing type element passes an empty string to the converter, so the type
                ' value always comes from convertStringToinvoiceRequestedDocType.
                currentOtherCorrelatedEntity.type = convertStringToinvoiceRequestedDocType(If(xNodeType?.InnerText.ToString(), ""))

                Dim xNodeVatNumber As XmlNode = xNodeOtherCorrelatedEntitiesDetailInstance.SelectSingleNode(TAG_61, nameSpaceManagerOtherCorrelatedEntities)
                ' The null-conditional chain yields Nothing when SelectSingleNode finds no node,
                ' and If then substitutes "". A missing element and an empty element therefore
                ' both end up as "".
                entityData.vatNumber = If(xNodeVatNumber?.InnerText.ToString(), "")

                Dim xNodeVatNumberCheck As XmlNode = xNodeOtherCorrelatedEntitiesDetailInstance.SelectSingleNode(TAG_61, nameSpaceManagerOtherCorrelatedEntities)
                entityData.vatNumber = If(xNodeVatNumberCheck?.InnerText.ToString(), "")

                Dim xNodeCountry As XmlNode = xNodeOtherCorrelatedEntitiesDetailInstance.SelectSingleNode(TAG_79, nameSpaceManagerOtherCorrelatedEntities)
                entityData.country = If(xNodeCountry?.InnerText.ToString(), "")

                Dim xNodeBranch As XmlNode = xNodeOtherCorrelatedEntitiesDetailInstance.SelectSingleNode(TAG_62, nameSpaceManagerOtherCorrelatedEntities)
                ' TryParse writes its result back into branch even when parsing fails. Text "3"
                ' gives 3, while a missing node or text "x" gives 0. No exception is raised either
                ' way.
                Integer.TryParse(xNodeBranch?.InnerText.ToString(), entityData.branch)

                Dim xNodeName As XmlNode = xNodeOtherCorrelatedEntitiesDetailInstance.SelectSingleNode(TAG_100, nameSpaceManagerOtherCorrelatedEntities)
                entityData.name = If(xNodeName?.InnerText.ToString(), "")

                Dim xNodeStreet As XmlNode = xNodeOtherCorrelatedEntitiesDetailInstance.SelectSingleNode(TAG_101, nameSpaceManagerOtherCorrelatedEntities)
                entityData.street = If(xNodeStreet?.InnerText.ToString(), "")

                Dim xNodeStreetNo As XmlNode = xNodeOtherCorrelatedEntitiesDetailInstance.SelectSingleNode(TAG_102, nameSpaceManagerOtherCorrelatedEntities)
                entityData.streetNo = If(xNodeStreetNo?.InnerText.ToString(), "")

                Dim xNodePostalCode As XmlNode = xNodeOtherCorrelatedEntitiesDetailInstance.SelectSingleNode(TAG_103, nameSpaceManagerOtherCorrelatedEntities)
                entityData.postalCode = If(xNodePostalCode?.InnerText.ToString(), "")

                Dim xNodeCity As XmlNode = xNodeOtherCorrelatedEntitiesDetailInstance.SelectSingleNode(TAG_104, nameSpaceManagerOtherCorrelatedEntities)
                entityData.city = If(xNodeCity?.InnerText.ToString(), "")

                Dim xNodeOtherEntitiesDocumentNo As XmlNode = xNodeOtherCorrelatedEntitiesDetailInstance.SelectSingleNode(TAG_106, nameSpaceManagerOtherCorrelatedEntities)
                entityData.documentNo = If(xNodeOtherEntitiesDocumentNo?.InnerText.ToString(), "")

                Dim xNodeSupplyAccountNo As XmlNode = xNodeOtherCorrelatedEntitiesDetailInstance.SelectSingleNode(TAG_107, nameSpaceManagerOtherCorrelatedEntities)
                entityData.supplyAccountNo = If(xNodeSupplyAccountNo?.InnerText.ToString(), "")

                Dim xNodePaymentCard As XmlNode = xNodeOtherCorrelatedEntitiesDetailInstance.SelectSingleNode(TAG_108, nameSpaceManagerOtherCorrelatedEntities)
                ' countryDocumentId is filled from the node at TAG_108, using the same
                ' empty-string fallback as the other text fields.
                entityData.countryDocumentId = If(xNodePaymentCard?.InnerText.ToString(), "")

                ' entityData is attached only after all its fields are set, and the entity is
                ' added to the list right after.
                currentOtherCorrelatedEntity.entityData = entityData

                otherCorrelatedEntitiesList.Add(currentOtherCorrelatedEntity)
            Next
            sxOtherCorrelatedEntities = otherCorrelatedEntitiesList
            Return sxOtherCorrelatedEntities
        End Function

        ''' <summary>
        ''' Returns one otherTransportDetails per node matched by TAG_110, in document order. Only
        ''' vehicleNumber is read from each node; every other member keeps whatever the type's
        ''' constructor gives it. Parsing and namespace setup mirror the correlated-entities
        ''' function, including the exception on malformed XML.
        ''' </summary>
        Private Function ParseOtherTransportDetails(ByVal xmlString As String) As List(Of otherTransportDetails)
            Dim sxOtherTransportDetails As New List(Of otherTransportDetails)
            Dim otherTransportDetailsList As New List(Of otherTransportDetails)
            otherTransportDetailsList.Clear()

            Dim xDocOtherTransportDetails As New XDocument
            xDocOtherTransportDetails = XDocument.Parse(xmlString)
            Dim xmlReaderOtherTransportDetails As XmlReader = xDocOtherTransportDetails.CreateReader

            Dim xmlDocOtherTransportDetails As New XmlDocument
            xmlDocOtherTransportDetails.Load(xmlReaderOtherTransportDetails)
            Dim nameSpaceManagerOtherTransportDetails As New XmlNamespaceManager(xmlDocOtherTransportDetails.NameTable)
            nameSpaceManagerOtherTransportDetails.AddNamespace("def", "http://www.aade.gr/myDATA/invoice/v1.0")
            nameSpaceManagerOtherTransportDetails.AddNamespace(TAG_232, "https://www.aade.gr/myDATA/incomeClassificaton/v1.0")
            nameSpaceManagerOtherTransportDetails.AddNamespace(TAG_233, "https://www.aade.gr/myDATA/expensesClassificaton/v1.0")
            ' No match here yields an empty list, not Nothing.
            Dim xNodesOtherTransportDetailsDetail As XmlNodeList = xmlDocOtherTransportDetails.DocumentElement.SelectNodes(TAG_110, nameSpaceManagerOtherTransportDetails)
            Dim xNodeOtherTransportDetailsDetailsArrListOtherTraDetList As New ArrayList()
            xNodeOtherTransportDetailsDetailsArrListOtherTraDetList.Clear()

            For Each xNodeOtherTransportDetailsDetailInstance As XmlNode In xNodesOtherTransportDetailsDetail
                Dim currentOtherTransportDetails As New otherTransportDetails

                ' TAG_95 is resolved relative to the current transport node. For example, if that
                ' node has no such child, vehicleNumber becomes "".
                Dim xNodeVehicleNumber As XmlNode = xNodeOtherTransportDetailsDetailInstance.SelectSingleNode(TAG_95, nameSpaceManagerOtherTransportDetails)
                currentOtherTransportDetails.vehicleNumber = If(xNodeVehicleNumber?.InnerText.ToString(), "")

                otherTransportDetailsList.Add(currentOtherTransportDetails)
            Next
            sxOtherTransportDetails = otherTransportDetailsList
            Return sxOtherTransportDetails
        End Function

        ''' <summary>
        ''' Fills a single deliveryNoteAddresses object, unlike the two list-returning functions
        ''' above. Its load address (loaAdd) and delivery address (delAdd) are written from nodes
        ''' matched by TAG_111.
        ''' </summary>
        Private Function ParseDeliveryNoteAddresses(ByVal xmlString As String) As deliveryNoteAddresses
            Dim sxDeliveryNoteAddresses As New deliveryNoteAddresses

            ' The loop writes into loaAdd and delAdd without creating them. It therefore depends
            ' on CreateDeliveryNoteAddresses returning an object whose two address members already
            ' exist.
            Dim deliveryNoteAddressesList As deliveryNoteAddresses = CreateDeliveryNoteAddresses()

            Dim xDocDeliveryNoteAddressesDetail As New XDocument
            xDocDeliveryNoteAddressesDetail = XDocument.Parse(xmlString)
            Dim xmlReaderDeliveryNoteAddressesDetail As XmlReader = xDocDeliveryNoteAddressesDetail.CreateReader

            Dim xmlDocDeliveryNoteAddressesDetail As New XmlDocument
            xmlDocDeliveryNoteAddressesDetail.Load(xmlReaderDeliveryNoteAddressesDetail)
            Dim nameSpaceManagerDeliveryNoteAddressesDetail As New XmlNamespaceManager(xmlDocDeliveryNoteAddressesDetail.NameTable)

            nameSpaceManagerDeliveryNoteAddressesDetail.AddNamespace("def", "http://www.aade.gr/myDATA/invoice/v1.0")
            nameSpaceManagerDeliveryNoteAddressesDetail.AddNamespace(TAG_232, "https://www.aade.gr/myDATA/incomeClassificaton/v1.0")
            nameSpaceManagerDeliveryNoteAddressesDetail.AddNamespace(TAG_233, "https://www.aade.gr/myDATA/expensesClassificaton/v1.0")
            Dim xNodesInvoiceAddresses As XmlNodeList = xmlDocDeliveryNoteAddressesDetail.DocumentElement.SelectNodes(TAG_111, nameSpaceManagerDeliveryNoteAddressesDetail)


            ' Every matched node overwrites the same eight fields, so the last node wins. With two
            ' matches whose load street texts are "A" and then "B", loaAdd.street ends as "B".
            ' With no matches, the object from CreateDeliveryNoteAddresses is returned as it was
            ' built.
            For Each xNodesInvoiceAddressesDetailsInstance As XmlNode In xNodesInvoiceAddresses

                ' TAG_112 to TAG_115 supply the load street, number, postal code and city. Any of
                ' these missing in a later node resets that field to "", replacing a value set by
                ' an earlier node.
                Dim xNodeLoadStreet As XmlNode = xNodesInvoiceAddressesDetailsInstance.SelectSingleNode(TAG_112, nameSpaceManagerDeliveryNoteAddressesDetail)
                deliveryNoteAddressesList.loaAdd.street = If(xNodeLoadStreet?.InnerText.ToString(), "")

                Dim xNodeLoadStreetNo As XmlNode = xNodesInvoiceAddressesDetailsInstance.SelectSingleNode(TAG_113, nameSpaceManagerDeliveryNoteAddressesDetail)
                deliveryNoteAddressesList.loaAdd.streetNo = If(xNodeLoadStreetNo?.InnerText.ToString(), "")

                Dim xNodeLoadPostalCode As XmlNode = xNodesInvoiceAddressesDetailsInstance.SelectSingleNode(TAG_114, nameSpaceManagerDeliveryNoteAddressesDetail)
                deliveryNoteAddressesList.loaAdd.postalCode = If(xNodeLoadPostalCode?.InnerText.ToString(), "")

                Dim xNodeLoadCity As XmlNode = xNodesInvoiceAddressesDetailsInstance.SelectSingleNode(TAG_115, nameSpaceManagerDeliveryNoteAddressesDetail)
                deliveryNoteAddressesList.loaAdd.city = If(xNodeLoadCity?.InnerText.ToString(), "")

                ' TAG_116 to TAG_119 fill the delivery address the same way, with the same reset
                ' to "" when an element is missing.
                Dim xNodeDeliveryStreet As XmlNode = xNodesInvoiceAddressesDetailsInstance.SelectSingleNode(TAG_116, nameSpaceManagerDeliveryNoteAddressesDetail)
                deliveryNoteAddressesList.delAdd.street = If(xNodeDeliveryStreet?.InnerText.ToString(), "")

                Dim xNodeDeliveryStreetNo As XmlNode = xNodesInvoiceAddressesDetailsInstance.SelectSingleNode(TAG_117, nameSpaceManagerDeliveryNoteAddressesDetail)
                deliveryNoteAddressesList.delAdd.streetNo = If(xNodeDeliveryStreetNo?.InnerText.ToString(), "")

                Dim xNodeDeliveryPostalCode As XmlNode = xNodesInvoiceAddressesDetailsInstance.SelectSingleNode(TAG_118, nameSpaceManagerDeliveryNoteAddressesDetail)
                deliveryNoteAddressesList.delAdd.postalCode = If(xNodeDeliveryPostalCode?.InnerText.ToString(), "")

                Dim xNodeDeliveryCity As XmlNode = xNodesInvoiceAddressesDetailsInstance.SelectSingleNode(TAG_119, nameSpaceManagerDeliveryNoteAddressesDetail)
                deliveryNoteAddressesList.delAdd.city = If(xNodeDeliveryCity?.InnerText.ToString(), "")

            Next
            ' The returned value is the object built by CreateDeliveryNoteAddresses. The empty
            ' instance created at the top of the function is discarded.
            sxDeliveryNoteAddresses = deliveryNoteAddressesList
            Return sxDeliveryNoteAddresses
        End Function

    End Class
End Namespace
