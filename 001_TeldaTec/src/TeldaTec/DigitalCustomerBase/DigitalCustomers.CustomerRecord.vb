Namespace TeldaTec.DigitalCustomerBase
Partial Public Class DigitalCustomers



#Region "Create Contract New -NO Use"
    ''' <summary>
    ''' Turns one Customer into record text in three stages. First it clears fields that the service
    ''' flags make irrelevant. Then it builds a vehicle section from whichever use cases are set.
    ''' Last, it joins every field into one string and passes it through ToFormattedXml and
    ''' ToXmlObject. Customer is a structure passed ByVal, so each clearing step below edits a local
    ''' copy and the caller's value is left unchanged. The attribute only hides the method from
    ''' editor completion lists; it stays Private.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Private Function BuildCustomerRecord(c As Customer) As String
        ' Collects the vehicle section. It stays empty when all three use cases are Nothing, and
        ' each later block tests for empty text to tell whether it is the first block written.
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
            ' Setting a nullable to Nothing leaves it without a value. For example, if both
            ' continuous flags are False, all three fields are cleared; if either flag is True,
            ' all three keep the caller's values.
            c.fromAgreedPeriodDate = Nothing
            c.toAgreedPeriodDate = Nothing
            c.periodicity = Nothing
        End If

        ' Customer country and VAT number are sent only for a recurring service.
        If (c.recurringService = False) Then
            ' For example, if recurringService is False, both fields become empty and their slots
            ' in the record hold empty text; if it is True, both are kept as given.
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
                ' The cap is applied before the separator replacement further down. If the two
                ' fragments differ in length, the comment placed in the record can end up longer
                ' or shorter than 4000 characters.
                c.comments = Left(c.comments, 4000)
            End If
        End If

        ' Use cases are checked in the order rental, parking or car wash, then garage. The first
        ' one present opens the vehicle section with its own prefix, and any later one is appended
        ' after it with a different prefix.
        If (Not IsNothing(c.useCase.rental)) Then
            Dim rental As RentalType = Nothing
            ' The IsNothing test above ensures there is a value, so converting the nullable to a
            ' plain RentalType does not throw; rental holds a copy of the structure.
            rental = c.useCase.rental
            If (VEHICLE_USE = "") Then
                ' Rental writes eight fields, while the parking/car wash and garage blocks write
                ' four each. All three reuse the fragments 220944, 221114 and 221264 between
                ' registration, foreign registration, category and factory.
                ' isDiffVehPickupLocation is a nullable Boolean, and a nullable with no value
                ' returns an empty string from ToString, so this slot is then empty rather than
                ' true or false.
                VEHICLE_USE = StringTable.GetString(220798) &
                    rental.vehicleRegistrationNumber &
                    StringTable.GetString(220944) &
                    rental.foreignVehicleRegistrationNumber &
                    StringTable.GetString(221114) &
                    rental.vehicleCategory &
                    StringTable.GetString(221264) &
                    rental.vehicleFactory &
                    StringTable.GetString(221377) &
                    CStr(rental.vehicleMovementPurpose) &
                    StringTable.GetString(221504) &
                    rental.vehicleMovementDescriptionOther &
                    StringTable.GetString(221666) &
                    LCase(rental.isDiffVehPickupLocation.ToString()) &
                    StringTable.GetString(221830) &
                    rental.vehiclePickupLocation &
                    StringTable.GetString(221974)
            Else
                VEHICLE_USE = VEHICLE_USE &
                    StringTable.GetString(222075) &
                    rental.vehicleRegistrationNumber &
                    StringTable.GetString(220944) &
                    rental.foreignVehicleRegistrationNumber &
                    StringTable.GetString(221114) &
                    rental.vehicleCategory &
                    StringTable.GetString(221264) &
                    rental.vehicleFactory &
                    StringTable.GetString(221377) &
                    CStr(rental.vehicleMovementPurpose) &
                    StringTable.GetString(221504) &
                    rental.vehicleMovementDescriptionOther &
                    StringTable.GetString(221666) &
                    LCase(rental.isDiffVehPickupLocation.ToString()) &
                    StringTable.GetString(221830) &
                    rental.vehiclePickupLocation &
                    StringTable.GetString(221974)
            End If
        End If

        If (Not IsNothing(c.useCase.parkingCarWash)) Then
            Dim parkingCarWash As ParkingCarWashType = Nothing
            ' Same unwrapping as for rental; the IsNothing test above ensures there is a value to
            ' copy.
            parkingCarWash = c.useCase.parkingCarWash
            ' An empty VEHICLE_USE means no rental block was written, so this block opens the
            ' section.
            If (VEHICLE_USE = "") Then
                ' For example, if only parking/car wash is set, VEHICLE_USE is still empty, so
                ' this block opens the section with prefix 222225.
                VEHICLE_USE = StringTable.GetString(222225) &
                    parkingCarWash.vehicleRegistrationNumber &
                    StringTable.GetString(220944) &
                    parkingCarWash.foreignVehicleRegistrationNumber &
                    StringTable.GetString(221114) &
                    parkingCarWash.vehicleCategory &
                    StringTable.GetString(221264) &
                    parkingCarWash.vehicleFactory &
                    StringTable.GetString(222387)
            Else
                ' For example, if rental and parking/car wash are both set, rental opens the
                ' section and this block is appended after it with prefix 222490.
                VEHICLE_USE = VEHICLE_USE &
                    StringTable.GetString(222490) &
                    parkingCarWash.vehicleRegistrationNumber &
                    StringTable.GetString(220944) &
                    parkingCarWash.foreignVehicleRegistrationNumber &
                    StringTable.GetString(221114) &
                    parkingCarWash.vehicleCategory &
                    StringTable.GetString(221264) &
                    parkingCarWash.vehicleFactory &
                    StringTable.GetString(222387)
            End If
        End If

        If (Not IsNothing(c.useCase.garage)) Then
            Dim garage As GarageType = Nothing
            garage = c.useCase.garage
            ' An empty VEHICLE_USE means neither earlier block was written, so this block opens
            ' the section.
            If (VEHICLE_USE = "") Then
                VEHICLE_USE = StringTable.GetString(222656) &
                    garage.vehicleRegistrationNumber &
                    StringTable.GetString(220944) &
                    garage.foreignVehicleRegistrationNumber &
                    StringTable.GetString(221114) &
                    garage.vehicleCategory &
                    StringTable.GetString(221264) &
                    garage.vehicleFactory &
                    StringTable.GetString(222802)
            Else
                ' For example, if all three use cases are set, rental opens the section,
                ' parking/car wash follows with prefix 222490, and garage follows with prefix
                ' 222889. If garage is the only one set, it opens the section with prefix 222656
                ' instead.
                VEHICLE_USE = VEHICLE_USE &
                    StringTable.GetString(222889) &
                    garage.vehicleRegistrationNumber &
                    StringTable.GetString(220944) &
                    garage.foreignVehicleRegistrationNumber &
                    StringTable.GetString(221114) &
                    garage.vehicleCategory &
                    StringTable.GetString(221264) &
                    garage.vehicleFactory &
                    StringTable.GetString(222802)
            End If
        End If

        Dim ContractPeriodBegin As String = ""
        Dim ContractPeriodEnd As String = ""
        If (Not IsNothing(ContractPeriodBegin)) And (Not IsNothing(ContractPeriodEnd)) Then
            ContractPeriodBegin = Format(c.fromAgreedPeriodDate, StringTable.GetString(46793))
            ContractPeriodEnd = Format(c.toAgreedPeriodDate, StringTable.GetString(46793))
        End If

        ' Fields appear in a fixed order. Each sits between its own opening and closing fragments,
        ' with 7775 after the closing one. Only comments goes through Replace; branch, VAT number,
        ' country, periodicityOther and VEHICLE_USE are inserted as they stand. The default note
        ' is read from _dataSource each time a record is built. creationDateTime uses its own
        ' format string, 223832, while both agreed-period dates share 46793.
        Dim usecase As String
        ' Boolean flags are lower-cased, so True.ToString() gives "True" and LCase turns it into
        ' "true". Inside the comment text, every StringTable.GetString(7775) fragment is replaced by StringTable.GetString(22032), so
        ' a comment never contains the fragment placed between fields.
        usecase = StringTable.GetString(223039) &
            CStr(c.clientServiceType) &
            StringTable.GetString(223731) &
            Format(c.creationDateTime, StringTable.GetString(223832)) &
            StringTable.GetString(223871) &
            _dataSource.GetDefaultNote() &
            StringTable.GetString(27008) & StringTable.GetString(7775) &
            StringTable.GetString(223968) &
            c.branch &
            StringTable.GetString(224005) & StringTable.GetString(7775) &
            StringTable.GetString(224024) &
            LCase(c.recurringService.ToString()) &
            StringTable.GetString(224081) & StringTable.GetString(7775) &
            StringTable.GetString(224120) &
            LCase(c.continuousService.ToString()) &
            StringTable.GetString(224179) & StringTable.GetString(7775) &
            StringTable.GetString(224220) &
            Format(c.fromAgreedPeriodDate, StringTable.GetString(46793)) &
            StringTable.GetString(224285) & StringTable.GetString(7775) &
            StringTable.GetString(224332) &
            Format(c.toAgreedPeriodDate, StringTable.GetString(46793)) &
            StringTable.GetString(224393) & StringTable.GetString(7775) &
            StringTable.GetString(224436) &
            LCase(c.mixedService.ToString()) &
            StringTable.GetString(224485) & StringTable.GetString(7775) &
            StringTable.GetString(224516) &
            c.customerVatNumber &
            StringTable.GetString(224575) & StringTable.GetString(7775) &
            StringTable.GetString(224616) &
            c.customerCountry &
            StringTable.GetString(224671) & StringTable.GetString(7775) &
            StringTable.GetString(224708) &
            c.transmissionFailure &
            StringTable.GetString(43087) & StringTable.GetString(7775) &
            StringTable.GetString(224771) &
            c.correlatedDclId &
            StringTable.GetString(224826) & StringTable.GetString(7775) &
            StringTable.GetString(224863) &
            Replace(c.comments, StringTable.GetString(7775), StringTable.GetString(22032)) &
            StringTable.GetString(224904) & StringTable.GetString(7775) &
            StringTable.GetString(224927) & StringTable.GetString(7775) &
            VEHICLE_USE & StringTable.GetString(7775) &
            StringTable.GetString(224966) & StringTable.GetString(7775) &
            StringTable.GetString(224987) &
            c.periodicity &
            StringTable.GetString(225034) & StringTable.GetString(7775) &
            StringTable.GetString(225063) &
            LCase(c.continuousLeaseService.ToString()) &
            StringTable.GetString(225132) & StringTable.GetString(7775) &
            StringTable.GetString(225183) &
            c.periodicityOther &
            StringTable.GetString(225240) & StringTable.GetString(7775) &
            StringTable.GetString(225279) & StringTable.GetString(7775) &
            StringTable.GetString(225328)

        ' The joined text goes first through ToFormattedXml and then through ToXmlObject, and CStr
        ' turns that result back into the String this method returns.
        Return CStr(ToXmlObject(ToFormattedXml(usecase)))
    End Function
#End Region

End Class
End Namespace
