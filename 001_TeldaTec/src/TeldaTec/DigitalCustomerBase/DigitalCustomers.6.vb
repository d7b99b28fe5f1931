Namespace TeldaTec.DigitalCustomerBase
Partial Public Class DigitalCustomers



#Region "Create Contract New -NO Use"
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Private Function BuildCustomerRecord(c As Customer) As String
        Dim VEHICLE_USE As String = ""

        ' Both tests always run because And does not short-circuit. A creation time that is a date
        ' is cleared unless transmissionFailure holds a number.
        If (IsDate(c.creationDateTime) And IsNumeric(c.transmissionFailure) = False) Then
            c.creationDateTime = Nothing
        End If

        ' The agreed period and periodicity are kept only when at least one of the two continuous
        ' flags is set.
        If (c.continuousService = False) And
                (c.continuousLeaseService = False) Then
            c.fromAgreedPeriodDate = Nothing
            c.toAgreedPeriodDate = Nothing
            c.periodicity = Nothing
        End If

        ' Customer country and VAT number are sent only for a recurring service.
        If (c.recurringService = False) Then
            c.customerCountry = ""
            c.customerVatNumber = ""
        End If

        'comments 
        If IsNothing(c.comments) Then
            ' A null comment becomes empty, so the record always has a comments value.
            c.comments = ""
        Else
            ' Comments are capped at 4000 characters. A 4500-character comment keeps its first
            ' 4000.
            If (c.comments.Length > 4000) Then
                c.comments = Left(c.comments, 4000)
            End If
        End If

        ' Use cases are checked in the order rental, parking or car wash, then garage. The first
        ' one present opens the vehicle section with its own prefix, and any later one is appended
        ' after it with a different prefix.
        If (Not IsNothing(c.useCase.rental)) Then
            Dim rental As RentalType = Nothing
            rental = c.useCase.rental
            If (VEHICLE_USE = "") Then
                VEHICLE_USE = loc(220798) &
                    rental.vehicleRegistrationNumber &
                    loc(220944) &
                    rental.foreignVehicleRegistrationNumber &
                    loc(221114) &
                    rental.vehicleCategory &
                    loc(221264) &
                    rental.vehicleFactory &
                    loc(221377) &
                    CStr(rental.vehicleMovementPurpose) &
                    loc(221504) &
                    rental.vehicleMovementDescriptionOther &
                    loc(221666) &
                    LCase(rental.isDiffVehPickupLocation.ToString()) &
                    loc(221830) &
                    rental.vehiclePickupLocation &
                    loc(221974)
            Else
                VEHICLE_USE = VEHICLE_USE &
                    loc(222075) &
                    rental.vehicleRegistrationNumber &
                    loc(220944) &
                    rental.foreignVehicleRegistrationNumber &
                    loc(221114) &
                    rental.vehicleCategory &
                    loc(221264) &
                    rental.vehicleFactory &
                    loc(221377) &
                    CStr(rental.vehicleMovementPurpose) &
                    loc(221504) &
                    rental.vehicleMovementDescriptionOther &
                    loc(221666) &
                    LCase(rental.isDiffVehPickupLocation.ToString()) &
                    loc(221830) &
                    rental.vehiclePickupLocation &
                    loc(221974)
            End If
        End If

        If (Not IsNothing(c.useCase.parkingCarWash)) Then
            Dim parkingCarWash As ParkingCarWashType = Nothing
            parkingCarWash = c.useCase.parkingCarWash
            ' An empty VEHICLE_USE means no rental block was written, so this block opens the
            ' section.
            If (VEHICLE_USE = "") Then
                VEHICLE_USE = loc(222225) &
                    parkingCarWash.vehicleRegistrationNumber &
                    loc(220944) &
                    parkingCarWash.foreignVehicleRegistrationNumber &
                    loc(221114) &
                    parkingCarWash.vehicleCategory &
                    loc(221264) &
                    parkingCarWash.vehicleFactory &
                    loc(222387)
            Else
                VEHICLE_USE = VEHICLE_USE &
                    loc(222490) &
                    parkingCarWash.vehicleRegistrationNumber &
                    loc(220944) &
                    parkingCarWash.foreignVehicleRegistrationNumber &
                    loc(221114) &
                    parkingCarWash.vehicleCategory &
                    loc(221264) &
                    parkingCarWash.vehicleFactory &
                    loc(222387)
            End If
        End If

        If (Not IsNothing(c.useCase.garage)) Then
            Dim garage As GarageType = Nothing
            garage = c.useCase.garage
            ' An empty VEHICLE_USE means neither earlier block was written, so this block opens
            ' the section.
            If (VEHICLE_USE = "") Then
                VEHICLE_USE = loc(222656) &
                    garage.vehicleRegistrationNumber &
                    loc(220944) &
                    garage.foreignVehicleRegistrationNumber &
                    loc(221114) &
                    garage.vehicleCategory &
                    loc(221264) &
                    garage.vehicleFactory &
                    loc(222802)
            Else
                VEHICLE_USE = VEHICLE_USE &
                    loc(222889) &
                    garage.vehicleRegistrationNumber &
                    loc(220944) &
                    garage.foreignVehicleRegistrationNumber &
                    loc(221114) &
                    garage.vehicleCategory &
                    loc(221264) &
                    garage.vehicleFactory &
                    loc(222802)
            End If
        End If

        Dim ContractPeriodBegin As String = ""
        Dim ContractPeriodEnd As String = ""
        If (Not IsNothing(ContractPeriodBegin)) And (Not IsNothing(ContractPeriodEnd)) Then
            ContractPeriodBegin = Format(c.fromAgreedPeriodDate, loc(46793))
            ContractPeriodEnd = Format(c.toAgreedPeriodDate, loc(46793))
        End If

        Dim usecase As String
        ' Boolean flags are lower-cased, so True.ToString() gives "True" and LCase turns it into
        ' "true". Inside the comment text, every loc(7775) fragment is replaced by loc(22032), so
        ' a comment never contains the fragment placed between fields.
        usecase = loc(223039) &
            CStr(c.clientServiceType) &
            loc(223731) &
            Format(c.creationDateTime, loc(223832)) &
            loc(223871) &
            _dataSource.GetDefaultNote() &
            loc(27008) & loc(7775) &
            loc(223968) &
            c.branch &
            loc(224005) & loc(7775) &
            loc(224024) &
            LCase(c.recurringService.ToString()) &
            loc(224081) & loc(7775) &
            loc(224120) &
            LCase(c.continuousService.ToString()) &
            loc(224179) & loc(7775) &
            loc(224220) &
            Format(c.fromAgreedPeriodDate, loc(46793)) &
            loc(224285) & loc(7775) &
            loc(224332) &
            Format(c.toAgreedPeriodDate, loc(46793)) &
            loc(224393) & loc(7775) &
            loc(224436) &
            LCase(c.mixedService.ToString()) &
            loc(224485) & loc(7775) &
            loc(224516) &
            c.customerVatNumber &
            loc(224575) & loc(7775) &
            loc(224616) &
            c.customerCountry &
            loc(224671) & loc(7775) &
            loc(224708) &
            c.transmissionFailure &
            loc(43087) & loc(7775) &
            loc(224771) &
            c.correlatedDclId &
            loc(224826) & loc(7775) &
            loc(224863) &
            Replace(c.comments, loc(7775), loc(22032)) &
            loc(224904) & loc(7775) &
            loc(224927) & loc(7775) &
            VEHICLE_USE & loc(7775) &
            loc(224966) & loc(7775) &
            loc(224987) &
            c.periodicity &
            loc(225034) & loc(7775) &
            loc(225063) &
            LCase(c.continuousLeaseService.ToString()) &
            loc(225132) & loc(7775) &
            loc(225183) &
            c.periodicityOther &
            loc(225240) & loc(7775) &
            loc(225279) & loc(7775) &
            loc(225328)

        Return CStr(ToXmlObject(ToFormattedXml(usecase)))
    End Function
#End Region

End Class
End Namespace
