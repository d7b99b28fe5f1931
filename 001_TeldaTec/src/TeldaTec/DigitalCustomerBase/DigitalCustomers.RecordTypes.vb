' Declares plain record types with no behaviour of their own. A Customer holds a ServiceType in
' its useCase field, and that ServiceType holds optional rental, parking/car-wash and garage
' records. UpCustomer, keyed by dclId, and Correlation, with its optional FIMData, stand apart
' from Customer. Every type here except UpCustomer is a structure, so assigning one copies its
' fields. Nullable fields keep "not supplied" apart from defaults such as 0 or False.
Namespace TeldaTec.DigitalCustomerBase
Partial Public Class DigitalCustomers
    ''' <summary>
    ''' Each member is a nullable structure, so any, all or none may be set; reading .Value on one
    ''' that is Nothing throws InvalidOperationException.
    ''' </summary>
    Public Structure ServiceType
        Public rental As RentalType?
        Public parkingCarWash As ParkingCarWashType?
        Public garage As GarageType?
    End Structure

    ''' <summary>
    ''' Repeats the four vehicle fields of the other two use-case records and adds the movement and
    ''' pickup-location fields.
    ''' </summary>
    Public Structure RentalType
        Public vehicleRegistrationNumber As String
        Public foreignVehicleRegistrationNumber As String
        Public vehicleCategory As String
        Public vehicleFactory As String
        Public vehicleMovementPurpose As Integer?
        Public vehicleMovementDescriptionOther As String
        Public isDiffVehPickupLocation As Boolean?
        Public vehiclePickupLocation As String
    End Structure

    Public Structure ParkingCarWashType
        Public vehicleRegistrationNumber As String
        Public foreignVehicleRegistrationNumber As String
        Public vehicleCategory As String
        Public vehicleFactory As String
    End Structure

    Public Structure GarageType
        Public vehicleRegistrationNumber As String
        Public foreignVehicleRegistrationNumber As String
        Public vehicleCategory As String
        Public vehicleFactory As String
    End Structure

    ''' <summary>
    ''' Non-nullable members such as clientServiceType, branch and the Boolean flags fall back to 0
    ''' and False when unset, so they cannot signal absence; useCase itself is never Nothing, only
    ''' its members can be.
    ''' </summary>
    Public Structure Customer
        Public clientServiceType As Integer
        Public creationDateTime As Date?
        Public branch As Integer
        Public recurringService As Boolean
        Public continuousService As Boolean
        Public fromAgreedPeriodDate As Date?
        Public toAgreedPeriodDate As Date?
        Public mixedService As Boolean
        Public customerVatNumber As String
        Public customerCountry As String
        Public transmissionFailure As Integer?
        Public correlatedDclId As Long?
        Public comments As String
        Public useCase As ServiceType
        Public periodicity As Integer?
        Public continuousLeaseService As Boolean
        Public periodicityOther As String
    End Structure

    Partial Public Class UpCustomer
        ''' <summary>
        ''' As a class, UpCustomer is shared by reference and a variable of this type can be
        ''' Nothing, unlike the structures around it.
        ''' </summary>
        Public dclId As Long
        Public clientServiceType As Integer
        Public entryCompletion As Boolean?
        Public nonIssueInvoice As Boolean?
        Public amount As Double?
        Public completionDateTime As Date?
        Public isDiffVehReturnLocation As Boolean?
        Public vehicleReturnLocation As String
        Public providedServiceCategory As Integer?
        Public providedServiceCategoryOther As String
        Public invoiceKind As Integer?
        Public offSiteProvidedService As Integer?
        Public exitDateTime As Date?
        Public cooperatingVatNumber As String
        Public otherBranch As Integer?
        Public reasonNonIssueType As Integer?
        Public comments As String
        Public invoiceCounterVatNumber As String
        Public invoiceCounterCountry As String
    End Class

    Public Structure FIMData
        Public number As String
        Public SequenceNumber As Long?
        Public issueDate As Date?
    End Structure

    Public Structure Correlation
        Public invoiceMark As Long?
        ''' <summary>
        ''' Even when FIM is present, its SequenceNumber and issueDate may still be Nothing.
        ''' </summary>
        Public FIM As FIMData?
        Public customerID As Long?
    End Structure
End Class
End Namespace
