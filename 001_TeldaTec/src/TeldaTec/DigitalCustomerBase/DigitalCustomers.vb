' Removes text nodes from XML strings and re-serializes the result as indented or unindented text,
' strips nil markers from serialized output, and builds customer, update and correlation objects
' with default values. ToFormattedXml and ToXmlObject follow the same path: load the string with
' external resolution disabled, run ProcessNodeTree from the root element, then write the document
' back through an XML writer. NormalizeLines works on raw text, apart from the DOM. The three
' factory methods share no state, and each call returns a new object.
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft

Namespace TeldaTec.DigitalCustomerBase
Partial Public Class DigitalCustomers

    ''' <summary>
    ''' Indentation comes from the XmlTextWriter. Closing it in Finally flushes its buffered output
    ''' into the StringWriter before sw.ToString reads it.
    ''' </summary>
    Private Function ToFormattedXml(xmlString As String) As String
        Dim xmlDoc As XmlDocument = New XmlDocument()
        ' With no resolver, loading cannot fetch external DTDs or entities.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(xmlString)
        ProcessNodeTree(xmlDoc.DocumentElement)
        Dim sw = New StringWriter
        Dim writer As XmlTextWriter = New XmlTextWriter(sw)
        Try
            writer.Formatting = Formatting.Indented
            xmlDoc.WriteTo(writer)
        Finally
            If Not writer Is Nothing Then
                writer.Close()
            End If
        End Try
        Return sw.ToString()
    End Function

    ''' <summary>
    ''' Runs the same pipeline as ToFormattedXml but without indentation. The value returned is a
    ''' String, even though the declared type is Object.
    ''' </summary>
    Private Function ToXmlObject(xmlString As String) As Object
        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(xmlString)
        ProcessNodeTree(xmlDoc.DocumentElement)
        Dim sw = New StringBuilder
        Dim writer As XmlWriter = Xml.XmlWriter.Create(sw)
        Try
            xmlDoc.WriteTo(writer)
        Finally
            ' Close runs before sw.ToString, so buffered output has reached the StringBuilder.
            If Not writer Is Nothing Then
                writer.Close()
            End If
        End Try
        Return sw.ToString()
    End Function

    ''' <summary>
    ''' Detaches each node of type Text and recurses into the children of every other node. For
    ''' example, in &lt;a&gt;x&lt;b&gt;y&lt;/b&gt;&lt;/a&gt; the elements a and b remain, but x and
    ''' y are removed.
    ''' </summary>
    Private Sub ProcessNodeTree(node As XmlNode)
        Select Case node.NodeType
            ' Only XmlNodeType.Text matches here. Whitespace, CDATA and comment nodes go to the
            ' Else branch and stay.
            Case XmlNodeType.Text
                'NodeType="Text"
                node.ParentNode.RemoveChild(node)
            Case Else
                'nodeType="Element"
                For i As Integer = node.ChildNodes.Count - 1 To 0 Step -1
                    Dim n As XmlNode = node.ChildNodes(i)
                    ProcessNodeTree(n)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Splits on carriage returns and joins the pieces with no separator, so CR characters are
    ''' dropped while LF characters remain. Empty pieces are skipped. For example, "a" &amp; vbCrLf
    ''' &amp; " b" becomes "a" &amp; vbLf &amp; " b".
    ''' </summary>
    Private Function NormalizeLines(value As String) As String
        NormalizeLines = value
        Dim paramValue = value
        Dim words As String() = paramValue.Split(New Char() {Chr(13)})
        value = ""
        For Each word As String In words
            If word <> "" Then
                ' Only pieces that contain xsi:nil get the two removals. For example, <x
                ' xsi:nil="true" /> becomes <x />, and any <IsZero>true</IsZero> in the same piece
                ' is deleted.
                If word.Contains("xsi:nil") = True Then
                    word = Replace(word, " xsi:nil=""true""", "")
                    word = Replace(word, "<IsZero>true</IsZero>", "")
                End If
                value = value & word
            End If
        Next
        NormalizeLines = value
    End Function

    Public Function newCustomer() As Customer
        newCustomer = New Customer
        newCustomer.clientServiceType = 0
        ' Uses local time, not UTC.
        newCustomer.creationDateTime = System.DateTime.Now
        newCustomer.branch = 0
        newCustomer.recurringService = False
        newCustomer.continuousService = False
        newCustomer.fromAgreedPeriodDate = Nothing
        newCustomer.toAgreedPeriodDate = Nothing
        newCustomer.mixedService = False
        newCustomer.customerVatNumber = ""
        newCustomer.customerCountry = ""
        newCustomer.transmissionFailure = Nothing
        newCustomer.correlatedDclId = Nothing
        newCustomer.comments = ""
        Dim useCase As New ServiceType
        Dim useCaseRental As New RentalType
        Dim useCaseParkingCarWash As New ParkingCarWashType
        Dim useCaseGarage As New GarageType
        useCaseRental.vehicleRegistrationNumber = ""
        useCaseRental.foreignVehicleRegistrationNumber = ""
        useCaseRental.vehicleCategory = ""
        useCaseRental.vehicleFactory = ""
        useCaseRental.vehicleMovementPurpose = 0
        useCaseRental.vehicleMovementDescriptionOther = ""
        useCaseRental.isDiffVehPickupLocation = False
        useCaseRental.vehiclePickupLocation = ""
        useCaseParkingCarWash.vehicleRegistrationNumber = Nothing
        useCaseParkingCarWash.foreignVehicleRegistrationNumber = Nothing
        useCaseParkingCarWash.vehicleCategory = Nothing
        useCaseParkingCarWash.vehicleFactory = Nothing
        useCaseGarage.vehicleRegistrationNumber = Nothing
        useCaseGarage.foreignVehicleRegistrationNumber = Nothing
        useCaseGarage.vehicleCategory = Nothing
        useCaseGarage.vehicleFactory = Nothing
        ' The ServiceType passed to the customer has all three use-case members set to Nothing.
        useCase.rental = Nothing
        useCase.parkingCarWash = Nothing
        useCase.garage = Nothing
        newCustomer.useCase = useCase
        newCustomer.periodicity = Nothing
    End Function

    ''' <summary>
    ''' Free-text fields start as empty strings. Every other field is assigned Nothing, which gives
    ''' value-type fields their default.
    ''' </summary>
    Public Function newUpCustomer() As UpCustomer
        newUpCustomer = New UpCustomer
        newUpCustomer.dclId = Nothing
        newUpCustomer.clientServiceType = Nothing
        newUpCustomer.entryCompletion = Nothing
        newUpCustomer.nonIssueInvoice = Nothing
        newUpCustomer.amount = Nothing
        newUpCustomer.completionDateTime = Nothing
        newUpCustomer.isDiffVehReturnLocation = Nothing
        newUpCustomer.vehicleReturnLocation = ""
        newUpCustomer.providedServiceCategory = Nothing
        newUpCustomer.providedServiceCategoryOther = ""
        newUpCustomer.invoiceKind = Nothing
        newUpCustomer.offSiteProvidedService = Nothing
        newUpCustomer.exitDateTime = Nothing
        newUpCustomer.cooperatingVatNumber = ""
        newUpCustomer.otherBranch = Nothing
        newUpCustomer.reasonNonIssueType = Nothing
        newUpCustomer.comments = ""
        newUpCustomer.invoiceCounterVatNumber = ""
        newUpCustomer.invoiceCounterCountry = ""
    End Function

    ''' <summary>
    ''' The FIM block is attached with an empty number, while the invoice mark and customer ID start
    ''' as Nothing.
    ''' </summary>
    Public Function newCorrelation() As Correlation
        newCorrelation = New Correlation
        Dim FIM As New FIMData
        FIM.number = ""
        FIM.SequenceNumber = Nothing
        FIM.issueDate = Nothing
        newCorrelation.invoiceMark = Nothing
        newCorrelation.FIM = FIM
        newCorrelation.customerID = Nothing

    End Function

End Class
End Namespace
