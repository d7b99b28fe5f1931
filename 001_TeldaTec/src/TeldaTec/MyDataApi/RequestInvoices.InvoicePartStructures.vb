' Declares the value-type records nested in RequestInvoices that hold an invoice's parts: per-line
' amounts and classifications, totals, correlated entities, transport details, payment methods and
' issuer data. Each is a plain Structure whose Dim fields are public by default, so callers fill
' them directly. As value types they are copied on assignment, so changing a copy leaves the
' original unchanged. invoiceTotals is Protected, so only RequestInvoices and types derived from
' it can use it.
Namespace TeldaTec.MyDataApi
Partial Public Class RequestInvoices
    ''' <summary>
    ''' Unset fields keep their defaults: zero for numbers, False for discountOption and Nothing for
    ''' the strings.
    ''' </summary>
    Public Structure invoiceLine
        Dim lineNumber As Integer
        Dim RecType As Integer
        Dim fuelCode As Integer
        Dim Quantity As Double
        Dim measurementUnit As Integer
        Dim invoiceDetailType As Integer
        Dim netValue As Double
        Dim VatCategory As Integer
        Dim VatAmount As Double
        Dim vatExemptionCategory As Integer
        Dim dienergia As dienergia
        Dim discountOption As Boolean
        Dim withheldAmount As Double
        Dim withheldPercentCategory As Integer
        Dim stampDutyAmount As Double
        Dim stampDutyPercentCategory As Integer
        Dim feesAmount As Double
        Dim feesPercentCategory As Integer
        Dim otherTaxesPercentCategory As Integer
        Dim otherTaxesAmount As Double
        Dim deductionsAmount As Double
        Dim lineComments As String
        Dim incomeClassification As incomeClassification
        Dim expensesClassification As expensesclassification
        Dim quantity15 As Double
        Dim itemDescr As String
        Dim taricNo As String
        Dim itemCode As String
        Dim otherQuantity As Integer
        Dim otherMeasurementTitle As String
    End Structure

    ''' <summary>
    ''' Holds eight Double sums, all zero until assigned; the structure does not compute grossValue
    ''' from the other fields.
    ''' </summary>
    Protected Structure invoiceTotals
        Dim netValue As Double
        Dim vatAmount As Double
        Dim withHeldAmount As Double
        Dim feesAmount As Double
        Dim stampDutyAmount As Double
        Dim otherTaxesAmount As Double
        Dim deductionsAmount As Double
        Dim grossValue As Double
    End Structure

    Public Structure otherCorrelatedEntities
        Dim type As Integer
        Dim entityData As entityData
    End Structure

    Public Structure otherTransportDetails
        Dim vehicleNumber As String
    End Structure


    Public Structure paymentMethod
        Dim type As Integer
        Dim amount As Double
        Dim paymentMethodInfo As String
        Dim tipAmount As Double
        Dim transactionID As String
        Dim ProviderSignature As ProvidersSignature
        Dim ECRToken As ECRTokens

    End Structure

    ''' <summary>
    ''' branch is the one Integer field; every other issuer field is a String that stays Nothing
    ''' until set.
    ''' </summary>
    Public Structure issuer

        Dim vatNumber As String

        Dim country As String

        Dim branch As Integer

        Dim name As String

        Dim street As String

        Dim streetNo As String

        Dim postalCode As String

        Dim city As String
        Dim documentNo As String
        Dim supplyAccountNo As String
        Dim countryDocumentId As String

    End Structure


End Class
End Namespace
