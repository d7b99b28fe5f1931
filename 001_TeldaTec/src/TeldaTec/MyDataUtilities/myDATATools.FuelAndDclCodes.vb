' Builds lookup lists that pair integer keys with text from the MyDataResources resource set: one
' list for fuel codes, one for client service types and one for vehicle movement purposes. Each
' method creates a new dictionary and calls AddEmptyOption on it first. It then adds one fixed
' block of entries, chosen by the English flag. The English block and the default block read
' matching resources, such as FC1_EN beside FC1, but store them under different keys. Across all
' six blocks the key ranges never overlap, so a stored key shows which list and which language it
' came from.
Imports System.Web
Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports TeldaTec.MyDataSubmissions


Namespace TeldaTec.MyDataUtilities
    Partial Public Class myDATATools

        ''' <summary>
        ''' A new dictionary is built on every call, so a caller can change the result without
        ''' affecting later calls. When English is omitted or False, the default-language block is
        ''' used.
        ''' </summary>
        Public Function getFuelCode(Optional English As Boolean = False) As Dictionary(Of Integer, String)
            Dim buildingFloorCodes As New Dictionary(Of Integer, String)
            ' AddEmptyOption runs before the numbered entries. Dictionary.Add throws
            ' ArgumentException on a repeated key, so any key placed there must stay outside the
            ' ranges added below.
            AddEmptyOption(buildingFloorCodes)
            ' English keys run from 1 to 29, one key for each resource from FC1_EN to FC29_EN.
            If English = True Then
                buildingFloorCodes.Add(1, My.Resources.MyDataResources.FC1_EN)
                buildingFloorCodes.Add(2, My.Resources.MyDataResources.FC2_EN)
                buildingFloorCodes.Add(3, My.Resources.MyDataResources.FC3_EN)
                buildingFloorCodes.Add(4, My.Resources.MyDataResources.FC4_EN)
                buildingFloorCodes.Add(5, My.Resources.MyDataResources.FC5_EN)
                buildingFloorCodes.Add(6, My.Resources.MyDataResources.FC6_EN)
                buildingFloorCodes.Add(7, My.Resources.MyDataResources.FC7_EN)
                buildingFloorCodes.Add(8, My.Resources.MyDataResources.FC8_EN)
                buildingFloorCodes.Add(9, My.Resources.MyDataResources.FC9_EN)
                buildingFloorCodes.Add(10, My.Resources.MyDataResources.FC10_EN)
                buildingFloorCodes.Add(11, My.Resources.MyDataResources.FC11_EN)
                buildingFloorCodes.Add(12, My.Resources.MyDataResources.FC12_EN)
                buildingFloorCodes.Add(13, My.Resources.MyDataResources.FC13_EN)
                buildingFloorCodes.Add(14, My.Resources.MyDataResources.FC14_EN)
                buildingFloorCodes.Add(15, My.Resources.MyDataResources.FC15_EN)
                buildingFloorCodes.Add(16, My.Resources.MyDataResources.FC16_EN)
                buildingFloorCodes.Add(17, My.Resources.MyDataResources.FC17_EN)
                buildingFloorCodes.Add(18, My.Resources.MyDataResources.FC18_EN)
                buildingFloorCodes.Add(19, My.Resources.MyDataResources.FC19_EN)
                buildingFloorCodes.Add(20, My.Resources.MyDataResources.FC20_EN)
                buildingFloorCodes.Add(21, My.Resources.MyDataResources.FC21_EN)
                buildingFloorCodes.Add(22, My.Resources.MyDataResources.FC22_EN)
                buildingFloorCodes.Add(23, My.Resources.MyDataResources.FC23_EN)
                buildingFloorCodes.Add(24, My.Resources.MyDataResources.FC24_EN)
                buildingFloorCodes.Add(25, My.Resources.MyDataResources.FC25_EN)
                buildingFloorCodes.Add(26, My.Resources.MyDataResources.FC26_EN)
                buildingFloorCodes.Add(27, My.Resources.MyDataResources.FC27_EN)
                buildingFloorCodes.Add(28, My.Resources.MyDataResources.FC28_EN)
                buildingFloorCodes.Add(29, My.Resources.MyDataResources.FC29_EN)
            Else
                ' Each default-language key is the English key plus 33: FC1 sits at 34 and FC29 at
                ' 62. A fuel key saved from one language list will therefore not be found in the
                ' other, and code that stores keys must look them up in the same language.
                buildingFloorCodes.Add(34, My.Resources.MyDataResources.FC1)
                buildingFloorCodes.Add(35, My.Resources.MyDataResources.FC2)
                buildingFloorCodes.Add(36, My.Resources.MyDataResources.FC3)
                buildingFloorCodes.Add(37, My.Resources.MyDataResources.FC4)
                buildingFloorCodes.Add(38, My.Resources.MyDataResources.FC5)
                buildingFloorCodes.Add(39, My.Resources.MyDataResources.FC6)
                buildingFloorCodes.Add(40, My.Resources.MyDataResources.FC7)
                buildingFloorCodes.Add(41, My.Resources.MyDataResources.FC8)
                buildingFloorCodes.Add(42, My.Resources.MyDataResources.FC9)
                buildingFloorCodes.Add(43, My.Resources.MyDataResources.FC10)
                buildingFloorCodes.Add(44, My.Resources.MyDataResources.FC11)
                buildingFloorCodes.Add(45, My.Resources.MyDataResources.FC12)
                buildingFloorCodes.Add(46, My.Resources.MyDataResources.FC13)
                buildingFloorCodes.Add(47, My.Resources.MyDataResources.FC14)
                buildingFloorCodes.Add(48, My.Resources.MyDataResources.FC15)
                buildingFloorCodes.Add(49, My.Resources.MyDataResources.FC16)
                buildingFloorCodes.Add(50, My.Resources.MyDataResources.FC17)
                buildingFloorCodes.Add(51, My.Resources.MyDataResources.FC18)
                buildingFloorCodes.Add(52, My.Resources.MyDataResources.FC19)
                buildingFloorCodes.Add(53, My.Resources.MyDataResources.FC20)
                buildingFloorCodes.Add(54, My.Resources.MyDataResources.FC21)
                buildingFloorCodes.Add(55, My.Resources.MyDataResources.FC22)
                buildingFloorCodes.Add(56, My.Resources.MyDataResources.FC23)
                buildingFloorCodes.Add(57, My.Resources.MyDataResources.FC24)
                buildingFloorCodes.Add(58, My.Resources.MyDataResources.FC25)
                buildingFloorCodes.Add(59, My.Resources.MyDataResources.FC26)
                buildingFloorCodes.Add(60, My.Resources.MyDataResources.FC27)
                buildingFloorCodes.Add(61, My.Resources.MyDataResources.FC28)
                buildingFloorCodes.Add(62, My.Resources.MyDataResources.FC29)
            End If
            ' The result holds AddEmptyOption's entries plus 29 fuel entries, all from one
            ' language block.
            Return buildingFloorCodes
        End Function


        ''' <summary>
        ''' Follows the same pattern as getFuelCode with three entries per language. English keys
        ''' are 70 to 72 and default keys are 73 to 75, an offset of 3 between matching resources;
        ''' for example, CST2_EN is at 71 and CST2 at 74.
        ''' </summary>
        Public Function getDclClientServiceType(Optional English As Boolean = False) As Dictionary(Of Integer, String)
            Dim dclClientServiceType As New Dictionary(Of Integer, String)
            AddEmptyOption(dclClientServiceType)

            ' Only the literal True selects English; the Optional default of False takes the Else
            ' branch.
            If English = True Then
                dclClientServiceType.Add(70, My.Resources.MyDataResources.CST1_EN)
                dclClientServiceType.Add(71, My.Resources.MyDataResources.CST2_EN)
                dclClientServiceType.Add(72, My.Resources.MyDataResources.CST3_EN)
            Else
                dclClientServiceType.Add(73, My.Resources.MyDataResources.CST1)
                dclClientServiceType.Add(74, My.Resources.MyDataResources.CST2)
                dclClientServiceType.Add(75, My.Resources.MyDataResources.CST3)
            End If
            ' Only one language block is added per call, so the returned list never mixes English
            ' and default-language text.
            Return dclClientServiceType
        End Function


        ''' <summary>
        ''' Follows the same pattern with five entries per language. English VMP1_EN to VMP5_EN are
        ''' at 76 to 80, and default VMP1 to VMP5 are at 81 to 85, an offset of 5. This range starts
        ''' directly after the client service keys end at 75, so any new entries need keys outside
        ''' all existing ranges.
        ''' </summary>
        Public Function getDclVehicleMovementPurpose(Optional English As Boolean = False) As Dictionary(Of Integer, String)
            Dim dclVehicleMovementPurpose As New Dictionary(Of Integer, String)
            AddEmptyOption(dclVehicleMovementPurpose)
            If English = True Then
                dclVehicleMovementPurpose.Add(76, My.Resources.MyDataResources.VMP1_EN)
                dclVehicleMovementPurpose.Add(77, My.Resources.MyDataResources.VMP2_EN)
                dclVehicleMovementPurpose.Add(78, My.Resources.MyDataResources.VMP3_EN)
                dclVehicleMovementPurpose.Add(79, My.Resources.MyDataResources.VMP4_EN)
                dclVehicleMovementPurpose.Add(80, My.Resources.MyDataResources.VMP5_EN)

            Else
                ' Default-language keys mirror the English ones: VMP1 at 81 matches VMP1_EN at 76,
                ' and VMP5 at 85 matches VMP5_EN at 80.
                dclVehicleMovementPurpose.Add(81, My.Resources.MyDataResources.VMP1)
                dclVehicleMovementPurpose.Add(82, My.Resources.MyDataResources.VMP2)

                dclVehicleMovementPurpose.Add(83, My.Resources.MyDataResources.VMP3)
                dclVehicleMovementPurpose.Add(84, My.Resources.MyDataResources.VMP4)
                dclVehicleMovementPurpose.Add(85, My.Resources.MyDataResources.VMP5)
            End If
            ' The result holds AddEmptyOption's entries plus five vehicle movement entries from
            ' one language block.
            Return dclVehicleMovementPurpose
        End Function

    End Class

End Namespace
